' Stands in for the chat server's answer to a client's status-history request (the client's profile window, mt 16).
Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>Answers mt=16: the viewed user's recorded status changes between the asked days (fd, td, the asker's local days).</summary>
Public Class StatusHistoryRequests

    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "16" OrElse msg.To Is Nothing Then Return False
        Dim uid = ChatServer.UserIdOf(msg.To)
        If uid <= 0 Then Return False
        Dim fromDay, toDay As Date
        Dim offset As Integer
        Date.TryParseExact(msg.GetAttribute("fd"), "yyyy/MM/dd", CultureInfo.InvariantCulture, DateTimeStyles.None, fromDay)
        If Not Date.TryParseExact(msg.GetAttribute("td"), "yyyy/MM/dd", CultureInfo.InvariantCulture, DateTimeStyles.None, toDay) Then toDay = Date.UtcNow
        Integer.TryParse(msg.GetAttribute("tz"), offset)
        ' the asker's local days as UTC times, the last day whole
        Dim fromUtc = fromDay.AddMinutes(-offset), toUtc = toDay.AddDays(1).AddMinutes(-offset)
        Dim history = server.Db(Function(r) r.GetUserStatusHistory(uid, "")).
            Where(Function(h) h.StatusDate >= fromUtc AndAlso h.StatusDate < toUtc).OrderBy(Function(h) h.StatusDate).
            Select(Function(h) New With {.Status = h.Status, .StatusDate = Date.SpecifyKind(h.StatusDate, DateTimeKind.Utc)}).ToList()
        Dim reply As New Message With {.Type = msg.Type, .From = msg.To.BareJid, .To = New Jid(session.FullJid), .Id = msg.Id, .Body = JsonConvert.SerializeObject(history)}
        ChatServer.CopyAttributes(msg, reply, "mt", "fd", "td", "nid", "scroll")
        session.Send(reply)
        Return True
    End Function

End Class
