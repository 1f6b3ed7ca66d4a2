''' <summary>
''' Declares the BaseChatForm class; this declaration adds no members.
''' </summary>
Public Class BaseChatForm
End Class
