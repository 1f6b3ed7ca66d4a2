Namespace Common
    ''' <summary>
    ''' A grid cell with text and an optional image, marked as a user, group, custom group or
    ''' chat room.
    ''' </summary>
    Public Class PlainTextAndImageCell
        Inherits DataGridViewTextBoxCell

        Private _imageValue As Image

        Public Property IsGroup As Boolean
        Public Property IsCustomGroup As Boolean
        Public Property IsChatRoom As Boolean
        Public Property Status As OM.User.UserStatus = OM.User.UserStatus.None

        ''' <summary>
        ''' The cell's image, or else the column's; setting one moves the text right of it.
        ''' </summary>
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
            Dim cell As PlainTextAndImageCell = TryCast(MyBase.Clone(), PlainTextAndImageCell)
            cell._imageValue = _imageValue
            cell.IsGroup = IsGroup
            cell.IsCustomGroup = IsCustomGroup
            cell.IsChatRoom = IsChatRoom
            cell.Status = Status
            Return cell
        End Function

        Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
            Try
                MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
                ' Text-only columns and columns whose grid paints the image itself draw none here.
                Dim column As TextAndImageColumn = TryCast(OwningColumn, TextAndImageColumn)
                If column IsNot Nothing AndAlso (column.CellType = TextAndImageType.TextOnly OrElse column.CellType = TextAndImageType.Image) Then Return
                TextAndImageColumn.PaintCellImage(graphics, cellBounds, Image)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
