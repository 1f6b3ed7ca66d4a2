Namespace Common
    ''' <summary>
    ''' A member row of a custom group or chat room: the user, their role and status, and
    ''' whether they may be taken out of the group again.
    ''' </summary>
    Public Class GroupsTextAndImageCell
        Inherits DataGridViewTextBoxCell

        Private _imageValue As Image

        Public Property UserId As Long
        Public Property role As String
        Public Property status As OM.User.UserStatus = OM.User.UserStatus.None
        Public Property RemoveGCUser As Boolean = True

        Public Property Image As Image
            Get
                If _imageValue Is Nothing AndAlso TypeOf OwningColumn Is TextAndImageColumn Then Return DirectCast(OwningColumn, TextAndImageColumn).Image
                Return _imageValue
            End Get
            Set(value As Image)
                _imageValue = value
                Dim p As Padding = InheritedStyle.Padding
                Style.Padding = New Padding(If(value Is Nothing, 0, value.Width + 4), p.Top, p.Right, p.Bottom)
            End Set
        End Property

        Public Overrides Function Clone() As Object
            Dim cell As GroupsTextAndImageCell = TryCast(MyBase.Clone(), GroupsTextAndImageCell)
            cell._imageValue = _imageValue
            cell.UserId = UserId
            cell.role = role
            cell.status = status
            cell.RemoveGCUser = RemoveGCUser
            Return cell
        End Function

        Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
            Try
                MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
                TextAndImageColumn.PaintCellImage(graphics, cellBounds, Image)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
