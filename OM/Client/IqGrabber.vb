Imports OM.Packet.protocol.client

Namespace Client

    ''' <summary>Matches an incoming iq result/error to the callback registered under its id.</summary>
    Public Class IqGrabber

        Private ReadOnly _connection As XMPPConnection
        Private ReadOnly _grabbing As New Dictionary(Of String, KeyValuePair(Of IqCB, Object))

        Public Sub New(connection As XMPPConnection)
            _connection = connection
        End Sub

        Public Sub Add(id As String, cb As IqCB, data As Object)
            SyncLock _grabbing
                _grabbing(id) = New KeyValuePair(Of IqCB, Object)(cb, data)
            End SyncLock
        End Sub

        Public Sub Remove(id As String)
            SyncLock _grabbing
                _grabbing.Remove(id)
            End SyncLock
        End Sub

        Public Sub SendIq(iq As IQ, cb As IqCB, data As Object)
            If cb IsNot Nothing Then Add(iq.Id, cb, data)
            _connection.Send(iq)
        End Sub

        ''' <summary>Runs and forgets the callback of a result or error; True when one was found.</summary>
        Friend Function Handle(iq As IQ) As Boolean
            If iq.Id Is Nothing OrElse (iq.Type <> IqType.result AndAlso iq.Type <> IqType.error) Then Return False
            Dim entry As KeyValuePair(Of IqCB, Object)
            SyncLock _grabbing
                If Not _grabbing.TryGetValue(iq.Id, entry) Then Return False
                _grabbing.Remove(iq.Id)
            End SyncLock
            entry.Key.Invoke(_connection, iq, entry.Value)
            Return True
        End Function

    End Class

End Namespace
