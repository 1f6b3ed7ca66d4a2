''' <summary>What ExtendsGroupChat.RequestUserDetails asks the server for: a member's details for a group chat.</summary>
Public Class RequestUserDetailsArg
    Public Property XArg As ExtendsChatArgs
    Public Property UserID As Long
    Public Property NeedVcardInfo As Boolean
End Class
