Namespace Client

    ''' <summary>The connection states the client reports through ServerStatusChange.</summary>
    Public Enum ConnectionState
        Initiating
        Connecting
        Connected
        Authenticating
        Authenticated
        Disconnecting
        Disconnected
        Closed
        HandShakeFailed
        Retry
        ServerIPAdress
        NoNetworkAccess
        SignedOut
        Wait
        Socket_Resolve_Url
        Disconnect
        Disconnect_By_Server
        Socket_Error
    End Enum

End Namespace
