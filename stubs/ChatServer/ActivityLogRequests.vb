' Stands in for the chat server's activity-log answer (cmd 89) as far as it keeps anything for it: the enabled server
' plug-ins (UP entries), upon which the client asks for its plug-in list (cmd 180). Read and delivery marks are not kept.
Imports OM.Packet.util

''' <summary>Answers mt=5 cmd=89 (the client's sync from its last activity, "mid"): matched, one UP entry per enabled plug-in.</summary>
Public Class ActivityLogRequests

    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "5" OrElse msg.GetAttribute("cmd") <> "89" Then Return False
        ' No change times are kept for plug-ins, so each enabled one counts as changed since any time asked from.
        Dim now As String = Time.ISO_8601Date(Date.UtcNow)
        Dim entries = server.Db(Function(r) r.GetPlugins()).Select(Function(p) String.Format("UP|{0}|{1}", p.PluginID, now))
        Dim reply As New Message With {.Type = msg.Type, .To = New Jid(session.FullJid), .Id = msg.Id, .Body = String.Join(",", entries)}
        reply.SetAttribute("mt", 5)
        reply.SetAttribute("cmd", 89)
        reply.SetAttribute("matched", 1)
        session.Send(reply)
        Return True
    End Function

End Class
