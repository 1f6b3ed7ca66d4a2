
''' <summary>
''' Contract for a chat connection: callers connect, send typed requests, files or raw objects, and
''' learn of sign-in, incoming OboDataDetails responses and disconnection through events. Read-only
''' flags report connection and authentication state.
''' </summary>
Public Interface IChatProvider

#Region "Declaration"
    Event ClientSignIn()
    Event MessageReceived(response As OboDataDetails)
    Event ClientDisconnect()
#End Region
#Region "Property"
    ReadOnly Property IsConnected As Boolean
    ReadOnly Property IsAuthenticationFailed As Boolean
    ReadOnly Property IsObo As Boolean
    ReadOnly Property ProviderType As String
#End Region
#Region "Function"
    Sub Connect()
    Sub Disconnect()
    Sub SignOut()
    ''' <summary>
    ''' Only type is required; every other field defaults to an empty string, so callers pass just
    ''' the fields their request type uses.
    ''' </summary>
    Sub SendMessage(ByVal type As String, Optional ByVal message As String = "", Optional ByVal chatKey As String = "", Optional ByVal pluginid As String = "", Optional ByVal search As String = "", Optional ByVal id As String = "", Optional ByVal agent As String = "")
    Sub SendMessageWithFile(ByVal message As String, ByVal filePath As String)
    Sub SendRaw(Of T)(ByVal obj As T)
    Sub StopCurrentRequest()
#End Region

End Interface
