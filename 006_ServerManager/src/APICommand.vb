''' <summary>
''' Plain data shapes for the local web API: the credentials posted to sign-in, the sign-in reply
''' whose token is kept only when Successeded is true, an admin request's argument bundle, and
''' request type strings that equal the literals WebAPIClient sends.
''' </summary>
Public Class AuthenticationMember
    Public Property UserName As String
    Public Property Password As String
End Class

Public Class AuthStatus
    Public Property Successeded As Boolean
    Public Property Token As String
    Public Property CompanyID As Long?
    Public Property DisplayName As String
    Public Property Photo As String
    Public Property Role As String
End Class

Public Class AccessApiArgs
    Public Property Type As String
    Public Property Arg1 As String
    Public Property Arg2 As String
    Public Property Arg3 As String
    Public Property Arg4 As String
End Class

''' <summary>
''' These values go unescaped into the type query parameter, so they must stay URL-safe.
''' </summary>
Public Class WebApiType
    Public Const UpdateClient = "updateclient"
    Public Const ClientSettings = "clientsettings"
    Public Const ChatRoomUpdate = "chatroomupdate"
    Public Const ChatRoomDelete = "chatroomdelete"
    Public Const UpdateUser = "updateuser"
    Public Const DeleteUser = "deleteuser"
    Public Const UpdateGroup = "updategroup"
    Public Const ServerStatus = "serverstatus"
    Public Const UserInformation = "userinfo"
    Public Const SyncNotes = "syncnotes"
    Public Const ReconnectPlugin = "reconnectplugin"
    Public Const ClientScreenshot = "clientscreenshot"

End Class
