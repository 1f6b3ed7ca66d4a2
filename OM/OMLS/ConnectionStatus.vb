Namespace OMLS
    ''' <summary>The state of ServerManager's admin channel to the chat server.</summary>
    Public Enum ConnectionStatus
        CONNECTING
        CONNECTED
        CONNECTION_FAILED
        DISCONNECTED
        SUCCESS
    End Enum
End Namespace
