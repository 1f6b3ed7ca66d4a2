' Stands in for the chat server's report and workflow services: cmd 144 (work time from the recorded
' status changes, chat summaries from the recorded chat), cmd 148 (workflows kept per user) and the
' month chat logs (yyyyMM.csv) that the report log download ships.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports OM.OMLSDB.DTO

''' <summary>Answers the plug-in requests (message attribute mt=5) of the Report and Workflow plug-ins.</summary>
Public Class PluginRequests

    Private Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"
    Private Shared ReadOnly _lock As New Object

    ''' <summary>True when the message was a report or workflow request and has been answered.</summary>
    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "5" Then Return False
        Select Case msg.GetAttribute("cmd")
            Case CStr(CInt(OM.Common.Commands.CAD.REPORT)) : Report(server, session, msg)
            Case "148" : Workflow(server, session, msg)
            Case Else : Return False
        End Select
        Return True
    End Function

    Private Shared Sub Reply(session As ClientSession, request As Message, body As String, Optional success As String = Nothing)
        Dim r As New Message With {.Type = request.Type, .To = New Jid(session.FullJid), .Id = request.Id, .Body = body}
        ChatServer.CopyAttributes(request, r, "mt", "cmd", "pluginid", "mode", "wftype")
        If success IsNot Nothing Then r.SetAttribute("success", success)
        session.Send(r)
    End Sub

    Private Shared Function Utc(text As String) As Date
        Dim d As Date
        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, d) Then Return d
        Return Date.MinValue
    End Function

#Region "Chat log"
    Private Shared Function LogFile(server As ChatServer, owner As String, utcTime As Date) As String
        Return Path.Combine(server.ChatLogDir(owner), utcTime.ToString("yyyyMM") & ".csv")
    End Function

    Private Shared Function Escape(value As String) As String
        Return If(value, "").Replace("""", ">DOQS>").Replace(vbCrLf, ">CRLF>").Replace(vbLf, ">CRLF>").Replace(",", ">C>")
    End Function

    Private Shared Sub AppendLine(file As String, fields As String())
        SyncLock _lock
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.AppendAllText(file, String.Join(",", fields.Select(AddressOf Escape)) & vbCrLf)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Records a chat message in the month logs: for a single chat in the sender's log (S, other
    ''' party = receiver) and the receiver's (R, other party = sender); for a room in the room's log.
    ''' Columns follow the Report's CsvLogDetails: time, user, type, name, id, message, unread,
    ''' group key, is group chat, is file.
    ''' </summary>
    Public Shared Sub LogChat(server As ChatServer, sender As User, msg As Message)
        Try
            If String.IsNullOrEmpty(msg.Body) OrElse msg.HasAttribute("mt") Then Return
            Dim now As Date = Date.UtcNow
            Dim time As String = now.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
            Dim id As String = If(msg.Id, Guid.NewGuid().ToString("N"))
            Dim isFile As String = If(msg.HasAttribute("file") OrElse msg.HasAttribute("fi"), "1", "")
            If ChatServer.IsRoom(msg.To) Then
                AppendLine(LogFile(server, msg.To.Bare, now), {time, CStr(sender.UserID), "S", sender.DisplayName, id, msg.Body, "", msg.To.Bare, "", isFile})
            Else
                Dim target As Long = ChatServer.UserIdOf(msg.To)
                Dim targetUser As User = server.Db(Function(r) r.GetUser(target))
                If targetUser Is Nothing Then Return
                AppendLine(LogFile(server, CStr(sender.UserID), now), {time, CStr(target), "S", sender.DisplayName, id, msg.Body, "", "", "", isFile})
                AppendLine(LogFile(server, CStr(target), now), {time, CStr(sender.UserID), "R", sender.DisplayName, id, msg.Body, "", "", "", isFile})
            End If
        Catch ex As Exception
            server.Log("LogChat: " & ex.Message)
        End Try
    End Sub

    Private Class LogRow
        Public Time As Date
        Public Other As String
        Public Type As String
        Public IsFile As Boolean
    End Class

    Private Shared Function ReadLog(server As ChatServer, owner As String, month As String) As List(Of LogRow)
        Dim rows As New List(Of LogRow)
        Dim file As String = Path.Combine(server.ChatLogDir(owner), month.Replace("-", "") & ".csv")
        If Not IO.File.Exists(file) Then Return rows
        SyncLock _lock
            For Each line In IO.File.ReadAllLines(file)
                Dim f = line.Split(","c)
                If f.Length < 10 Then Continue For
                rows.Add(New LogRow With {.Time = Utc(f(0)), .Other = f(1), .Type = f(2), .IsFile = f(9) = "1"})
            Next
        End SyncLock
        Return rows
    End Function
#End Region

#Region "Report (cmd 144)"
    Private Shared Sub Report(server As ChatServer, session As ClientSession, msg As Message)
        Dim mode As String = msg.GetAttribute("mode")
        Try
            Select Case mode
                Case "GROUPS_ROOMS"
                    Dim groups = server.Db(Function(r) r.GetGroups(session.User.CompanyID))
                    Reply(session, msg, JsonConvert.SerializeObject(New With {.Departments = groups.Select(Function(g) g.GroupName).ToArray()}))
                Case "DAILYREPORT"
                    Reply(session, msg, DailyReport(server, session.User, JObject.Parse(msg.Body)).ToString(Formatting.None))
                Case "CHATSUMMARY", "ROOMUSERSCHATSUMMARY", "USERWISECHATSUMMARY", "USERDATECHATSUMMARY"
                    Reply(session, msg, ChatSummary(server, session.User, mode, JObject.Parse(msg.Body)).ToString(Formatting.None))
            End Select
        Catch ex As Exception
            server.Log("Report " & mode & ": " & ex.Message)
        End Try
    End Sub

    Private Shared Function UsersOf(server As ChatServer, companyID As Long, department As String) As List(Of User)
        Dim all = server.Db(Function(r) r.GetUserList(companyID)).ToList()
        If String.IsNullOrEmpty(department) Then Return all
        Return all.Where(Function(u) String.Equals(u.GroupName, department, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>
    ''' One row per user and day from the status changes: the first sign-in, the last sign-out
    ''' (empty while still online), the time online and the gaps between, newest day first.
    ''' </summary>
    Private Shared Function DailyReport(server As ChatServer, viewer As User, req As JObject) As JObject
        Dim userID As Long = CLng(If(req("UserID"), 0))
        Dim sDate As Date = Date.ParseExact(CStr(req("StartDate")), "yyyy/MM/dd", CultureInfo.InvariantCulture)
        Dim eDate As Date = Date.ParseExact(CStr(req("EndDate")), "yyyy/MM/dd", CultureInfo.InvariantCulture)
        Dim users As List(Of User)
        If userID > 0 Then
            users = New List(Of User) From {server.Db(Function(r) r.GetUser(userID))}
        Else
            users = UsersOf(server, viewer.CompanyID, CStr(req("Department")))
        End If
        Dim rows As New List(Of JObject)
        For Each u In users.Where(Function(x) x IsNot Nothing)
            Dim uid As Long = u.UserID
            ' The status times are kept in UTC.
            Dim history = server.Db(Function(r) r.GetUserStatusHistory(uid, "")).Select(Function(h) New UserStatusHistory With {.Status = h.Status, .StatusDate = Date.SpecifyKind(h.StatusDate, DateTimeKind.Utc)}).OrderBy(Function(h) h.StatusDate).ToList()
            For offset As Integer = 0 To CInt((eDate.Date - sDate.Date).TotalDays)
                Dim day As Date = eDate.Date.AddDays(-offset)
                Dim changes = history.Where(Function(h) h.StatusDate.ToLocalTime().Date = day).ToList()
                If changes.Count = 0 Then Continue For
                Dim online As TimeSpan = TimeSpan.Zero
                Dim since As Date? = Nothing
                Dim firstIn As Date? = Nothing
                Dim lastOut As Date? = Nothing
                For Each h In changes
                    If h.Status = "Offline" Then
                        If since.HasValue Then online += h.StatusDate - since.Value : since = Nothing
                        lastOut = h.StatusDate
                    ElseIf Not since.HasValue Then
                        since = h.StatusDate
                        If Not firstIn.HasValue Then firstIn = h.StatusDate
                    End If
                Next
                If Not firstIn.HasValue Then Continue For
                Dim stillIn As Boolean = since.HasValue
                Dim until As Date = If(day = Date.Today, Date.UtcNow, day.AddDays(1).ToUniversalTime())
                If stillIn Then online += until - since.Value
                ' The break is the gaps between the spans, up to now while still signed in.
                Dim span As TimeSpan = If(stillIn, until - firstIn.Value, If(lastOut.HasValue, lastOut.Value - firstIn.Value, online))
                rows.Add(JObject.FromObject(New With {
                    .DT = day.ToUniversalTime().ToString(DATE_FORMAT), .UN = u.DisplayName,
                    .LT = firstIn.Value.ToString(DATE_FORMAT), .OT = If(stillIn OrElse Not lastOut.HasValue, "", lastOut.Value.ToString(DATE_FORMAT)),
                    .WD = online.ToString("hh\:mm\:ss"), .BD = (span - online).ToString("hh\:mm\:ss")}))
            Next
        Next
        rows = rows.OrderByDescending(Function(r) CStr(r("DT"))).ToList()
        req("DailyReports") = New JArray(rows)
        req("IsDone") = True
        Return req
    End Function

    ''' <summary>Counts of the month's recorded chat, per user, room, partner, member or day.</summary>
    Private Shared Function ChatSummary(server As ChatServer, viewer As User, mode As String, req As JObject) As JObject
        Dim month As String = CStr(req("Month"))
        Dim type As String = CStr(req("Type"))
        Dim value As String = CStr(req("Value"))
        Dim rows As New List(Of JObject)
        Dim row = Function(k As String, n As String, sc As Integer, rc As Integer, fc As Integer) JObject.FromObject(New With {.K = k, .N = n, .SC = sc, .RC = rc, .FC = fc, .ID = 0})
        Dim userName = Function(id As String) As String
                         Dim lid As Long
                         If Not Long.TryParse(id, lid) Then Return id
                         Dim u = server.Db(Function(r) r.GetUser(lid))
                         Return If(u Is Nothing, id, u.DisplayName)
                     End Function
        Select Case mode
            Case "CHATSUMMARY"
                If type = "D" Then
                    For Each u In UsersOf(server, viewer.CompanyID, value)
                        Dim log = ReadLog(server, CStr(u.UserID), month)
                        If log.Count = 0 Then Continue For
                        rows.Add(row(CStr(u.UserID), u.DisplayName, log.Where(Function(l) l.Type = "S").Count(), log.Where(Function(l) l.Type = "R").Count(), log.Where(Function(l) l.IsFile).Count()))
                    Next
                Else
                    Dim rooms = server.Db(Function(r) r.GetChatRoomList(viewer.CompanyID))
                    For Each room In rooms
                        If type = "MC" AndAlso Not server.RoomMembers(New Jid(room.RoomKey)).Contains(CLng(value)) Then Continue For
                        Dim log = ReadLog(server, room.RoomKey, month)
                        If log.Count = 0 Then Continue For
                        rows.Add(row(room.RoomKey, room.RoomName, log.Count, 0, log.Where(Function(l) l.IsFile).Count()))
                    Next
                End If
            Case "USERWISECHATSUMMARY"
                For Each g In ReadLog(server, value, month).GroupBy(Function(l) l.Other)
                    rows.Add(row(g.Key, userName(g.Key), g.Where(Function(l) l.Type = "S").Count(), g.Where(Function(l) l.Type = "R").Count(), g.Where(Function(l) l.IsFile).Count()))
                Next
            Case "ROOMUSERSCHATSUMMARY"
                For Each g In ReadLog(server, value, month).GroupBy(Function(l) l.Other)
                    rows.Add(row(g.Key, userName(g.Key), g.Count(), 0, g.Where(Function(l) l.IsFile).Count()))
                Next
            Case "USERDATECHATSUMMARY"
                Dim child As String = CStr(req("ChildValue"))
                For Each g In ReadLog(server, value, month).Where(Function(l) l.Other = child).GroupBy(Function(l) l.Time.ToLocalTime().Date).OrderByDescending(Function(x) x.Key)
                    rows.Add(row(g.Key.ToString("yyyy-MM-dd"), g.Key.ToString("ddd, MMM d"), g.Where(Function(l) l.Type = "S").Count(), g.Where(Function(l) l.Type = "R").Count(), g.Where(Function(l) l.IsFile).Count()))
                Next
        End Select
        req("ChatLogReports") = New JArray(rows)
        req("IsDone") = True
        Return req
    End Function
#End Region

#Region "Workflow (cmd 148)"
    Private Shared Function WorkflowFile(server As ChatServer) As String
        Return Path.Combine(server.DataDir, "Workflows.json")
    End Function

    ''' <summary>Every saved workflow and the deletions, kept in one JSON file of the server's folder.</summary>
    Private Shared Function LoadWorkflows(server As ChatServer) As JObject
        Dim file As String = WorkflowFile(server)
        If IO.File.Exists(file) Then Return JObject.Parse(IO.File.ReadAllText(file))
        Return New JObject(New JProperty("nextid", 1), New JProperty("workflows", New JArray()), New JProperty("deleted", New JArray()))
    End Function

    Private Shared Sub SaveWorkflows(server As ChatServer, data As JObject)
        IO.File.WriteAllText(WorkflowFile(server), data.ToString())
    End Sub

    Private Shared Sub Workflow(server As ChatServer, session As ClientSession, msg As Message)
        Dim wfType As String = msg.GetAttribute("wftype")
        Try
            Dim now As String = Date.UtcNow.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
            SyncLock _lock
                Dim data = LoadWorkflows(server)
                Dim all = DirectCast(data("workflows"), JArray)
                Dim mine = Function(uid As Long) all.Where(Function(w) CLng(w("created_by")) = uid)
                Select Case wfType
                    Case "ADDWORKFLOW"
                        Dim req = JObject.Parse(msg.Body)
                        Dim id As Long = CLng(req("workflow_id"))
                        Dim wf = all.FirstOrDefault(Function(w) CLng(w("workflow_id")) = id AndAlso id > 0)
                        If wf Is Nothing Then
                            id = CLng(data("nextid")) : data("nextid") = id + 1
                            wf = New JObject(New JProperty("workflow_id", id), New JProperty("created_by", session.User.UserID),
                                             New JProperty("user_name", session.User.DisplayName), New JProperty("created_date", now), New JProperty("is_active", True))
                            all.Add(wf)
                        End If
                        For Each key In {"workflow_name", "description", "condition_type", "condition_message", "when_type", "action_type", "action_message", "start_date", "repeat"}
                            wf(key) = req(key)
                        Next
                        wf("last_updated_date") = now
                        wf("last_updated_by") = session.User.UserID
                        SaveWorkflows(server, data)
                        Reply(session, msg, New JObject(New JProperty("workflow_id", id)).ToString(Formatting.None), "True")
                        NotifyOtherSessions(server, session, msg)
                    Case "WORKFLOW"
                        Dim req = JObject.Parse(msg.Body)
                        Dim since As Date = Utc(CStr(req("sync_date")))
                        Dim list = mine(CLng(req("user_id"))).Where(Function(w) Utc(CStr(w("last_updated_date"))) > since).ToList()
                        Reply(session, msg, New JObject(New JProperty("workflows", New JArray(list))).ToString(Formatting.None), "True")
                    Case "DELETEDWORKFLOW"
                        Dim req = JObject.Parse(msg.Body)
                        Dim since As Date = Utc(CStr(req("sync_date")))
                        Dim gone = DirectCast(data("deleted"), JArray).Where(Function(d) CLng(d("created_by")) = CLng(req("user_id")) AndAlso Utc(CStr(d("date"))) > since).ToList()
                        If gone.Count = 0 Then
                            Reply(session, msg, "{}", "True")
                        Else
                            Reply(session, msg, New JObject(New JProperty("ids", New JArray(gone.Select(Function(d) d("workflow_id")))),
                                                             New JProperty("sync_date", gone.Max(Function(d) CStr(d("date"))))).ToString(Formatting.None), "True")
                        End If
                    Case "DELETEWORKFLOW"
                        Dim req = JObject.Parse(msg.Body)
                        Dim id As Long = CLng(req("workflow_id"))
                        Dim wf = all.FirstOrDefault(Function(w) CLng(w("workflow_id")) = id)
                        If wf IsNot Nothing Then
                            wf.Remove()
                            DirectCast(data("deleted"), JArray).Add(New JObject(New JProperty("workflow_id", id), New JProperty("created_by", wf("created_by")), New JProperty("date", now)))
                            SaveWorkflows(server, data)
                        End If
                        Reply(session, msg, New JObject(New JProperty("success", "True"), New JProperty("workflow_id", id)).ToString(Formatting.None), "True")
                        NotifyOtherSessions(server, session, msg)
                    Case "ACTIVEWORKFLOW"
                        Dim req = JObject.Parse(msg.Body)
                        Dim wf = all.FirstOrDefault(Function(w) CLng(w("workflow_id")) = CLng(req("workflow_id")))
                        If wf IsNot Nothing Then
                            wf("is_active") = CBool(req("active"))
                            wf("last_updated_date") = now
                            SaveWorkflows(server, data)
                        End If
                        Reply(session, msg, "{}", "True")
                        NotifyOtherSessions(server, session, msg)
                    Case "ALLWORKFLOWS"
                        Dim req = JObject.Parse(msg.Body)
                        Dim search As String = If(CStr(req("SValue")), "")
                        Dim count As Integer = Math.Max(1, CInt(req("PCount")))
                        Dim page = all.Where(Function(w) CStr(w("workflow_name")).IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0).
                                       Skip(CInt(req("PIndex")) * count).Take(count).ToList()
                        Reply(session, msg, New JObject(New JProperty("Workflows", New JArray(page))).ToString(Formatting.None), "True")
                    Case "WORKFLOWDETAILS"
                        Dim wf = all.FirstOrDefault(Function(w) CStr(w("workflow_id")) = msg.Body)
                        Reply(session, msg, If(wf Is Nothing, "{}", wf.ToString(Formatting.None)), "True")
                    Case "TESTAPIWORKFLOW"
                        Reply(session, msg, TestApi(JObject.Parse(msg.Body)).ToString(Formatting.None), "True")
                End Select
            End SyncLock
        Catch ex As Exception
            server.Log("Workflow " & wfType & ": " & ex.Message)
            Reply(session, msg, ex.Message, "False")
        End Try
    End Sub

    ''' <summary>The user's other clients sync their workflows (cmd 116, with the plug-in id the client routes it by).</summary>
    Private Shared Sub NotifyOtherSessions(server As ChatServer, session As ClientSession, request As Message)
        For Each s In server.SessionsOf(session.User.UserID).Where(Function(x) x IsNot session)
            Dim m As New Message With {.To = New Jid(s.FullJid), .Type = MessageType.plugin}
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 116)
            m.SetAttribute("pluginid", request.GetAttribute("pluginid"))
            s.Send(m)
        Next
    End Sub

    ''' <summary>Calls the URL with the given method and GET/POST fields; success when it answers 2xx.</summary>
    Private Shared Function TestApi(req As JObject) As JObject
        Try
            Dim url As String = CStr(req("url"))
            Dim args = If(TryCast(req("args"), JArray), New JArray())
            Dim method As String = If(args.Count > 0, CStr(args(0)("method")), "GET")
            Dim query As String = String.Join("&", args.Select(Function(a) WebUtility.UrlEncode(CStr(a("key"))) & "=" & WebUtility.UrlEncode(CStr(a("value")))))
            Using wc As New WebClient()
                If method = "POST" Then
                    wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                    wc.UploadString(url, query)
                ElseIf method = "HEAD" Then
                    Dim r = CType(WebRequest.Create(url), HttpWebRequest)
                    r.Method = "HEAD"
                    r.GetResponse().Close()
                Else
                    wc.DownloadString(If(query = "", url, url & If(url.Contains("?"), "&", "?") & query))
                End If
            End Using
            Return New JObject(New JProperty("success", "True"))
        Catch ex As Exception
            Return New JObject(New JProperty("success", "False"), New JProperty("message", ex.Message))
        End Try
    End Function
#End Region

End Class
