' Stands in for the chat server's copy of each user's client preferences (mt=5 cmd=60, the client's SyncClientSettings).
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>Keeps one JSON set of preferences per user (<data>/ClientSettings/<userid>.json) and its sync date.</summary>
Public Class ClientSettingsRequests

    Private Shared ReadOnly _lock As New Object

    ''' <summary>GET answers with the stored sections (none when the asker's sync date is current; empty syncdate when nothing is stored).
    ''' ADD… merges the sections the body carries, answers the sender and tells the user's other devices (sessionid = the sender's).</summary>
    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "5" OrElse msg.GetAttribute("cmd") <> CStr(CInt(IQSubTypeCommand.SyncClientSettings)) Then Return False
        Dim file = Path.Combine(server.DataDir, "ClientSettings", session.User.UserID & ".json")
        Dim mode = msg.GetAttribute("mode")
        Dim reply As New Message With {.Type = msg.Type, .To = New Jid(session.FullJid), .Id = msg.Id}
        reply.SetAttribute("mt", "5")
        reply.SetAttribute("cmd", CInt(IQSubTypeCommand.SyncClientSettings))
        reply.SetAttribute("mode", mode)
        SyncLock _lock
            Dim stored = If(IO.File.Exists(file), JObject.Parse(IO.File.ReadAllText(file)), Nothing)
            If mode = "GET" Then
                If stored IsNot Nothing Then
                    Dim syncDate = CStr(stored("syncdate"))
                    reply.SetAttribute("syncdate", syncDate)
                    If msg.GetAttribute("syncdate") <> syncDate Then reply.Body = stored("settings").ToString(Newtonsoft.Json.Formatting.None)
                Else
                    reply.SetAttribute("syncdate", "")
                End If
            ElseIf mode.StartsWith("ADD") Then
                If stored Is Nothing Then stored = New JObject(New JProperty("settings", New JObject()))
                ' a section left out (null) keeps the stored one; a list replaces the stored list
                DirectCast(stored("settings"), JObject).Merge(JObject.Parse(msg.Body), New JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Replace, .MergeNullValueHandling = MergeNullValueHandling.Ignore})
                stored("syncdate") = Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                IO.File.WriteAllText(file, stored.ToString())
                reply.SetAttribute("syncdate", CStr(stored("syncdate")))
                For Each other In server.SessionsOf(session.User.UserID).Where(Function(s) s IsNot session)
                    Dim note = StreamParser.ParseElement(reply.ToString())
                    note.SetAttribute("to", other.FullJid)
                    note.SetAttribute("sessionid", session.SessionID)
                    other.Send(note)
                Next
            Else
                Return False
            End If
        End SyncLock
        session.Send(reply)
        Return True
    End Function

End Class
