Imports OM.Packet.protocol.client

''' <summary>
''' Checks that the link to the server is alive (after the computer wakes up): a ping IQ is sent;
''' a client that is not connected any more reconnects when asked.
''' </summary>
Friend NotInheritable Class PingMessage

    Public Shared Sub Send(client As OM.Client.XMPPClient, reconnectIfLost As Boolean)
        Try
            If client Is Nothing Then Return
            If client.Authenticated AndAlso client.HasConnection() Then
                Dim iq As New IQ(IqType.get)
                iq.To = New OM.Packet.Jid(client.ServerIP)
                iq.AddChild(New OM.Packet.protocol.Element("ping", "urn:xmpp:ping"))
                client.Send(iq)
            ElseIf reconnectIfLost AndAlso Not ExClient.Signout Then
                client.IsReconnection = True
                client.Connect()
            End If
        Catch ex As Exception
            LogData("PingMessage-Send", ex)
        End Try
    End Sub

End Class
