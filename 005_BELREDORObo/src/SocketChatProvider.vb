' Adapts the global OBO_CLIENT socket client to IChatProvider, so callers can use the client
' through the interface. The constructor first calls Actions.ConnectToOboServer(True) and then
' attaches three private handlers to OBO_CLIENT. Those handlers raise the provider's own sign-in,
' disconnect and message events with the same arguments. The commands and most properties pass
' straight through to OBO_CLIENT, and each command logs its exceptions under its own method name
' instead of rethrowing them. Dispose detaches the handlers before closing the connection.
Imports OM.Client
Imports OM.Common

Public Class SocketChatProvider
    Implements IChatProvider

    Public Event ClientSignIn() Implements IChatProvider.ClientSignIn
    Public Event ClientDisconnect() Implements IChatProvider.ClientDisconnect
    Public Event MessageReceived(ByVal response As OboDataDetails) Implements IChatProvider.MessageReceived

    ''' <summary>
    ''' AddHandler binds to whatever instance OBO_CLIENT holds once ConnectToOboServer returns, so
    ''' it must be set by then, or the handler lines throw.
    ''' </summary>
    Sub New()
        Actions.ConnectToOboServer(True)
        AddHandler OBO_CLIENT.ClientSigin, AddressOf OnClientSignIn
        AddHandler OBO_CLIENT.ClientDisconnect, AddressOf OnClientDisconnect
        AddHandler OBO_CLIENT.MessageReceived, AddressOf OnMessageReceived
    End Sub

    Public ReadOnly Property IsConnected As Boolean Implements IChatProvider.IsConnected
        Get
            ' Connected means the client has authenticated, not just that a socket exists, and it
            ' is False when there is no client.
            Return (OBO_CLIENT IsNot Nothing AndAlso OBO_CLIENT.Authenticated)
        End Get
    End Property

    Public ReadOnly Property IsAuthenticationFailed As Boolean Implements IChatProvider.IsAuthenticationFailed
        Get
            Return (OBO_CLIENT IsNot Nothing AndAlso OBO_CLIENT.IsAuthenticationFailed)
        End Get
    End Property

    Public ReadOnly Property ProviderType As String Implements IChatProvider.ProviderType
        Get
            Return "socket"
        End Get
    End Property

    Public ReadOnly Property IsObo As Boolean Implements IChatProvider.IsObo
        Get
            Return True
        End Get
    End Property

    Public Sub Connect() Implements IChatProvider.Connect
        Try
            OBO_CLIENT.Connect()
        Catch ex As Exception
            Func.LogData("SocketChatProvider.Connect", ex)
        End Try
    End Sub

    Public Sub Disconnect() Implements IChatProvider.Disconnect
        Try
            OBO_CLIENT.CloseConnection()
        Catch ex As Exception
            Func.LogData("SocketChatProvider.Disconnect", ex)
        End Try
    End Sub

    Public Sub SignOut() Implements IChatProvider.SignOut
        Try
            OBO_CLIENT.Signout()
        Catch ex As Exception
            Func.LogData("SocketChatProvider.SignOut", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unspecified optional arguments default to empty strings and are passed in the same order to
    ''' OBO_CLIENT.SendMessage.
    ''' </summary>
    Public Sub SendMessage(ByVal type As String, Optional ByVal message As String = "", Optional ByVal chatKey As String = "", Optional ByVal pluginid As String = "", Optional ByVal search As String = "", Optional ByVal id As String = "", Optional ByVal agent As String = "") Implements IChatProvider.SendMessage
        Try
            OBO_CLIENT.SendMessage(type, message, chatKey, pluginid, search, id, agent)
        Catch ex As Exception
            Func.LogData("SocketChatProvider.SendMessage", ex)
        End Try
    End Sub

    Public Sub SendMessageWithFile(message As String, filePath As String) Implements IChatProvider.SendMessageWithFile
        ' Sends the text with type "3" through SendMessage, which also provides the try/catch
        ' logging.
        SendMessage(CStr(3), message)
    End Sub

    Public Sub SendRaw(Of T)(obj As T) Implements IChatProvider.SendRaw
        Try
            OBO_CLIENT.Send(obj)
        Catch ex As Exception
            Func.LogData("SocketChatProvider.SendRaw", ex)
        End Try
    End Sub

    Public Sub StopCurrentRequest() Implements IChatProvider.StopCurrentRequest

    End Sub

    Public Sub RestSuccessIpIndex()
        Try
            OBO_CLIENT.RestSuccessIpIndex()
        Catch ex As Exception
            Func.LogData("SocketChatProvider.RestSuccessIpIndex", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike IsConnected, this reads OBO_CLIENT with no Nothing check and no try/catch, so any
    ''' exception reaches the caller.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As Client.ConnectionState
        Get
            Return OBO_CLIENT.ConnectionStatus
        End Get
    End Property

    Private Sub OnClientSignIn()
        RaiseEvent ClientSignIn()
    End Sub

    Private Sub OnClientDisconnect()
        RaiseEvent ClientDisconnect()
    End Sub

    Private Sub OnMessageReceived(ByVal response As OboDataDetails)
        RaiseEvent MessageReceived(response)
    End Sub

    Public Sub Dispose()
        Try
            ' Without this guard, RemoveHandler on a missing client would throw, although the
            ' catch would log it.
            If OBO_CLIENT IsNot Nothing Then
                RemoveHandler OBO_CLIENT.ClientSigin, AddressOf OnClientSignIn
                RemoveHandler OBO_CLIENT.ClientDisconnect, AddressOf OnClientDisconnect
                RemoveHandler OBO_CLIENT.MessageReceived, AddressOf OnMessageReceived
                ' The handlers are already removed at this point, so a ClientDisconnect raised
                ' during closing is not forwarded to subscribers.
                OBO_CLIENT.CloseConnection()
            End If
        Catch ex As Exception
            Func.LogData("SocketChatProvider.Dispose", ex)
        End Try
    End Sub
End Class
