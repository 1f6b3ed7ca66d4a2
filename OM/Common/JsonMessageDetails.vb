Namespace Common

    ''' <summary>One quoted message of a JsonMessage. The flags are the "0"/"1" bits the chat pages use.</summary>
    Public Class JsonMessageDetails

        Public Property Displayname As String
        Public Property [Date] As String
        Public Property Message As String
        Public Property IsFile As String = "0"
        Public Property FileHash As String
        Public Property ParentKey As String
        Public Property IsHtml As Boolean
        Public Property ChildMessage As String
        Public Property IsDriveFile As String = "0"
        Public Property IsQuoteSelect As String = "0"
        Public Property CreatedName As String

    End Class

End Namespace
