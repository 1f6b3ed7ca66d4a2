Imports OM.Packet.protocol.client

Namespace Client

    ''' <summary>Hands a presence whose id was registered to its callback.</summary>
    Public Class PresenceGrabber

        Private ReadOnly _connection As XMPPConnection
        Private ReadOnly _grabbing As New Dictionary(Of String, KeyValuePair(Of PresenceCB, Object))

        Public Sub New(connection As XMPPConnection)
            _connection = connection
        End Sub

        Public Sub Add(id As String, cb As PresenceCB, data As Object)
            SyncLock _grabbing
                _grabbing(id) = New KeyValuePair(Of PresenceCB, Object)(cb, data)
            End SyncLock
        End Sub

        Public Sub Remove(id As String)
            SyncLock _grabbing
                _grabbing.Remove(id)
            End SyncLock
        End Sub

        ''' <summary>Runs the callback registered for the presence's id; it stays registered until Remove.</summary>
        Friend Function Handle(pres As Presence) As Boolean
            If pres.Id Is Nothing Then Return False
            Dim entry As KeyValuePair(Of PresenceCB, Object)
            SyncLock _grabbing
                If Not _grabbing.TryGetValue(pres.Id, entry) Then Return False
            End SyncLock
            entry.Key.Invoke(_connection, pres, entry.Value)
            Return True
        End Function

    End Class

End Namespace
