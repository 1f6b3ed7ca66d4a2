''' <summary>
''' Holds one pinned message's user id, display name, message id, text and date.
''' </summary>
Public Class PinMessageDetails
    Public UserID As Int64
    Public DisplayName As String
    Public MessageID As String
    Public Message As String
    Public MessageDate As String
End Class
