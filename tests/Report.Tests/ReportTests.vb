Imports System.IO
Imports BELREDOR.Report
Imports Newtonsoft.Json.Linq
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports Xunit

''' <summary>
''' The report plug-in as the client joins it: both Init calls, requests out through the user
''' host, replies in through OnReceived, downloaded logs read from a temp app-data folder.
''' </summary>
Public Class ReportTests
    Implements IDisposable

    Private Const PLUGIN_ID As String = "report-plugin"
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "reporttest_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _userHost As New FakeHost(GetType(OM.User.IUserHost))
    Private ReadOnly _module As New ReportModule()
    Private ReadOnly _bob As New OM.User.UserInfo With {.UserId = 9, .Name = "Bob", .JKey = New OM.Packet.Jid("9@chat.local")}

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Dim ann As New OM.User.UserInfo With {.UserId = 7, .Name = "Ann", .JKey = New OM.Packet.Jid("7@chat.local")}
        _userHost.Results("GetCurrentUser") = ann
        _userHost.Results("UserID") = 7L
        _userHost.Results("UserDisplayName") = "Ann"
        _userHost.Results("UserServer") = "chat.local"
        _userHost.Results("GetAllUsers") = New List(Of OM.User.UserInfo) From {ann, _bob}
        _userHost.Results("GetUserList") = New List(Of OM.User.UserInfo) From {ann, _bob}
        OM.User.UserServices.Init(_userHost.Proxy(Of OM.User.IUserHost)())
        Dim pluginHost As New FakeHost(GetType(IPluginHost))
        pluginHost.Results("ConvertTextLanguage") = New Func(Of Object(), Object)(Function(a) a(0))
        pluginHost.Results("ConvertEmojiSymbolToImage") = New Func(Of Object(), Object)(Function(a) a(0))
        _module.Init(pluginHost.Proxy(Of IPluginHost)(), PLUGIN_ID)
        _module.Init(_dir, "", "", "", False, False, "", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

    Private Function Sent() As List(Of Message)
        Return _userHost.Args(Of Message)("SendMessage")
    End Function

    Private Function ReportReply(mode As String, body As String) As Message
        Dim msg As New Message() With {.Body = body}
        msg.SetAttribute("cmd", CInt(OM.Common.Commands.CAD.REPORT))
        msg.SetAttribute("mode", mode)
        Return msg
    End Function

    ''' <summary>One month log line in the downloaded layout (escaped commas, UTC time).</summary>
    Private Shared Function LogLine(utc As String, userID As Long, type As String, name As String, id As String, message As String, Optional isFile As String = "") As String
        Return String.Join(",", {utc, CStr(userID), type, name, id, message, "", "", "", isFile})
    End Function

    <Fact>
    Public Sub WorkTimeRequestCarriesTheFilter()
        Actions.RequestDailyReport(New DailySummaryDetails With {.UserID = 7, .StartDate = "2024/03/01", .EndDate = "2024/03/07", .ScrollLimit = 12})
        Dim msg = Sent().Single()
        Assert.Equal("144", msg.GetAttribute("cmd"))
        Assert.Equal("5", msg.GetAttribute("mt"))
        Assert.Equal("DAILYREPORT", msg.GetAttribute("mode"))
        Assert.Equal(PLUGIN_ID, msg.GetAttribute("pluginid"))
        Assert.True(msg.HasAttribute("tz"))
        Dim body = JObject.Parse(msg.Body)
        Assert.Equal(7L, CLng(body("UserID")))
        Assert.Equal("2024/03/01", CStr(body("StartDate")))
    End Sub

    <Fact>
    Public Sub RepliesReachTheirEvents()
        Dim departments As String() = Nothing
        Dim summaryMode As String = Nothing
        Dim rows As List(Of ChatLogReportDetails) = Nothing
        Dim onGroups As EventHandlers.ReceivedGroupsRoomsEventHandler = Sub(g) departments = g.Departments
        Dim onSummary As EventHandlers.ReceivedChatLogSummaryEventHandler = Sub(m, s)
                                                                                summaryMode = m
                                                                                rows = s.ChatLogReports
                                                                            End Sub
        AddHandler EventHandlers.ReceivedGroupsRooms, onGroups
        AddHandler EventHandlers.ReceivedChatLogSummary, onSummary
        Try
            _module.OnReceived(ReportReply("GROUPS_ROOMS", "{""Departments"":[""Sales"",""Support""]}"))
            _module.OnReceived(ReportReply("USERWISECHATSUMMARY", "{""Month"":""2024-03"",""Type"":""U"",""Value"":""7"",""ChatLogReports"":[{""K"":""9"",""N"":""Bob"",""SC"":3,""RC"":2,""FC"":1}]}"))
        Finally
            RemoveHandler EventHandlers.ReceivedGroupsRooms, onGroups
            RemoveHandler EventHandlers.ReceivedChatLogSummary, onSummary
        End Try
        Assert.Equal({"Sales", "Support"}, departments)
        Assert.Equal("USERWISECHATSUMMARY", summaryMode)
        Assert.Equal(3, rows.Single().SC)
    End Sub

    ''' <summary>The date is changed while the first WorkTime reply is on its way: that late reply for the old range stays out of the grid.</summary>
    <Fact>
    Public Sub LateWorkTimeReplyForTheOldDateIsNotShown()
        TestDisplay.Ensure()
        Using form As New DailyReport(New ReportGroupsRooms With {.Departments = {"Sales"}})
            form.Show()
            Dim oldReply = JObject.Parse(Sent().Last().Body)
            CType(form.Controls.Find("cboDate", True).Single(), OM.Common.Roundedcombobox).CBox.SelectedIndex = 1 ' Yesterday
            oldReply("DailyReports") = JArray.Parse("[{""DT"":""2024-03-15 00:00:00"",""UN"":""Bob"",""WD"":""01:00:00"",""BD"":""00:00:00""}]")
            oldReply("IsDone") = True
            _module.OnReceived(ReportReply("DAILYREPORT", oldReply.ToString()))
            Application.DoEvents()
            Assert.Equal(0, CType(form.Controls.Find("dgvDailyReport", True).Single(), DataGridView).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LogRequestAsksForTheWholeStartMonth()
        Actions.RequestDownloadLogs(New OM.Packet.Jid("9@chat.local"), New Date(2024, 3, 15), New Date(2024, 3, 20))
        Dim msg = Sent().Single()
        Assert.Equal("90", msg.GetAttribute("cmd"))
        Assert.Equal("-1", msg.GetAttribute("month"))
        Assert.Equal("1", msg.GetAttribute("report"))
        Assert.Equal("2024-03-01", msg.GetAttribute("sdate"))
        Assert.Equal("2024-03-20", msg.GetAttribute("edate"))
        Assert.Equal("9@chat.local", msg.To.Bare)
    End Sub

    <Fact>
    Public Sub DownloadedLogIsMovedUnderTheUser()
        Dim source As String = Path.Combine(_dir, "download", "logs")
        Directory.CreateDirectory(source)
        File.WriteAllText(Path.Combine(source, "202403.csv"), LogLine("2024-03-15 09:00:00", 9, "S", "Bob", "m1", "hi"))
        File.WriteAllText(source & ".zip", "zip")
        Dim received As String = Nothing
        Dim handler As EventHandlers.ReceivedReportLogEventHandler = Sub(key, root) received = key & "|" & root
        AddHandler EventHandlers.ReceivedReportLog, handler
        Try
            Dim msg As New Message() With {.From = New OM.Packet.Jid("9@chat.local"), .Body = source}
            msg.SetAttribute("downloadlog", 1)
            _module.OnReceived(msg)
        Finally
            RemoveHandler EventHandlers.ReceivedReportLog, handler
        End Try
        Dim target As String = Path.Combine(_dir, "Temp", "DownloadCentralLogs", "9")
        Assert.Equal("9|" & target, received)
        Assert.True(File.Exists(Path.Combine(target, "202403.csv")))
        Assert.False(Directory.Exists(source))
        Assert.False(File.Exists(source & ".zip"))
    End Sub

    ''' <summary>The same month downloaded again (Refresh): the newer log replaces the one kept under the user, and the report hears of it.</summary>
    <Fact>
    Public Sub DownloadingTheLogAgainReplacesTheOldOne()
        Dim target As String = Path.Combine(_dir, "Temp", "DownloadCentralLogs", "9")
        Directory.CreateDirectory(target)
        File.WriteAllText(Path.Combine(target, "202403.csv"), LogLine("2024-03-15 09:00:00", 9, "S", "Bob", "m1", "hi"))
        Dim source As String = Path.Combine(_dir, "download", "logs")
        Directory.CreateDirectory(source)
        File.WriteAllText(Path.Combine(source, "202403.csv"), LogLine("2024-03-16 09:00:00", 9, "S", "Bob", "m2", "again"))
        Dim received As String = Nothing
        Dim handler As EventHandlers.ReceivedReportLogEventHandler = Sub(key, root) received = root
        AddHandler EventHandlers.ReceivedReportLog, handler
        Try
            Dim msg As New Message() With {.From = New OM.Packet.Jid("9@chat.local"), .Body = source}
            msg.SetAttribute("downloadlog", 1)
            _module.OnReceived(msg)
        Finally
            RemoveHandler EventHandlers.ReceivedReportLog, handler
        End Try
        Assert.Equal(target, received)
        Assert.Contains("again", File.ReadAllText(Path.Combine(target, "202403.csv")))
    End Sub

    <Fact>
    Public Sub ChatHistoryHtmlShowsTheConversation()
        Dim file As String = Path.Combine(_dir, "202403.csv")
        System.IO.File.WriteAllLines(file, {
            LogLine("2024-03-15 09:00:00", 9, "R", "Bob", "m1", "Morning all"),
            LogLine("2024-03-15 09:01:00", 9, "S", "Ann", "m2", "Report attached", "1")})
        Dim log As New ViewLog(file, False)
        log.AppendLog(New Date(2024, 3, 1), New Date(2024, 3, 31), 7, False)
        Dim html As String = CStr(log.GetLogList())
        Assert.Contains("Morning all", html)
        Assert.Contains("Report attached", html)
        Assert.Contains("Bob", html)

        Dim filesOnly As New ViewLog(file, False)
        filesOnly.AppendLog(New Date(2024, 3, 1), New Date(2024, 3, 31), 7, True)
        Dim filesHtml As String = CStr(filesOnly.GetLogList())
        Assert.DoesNotContain("Morning all", filesHtml)
    End Sub

    ''' <summary>A mail in the log whose attached file is on this machine: the file's name opens it.</summary>
    <Fact>
    Public Sub MailAttachmentOnThisMachineIsALink()
        Dim attached As String = Path.Combine(_dir, "minutes.txt")
        File.WriteAllText(attached, "notes")
        Dim logFile As String = Path.Combine(_dir, "202403.csv")
        File.WriteAllLines(logFile, {LogLine("2024-03-15 09:00:00", 9, "R", "Bob", "m1", "See the minutes") & ",1,M,Minutes," & attached})
        Dim log As New ViewLog(logFile, False)
        log.AppendLog(New Date(2024, 3, 1), New Date(2024, 3, 31), 7, False)
        Assert.Contains("window.external.OpenURL('" & New Uri(attached).AbsoluteUri & "')", CStr(log.GetLogList()))
    End Sub

End Class
