''' <summary>The host side of one chat's screen share.</summary>
Public NotInheritable Class RdProHost
    ''' <summary>Whether the peer's view request offered view capability (its B attribute).</summary>
    Public Property OfferViewCapability As Boolean
End Class
