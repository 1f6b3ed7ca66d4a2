Imports OM.Packet.protocol.client

Partial Friend NotInheritable Class Actions

    ''' <summary>Sends a packet over the signed-in connection (messages of the client and of the plug-ins).</summary>
    Public Shared Sub SendMessage(m As Message)
        Try
            ExClient.Client().Send(m)
        Catch ex As Exception
            LogData("Actions-SendMessage", ex)
        End Try
    End Sub

    ''' <summary>Sends a plug-in's queued messages in order, emptying the queue.</summary>
    Public Shared Sub SendMessage(elements As Queue(Of Message))
        Try
            While elements.Count > 0
                ExClient.Client().Send(elements.Dequeue())
            End While
        Catch ex As Exception
            LogData("Actions-SendMessage", ex)
        End Try
    End Sub

End Class
