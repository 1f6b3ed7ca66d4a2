''' <summary>
''' A window that follows a P2P video call itself (the callee's chat window); the call popup of a
''' caller has none and follows the RD events instead.
''' </summary>
Public Interface IRemoteForm
End Interface
