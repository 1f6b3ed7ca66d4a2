' Declares two delegate signatures: a parameterless tab-change handler and a chat-room deletion
' callback taking name and key.
Partial Public Class frmUsers
    Inherits Form

    Public Delegate Sub TabChangedEventHandler()

    Public Delegate Sub DelegateDeleteChatRoom(ByVal roomName As String, ByVal roomKey As String)
End Class
