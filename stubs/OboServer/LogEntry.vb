' Stands in for the Obo bot server's chat log: one question or answer of a session.
Public Class LogEntry
    Public Id As String
    Public Text As String
    Public [Date] As DateTime
End Class
