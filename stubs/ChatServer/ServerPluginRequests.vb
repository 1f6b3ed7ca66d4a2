' Stands in for the chat server's answer to a client's server plug-in request (cmd 180): the plug-ins enabled on the
' server (ServerManager's Plugins table) as the client's list (XML, root OUM).
Imports System.Globalization
Imports System.Xml.Linq

''' <summary>Answers mt=5 cmd=180 with the enabled plug-ins: Name is the plug-in's title, SortOrder its place.</summary>
Public Class ServerPluginRequests

    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "5" OrElse msg.GetAttribute("cmd") <> "180" Then Return False
        Dim plugins = server.Db(Function(r) r.GetPlugins())
        Dim list As New XElement("OUM", plugins.Select(Function(p, i) New XElement("Plugin", New XElement("Name", p.Title), New XElement("SortOrder", i + 1))))
        ' Obo's entry carries the bot server's port, which the client hands to the plug-in
        If server.OboPort > 0 Then list.Add(New XElement("Plugin", New XElement("Name", "Obo"), New XElement("MoreDetails", server.OboPort), New XElement("SortOrder", plugins.Length + 1)))
        Dim reply As New Message With {.Type = msg.Type, .To = New Jid(session.FullJid), .Id = msg.Id, .Body = list.ToString(SaveOptions.DisableFormatting)}
        ChatServer.CopyAttributes(msg, reply, "mt", "cmd", "pluginid")
        ' the whole list stands at this time; the client asks again with it
        reply.SetAttribute("synctime", Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        session.Send(reply)
        Return True
    End Function

End Class
