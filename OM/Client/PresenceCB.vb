Namespace Client

    ''' <summary>Called with a presence whose id was registered with PresenceGrabber.</summary>
    Public Delegate Sub PresenceCB(sender As Object, pres As Packet.protocol.client.Presence, data As Object)

End Namespace
