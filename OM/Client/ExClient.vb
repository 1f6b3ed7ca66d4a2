Namespace Client

    ''' <summary>Holds the program's one chat client.</summary>
    Public Class ExClient

        Private Shared _client As XMPPClient

        ''' <summary>Set while the user signs out on purpose, so no reconnect follows.</summary>
        Public Shared Property Signout As Boolean

        Public Shared Sub Init(client As XMPPClient)
            _client = client
        End Sub

        Public Shared Function Client() As XMPPClient
            Return _client
        End Function

    End Class

End Namespace
