Imports System.IO
Imports BELREDOR.Workflow
Imports Newtonsoft.Json.Linq
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports Xunit

''' <summary>
''' The workflow plug-in as the client joins it: both Init calls, messages out through the user
''' host, replies in through OnReceived, and the Task database in a temp folder.
''' </summary>
Public Class WorkflowTests
    Implements IDisposable

    Private Const PLUGIN_ID As String = "wf-plugin"
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "wftest_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _userHost As New FakeHost(GetType(OM.User.IUserHost))
    Private ReadOnly _module As New WorkflowModule()

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_dir, "Temp"))
        Dim me7 As New OM.User.UserInfo With {.UserId = 7, .Name = "Ann", .JKey = New OM.Packet.Jid("7@chat.local")}
        _userHost.Results("GetCurrentUser") = me7
        _userHost.Results("UserID") = 7L
        _userHost.Results("UserDisplayName") = "Ann"
        _userHost.Results("GetUserList") = New List(Of OM.User.UserInfo) From {me7}
        OM.User.UserServices.Init(_userHost.Proxy(Of OM.User.IUserHost)())
        Dim pluginHost As New FakeHost(GetType(IPluginHost))
        pluginHost.Results("IsAuthenticated") = True
        pluginHost.Results("ConvertTextLanguage") = New Func(Of Object(), Object)(Function(a) a(0))
        _module.Init(pluginHost.Proxy(Of IPluginHost)(), PLUGIN_ID)
        _module.Init(_dir, "", "", "", False, False, "", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _module.SignOff()
        Try
            Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

    Private Function Sent() As List(Of Message)
        Return _userHost.Args(Of Message)("SendMessage")
    End Function

    Private Function Reply(wfType As String, body As String, Optional pluginID As String = PLUGIN_ID, Optional id As String = "r1") As Message
        Dim msg As New Message() With {.Body = body}
        msg.Id = id
        msg.SetAttribute("cmd", 148)
        msg.SetAttribute("pluginid", pluginID)
        msg.SetAttribute("wftype", wfType)
        msg.SetAttribute("success", "True")
        Return msg
    End Function

    Private Function OpenDb() As OTDatabase
        Return New OTDatabase(Path.Combine(_dir, "OT.db3"))
    End Function

    Private Const SYNC_REPLY As String = "{""workflows"":[{""workflow_id"":5,""workflow_name"":""Standup"",""user_name"":""Ann"",""condition_type"":"""",""when_type"":""SCHEDULE"",""action_type"":""MESSAGE"",""action_message"":""{}"",""start_date"":""2024-03-04 09:30:00"",""repeat"":""1"",""is_active"":true,""created_date"":""2024-03-01 08:00:00"",""last_updated_date"":""2024-03-05 10:00:00""}]}"

    <Fact>
    Public Sub SyncAsksForWorkflowsThenDeletedOnes()
        WorkflowActions.SyncWorkflowWithServer()
        Dim msgs = Sent()
        Assert.Equal({"WORKFLOW", "DELETEDWORKFLOW"}, msgs.Select(Function(m) m.GetAttribute("wftype")).ToArray())
        Dim first = msgs(0)
        Assert.Equal("148", first.GetAttribute("cmd"))
        Assert.Equal("5", first.GetAttribute("mt"))
        Assert.Equal(PLUGIN_ID, first.GetAttribute("pluginid"))
        Dim body = JObject.Parse(first.Body)
        Assert.Equal("", CStr(body("sync_date")))
        Assert.Equal(7L, CLng(body("user_id")))
    End Sub

    <Fact>
    Public Sub SyncReplyIsStoredWithItsSyncDate()
        _module.OnReceived(Reply("WORKFLOW", SYNC_REPLY))
        Dim db = OpenDb()
        Dim wf As OTWorkflowArgs = New OTWorkflow().GetWorkflow(db, 5)
        Assert.Equal("Standup", wf.WorkflowName)
        Assert.Equal(7L, wf.CreatedBy)
        Assert.True(wf.IsActive)
        Assert.Equal(New Date(2024, 3, 4, 9, 30, 0, DateTimeKind.Utc).ToLocalTime(), wf.StartDate)
        Dim stored As String = New OTSettings().GetSettingValue(db, "workflow_sync_date")
        Assert.Equal(New Date(2024, 3, 5, 10, 0, 0, DateTimeKind.Utc).ToLocalTime(), OM.Common.Modcommon.ConvertDateString(stored))
        db.Close()
        ' The next sync sends the stored date back, in UTC.
        WorkflowActions.SyncWorkflowWithServer()
        Assert.Equal("2024-03-05 10:00:00", CStr(JObject.Parse(Sent()(0).Body)("sync_date")))
    End Sub

    ''' <summary>Another client of the user switched a workflow off: the server's cmd 116 starts a sync that updates the row here.</summary>
    <Fact>
    Public Sub ChangeOnAnotherClientArrivesThroughTheServersNudge()
        _module.OnReceived(Reply("WORKFLOW", SYNC_REPLY))
        Dim nudge As New Message()
        nudge.SetAttribute("cmd", 116)
        nudge.SetAttribute("pluginid", PLUGIN_ID)
        _module.OnReceived(nudge)
        Dim until As Date = Now.AddSeconds(10)
        While Sent().Count < 2 AndAlso Now < until
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal({"WORKFLOW", "DELETEDWORKFLOW"}, Sent().Select(Function(m) m.GetAttribute("wftype")).ToArray())

        _module.OnReceived(Reply("WORKFLOW", SYNC_REPLY.Replace("""is_active"":true", """is_active"":false").Replace("2024-03-05 10:00:00", "2024-03-06 10:00:00")))
        Dim db = OpenDb()
        Assert.False(New OTWorkflow().GetWorkflow(db, 5).IsActive)
        db.Close()
    End Sub

    <Fact>
    Public Sub ReplyForAnotherPluginIsIgnored()
        _module.OnReceived(Reply("WORKFLOW", SYNC_REPLY, "other-plugin"))
        Dim db = OpenDb()
        Assert.Null(New OTWorkflow().GetWorkflow(db, 5))
        db.Close()
    End Sub

    <Fact>
    Public Sub DeletedReplyRemovesTheRowsAndMovesTheDeleteDate()
        _module.OnReceived(Reply("WORKFLOW", SYNC_REPLY))
        _module.OnReceived(Reply("DELETEDWORKFLOW", "{""ids"":[5],""sync_date"":""2024-03-06 00:00:00""}"))
        Dim db = OpenDb()
        Assert.Null(New OTWorkflow().GetWorkflow(db, 5))
        Assert.False(String.IsNullOrEmpty(New OTSettings().GetSettingValue(db, "workflow_sync_delete_date")))
        db.Close()
    End Sub

    ''' <summary>A refused delete names the ids that are gone already: they leave the local list too.</summary>
    <Fact>
    Public Sub RefusedDeleteStillDropsTheIdsItNames()
        _module.OnReceived(Reply("WORKFLOW", SYNC_REPLY))
        _module.OnReceived(Reply("DELETEWORKFLOW", "{""success"":""False"",""message"":""5""}"))
        Dim db = OpenDb()
        Assert.Null(New OTWorkflow().GetWorkflow(db, 5))
        db.Close()
    End Sub

    <Fact>
    Public Sub SavedWorkflowIsSentAndItsReplyMatchedOnce()
        Dim responses As New List(Of PostWorkflowArg)
        Dim handler As WorkflowEventHandlers.AddResponseEventHandler = Sub(ok, arg, err) responses.Add(arg)
        AddHandler WorkflowEventHandlers.AddResponse, handler
        Try
            Dim start As New Date(2024, 3, 4, 9, 30, 0, DateTimeKind.Local)
            WorkflowActions.AddWorkflow(7, 0, "Standup", "", "", "", "SCHEDULE", "MESSAGE", start, "1", "{}")
            Dim msg = Sent().Single()
            Assert.Equal("ADDWORKFLOW", msg.GetAttribute("wftype"))
            Assert.Equal(TaskActions.StandardDateFormat(start.ToUniversalTime()), CStr(JObject.Parse(msg.Body)("start_date")))

            _module.OnReceived(Reply("ADDWORKFLOW", "{""workflow_id"":12}", id:=msg.Id))
            _module.OnReceived(Reply("ADDWORKFLOW", "{""workflow_id"":12}", id:=msg.Id))
            Assert.Equal(1, responses.Count)
            Assert.Equal(12L, responses(0).workflow_id)
            Assert.Equal("Ann", responses(0).user_name)
        Finally
            RemoveHandler WorkflowEventHandlers.AddResponse, handler
        End Try
    End Sub

    ''' <summary>Starts at midnight, so the text carries no time and the next run is a whole day.</summary>
    <Theory>
    <InlineData("0", "daily")>
    <InlineData("1", "weekly")>
    <InlineData("2", "monthly")>
    <InlineData("3", "yearly")>
    <InlineData("4", "working days")>
    Public Sub NextRunOfEachRepeat(repeat As String, word As String)
        Dim today As Date = Date.Today
        Dim start As Date
        Dim expected As Date
        Dim cal As New CalendarSettings()
        Select Case repeat
            Case "0" : start = today.AddDays(-10) : expected = today.AddDays(1)
            Case "1" : start = today.AddDays(-5) : expected = today.AddDays(2)
            Case "2" : start = New Date(2020, 1, 1) : expected = New Date(today.Year, today.Month, 1).AddMonths(1)
            Case "3" : start = New Date(2020, 1, 1) : expected = New Date(today.Year + 1, 1, 1)
            Case Else
                ' Only Wednesday is a working day.
                cal.WeekendDays.AddRange({0, 1, 2, 4, 5, 6})
                start = today.AddDays(-3)
                expected = today.AddDays(1)
                While expected.DayOfWeek <> DayOfWeek.Wednesday
                    expected = expected.AddDays(1)
                End While
        End Select
        Dim text As String = WorkflowActions.ConvertSceduleToDisplayFormat(cal, start, repeat)
        Dim prefix As String = If(repeat = "4", " repeating ", " repeats ")
        Assert.Equal(OM.Common.Func.ConvertExpandDisplayLeaveDate(expected, False) & prefix & word, text)
    End Sub

End Class
