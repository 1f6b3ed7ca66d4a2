Imports OM.Packet
Imports OM.User

Namespace Common
    ''' <summary>
    ''' A row of the client's user, recent and room lists: the text and photo, and the state the
    ''' list draws for the row (status, device, typing, draft, last message, unread marks) and the
    ''' row's mouse state.
    ''' </summary>
    Public Class TextAndImageCell
        Inherits DataGridViewTextBoxCell

        Private _imageValue As Image

#Region "Row identity"
        Public Property User As Boolean
        Public Property UserId As Long
        Public Property Key As Jid
        Public Property ckey As String
        Public Property GroupName As String
        Public Property CustomChatGroupName As String
        Public Property CustomGroupId As String
        Public Property IsDefaultGroup As Boolean
        Public Property chatroomid As String
        Public Property chatroomUserscount As String
        Public Property LeaveChatroom As Boolean
        Public Property role As String
        Public Property Rank As Integer
        Public Property ModelName As String
        Public Property sortorder As Integer
        Public Property Expand As Boolean
        Public Property IsUsersSearch As Boolean
#End Region

#Region "Presence"
        Public Property status As UserStatus = UserStatus.Offline
        Public Property DeviceImage As Image
        Public Property IsTerminalClient As Boolean
#End Region

#Region "Last message"
        Public Property IsMessage As Boolean
        Public Property message As String
        Public Property messageId As String
        Public Property LastMessage As String
        Public Property FromName As String
        Public Property MsgDate As Date
        Public Property MsgDateOnly As String
        Public Property MessageUpdatedDate As Date
        Public Property incoming As Boolean
        Public Property NewMessage As Boolean
        Public Property Recentcount As Boolean
        Public Property IsUnread As Boolean
        Public Property IsEdit As Boolean
        Public Property IsDelivered As Boolean
        Public Property IsServerDelivered As Boolean
        Public Property IsAcknowledgement As Boolean
        Public Property ackGuid As String
        Public Property Mailsent As String
        Public Property IsTyping As Boolean
        Public Property TypingMessage As String
        Public Property IsDraft As Boolean
        Public Property DraftMessage As String
#End Region

#Region "Mouse state"
        Public Property mrow As Boolean
        Public Property mouseoverrow As Boolean
        Public Property mouserightclickrow As Boolean
        Public Property dblclickrow As Boolean
#End Region

        ''' <summary>
        ''' The row's photo, or else the column's image; setting one moves the text right of it.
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

        ''' <summary>
        ''' The grid clones its template cell for new rows; the copy keeps the image.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim cell As TextAndImageCell = TryCast(MyBase.Clone(), TextAndImageCell)
            cell._imageValue = _imageValue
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
