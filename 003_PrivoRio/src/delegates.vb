' Declares delegate types for tasks that take nothing, a Message, an Element or a String array.
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Public Delegate Sub TaskArgDelegate(ByVal m As Message)
Public Delegate Sub TDTaskDelegate()

Public Delegate Sub IntervalTaskDelegate()
Public Delegate Sub IntervalTaskElementDelegate(ByVal ele As OM.Packet.protocol.Element)
Public Delegate Sub IntervalTaskArgDelegate(ByVal args() As String)
