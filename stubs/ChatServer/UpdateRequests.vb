' Stands in for the chat server's answer to a client's check for updates (cmd 53): the newest client patch it holds.
' The stand-in holds none, so the answer's body is empty (the client shows that no update was found).

''' <summary>Answers mt=5 cmd=53 (the patch name of the asking client in the body) with the newest patch name, here none.</summary>
Public Class UpdateRequests

    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "5" OrElse msg.GetAttribute("cmd") <> "53" Then Return False
        Dim reply As New Message With {.Type = msg.Type, .To = New Jid(session.FullJid), .Id = msg.Id, .Body = String.Empty}
        reply.SetAttribute("mt", 5)
        reply.SetAttribute("cmd", 53)
        session.Send(reply)
        Return True
    End Function

End Class
