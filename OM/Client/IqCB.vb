Namespace Client

    ''' <summary>Called with the answer to an iq sent through IqGrabber.</summary>
    Public Delegate Sub IqCB(sender As Object, iq As Packet.protocol.client.IQ, data As Object)

End Namespace
