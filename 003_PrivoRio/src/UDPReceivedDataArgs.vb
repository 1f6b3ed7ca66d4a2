' Carries the sender endpoint and raw bytes of one received UDP datagram.
Imports System.Net

Public NotInheritable Class UDPReceivedDataArgs
    Public RemoteIpEndPoint As IPEndPoint
    Public ReceiveBytes As Byte()
End Class
