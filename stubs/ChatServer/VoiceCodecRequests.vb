' Stands in for the chat server's answer to a call request's codec query (mt=5 cmd=193, ADaVA): the client asks before it
' rings a peer and goes on when the answer comes. This server runs no VoIP server, so it has no codec settings to give.
''' <summary>Answers mt=5 cmd=193 from the peer the request names (the client finds the chat by From), cmd2 and arg1 echoed.</summary>
Public Class VoiceCodecRequests

    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "5" OrElse msg.GetAttribute("cmd") <> "193" Then Return False
        ' no VoIP codec is configured here: the body stays empty
        Dim reply As New Message With {.To = New Jid(session.FullJid), .From = msg.To, .Id = msg.Id}
        ChatServer.CopyAttributes(msg, reply, "mt", "cmd", "cmd2", "arg1")
        session.Send(reply)
        Return True
    End Function

End Class
