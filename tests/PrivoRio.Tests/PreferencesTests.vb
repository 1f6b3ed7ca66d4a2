Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

<Assembly: TestFramework("PrivoRio.Tests.DisplayTestFramework", "PrivoRio.Tests")>

''' <summary>Set up before any test: the windows need an X display; without one, an Xvfb of its own that ends with the tests.</summary>
Public Class DisplayTestFramework
    Inherits Xunit.Sdk.XunitTestFramework

    Public Sub New(sink As Xunit.Abstractions.IMessageSink)
        MyBase.New(sink)
        TestDisplay.Ensure()
    End Sub
End Class

''' <summary>Preferences (e-mail, Save), the view log's search box and the profile's status history, as the user drives them.</summary>
Public Class PreferencesTests

    ''' <summary>The Settings table: every key the program's option classes keep, with its stored value.</summary>
    Private Shared Function StoredSettings() As Dictionary(Of String, String)
        Dim names = GetType(PrivoRio.frmSettings).Assembly.GetTypes().SelectMany(Function(t) t.GetProperties()).
            Select(Function(p) p.GetCustomAttribute(Of SettingsAttribute)()).Where(Function(a) a IsNot Nothing).Select(Function(a) a.Type).Distinct().ToArray()
        Return Modcommon.OMDB.GetSettingsValue(names, True).ToDictionary(Function(s) s.Type, Function(s) s.Value)
    End Function

    ''' <summary>Signs in name on the stand-in as the client does, with its own local database.</summary>
    Private Shared Function SignIn(sv As StandIn, name As String) As XMPPClient
        Dim c = sv.SignIn(name)
        sv.UseAsProgramUser(c)
        ' as the main window does after the roster came
        Dim host As New PrivoRio.UserHost()
        OM.User.UserCollection.Add(c.UserId, New OM.User.LUser With {.UserId = c.UserId, .Name = name.ToUpper(), .JKey = c.MyJid})
        Return c
    End Function

    <Fact>
    Public Sub TheEmailSetInPreferencesIsKeptAndSaveClosesTheWindow()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            Dim f As New PrivoRio.frmSettings()
            f.Show()
            f.txtEmail.TBox.Text = "ann@example.com"
            Click(f.lblSaveSettings)
            Assert.True(PumpUntil(Function() f.IsDisposed))
            Assert.Equal("ann@example.com", Modcommon.OMDB.GetSettingsValue("email", "", True))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAfterOneChangeLeavesTheOtherSettingsAsTheyWere()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            ' the settings as the program keeps them from its first start
            PrivoRio.UserSettings.SetDefaultAttributes(PrivoRio.UserSettings.GetDefaultAttributes())
            PrivoRio.UserSettings.SetVoiceChatOptions(PrivoRio.UserSettings.GetVoiceChatOptions())
            Dim before = StoredSettings()
            Dim f As New PrivoRio.frmSettings()
            f.Show()
            Click(f.Controls.Find("chksharecursor", True)(0))
            Click(f.lblSaveSettings)
            Assert.True(PumpUntil(Function() f.IsDisposed))

            Dim after = StoredSettings()
            Assert.Equal("False", after("sharecursor"))
            For Each kv In before.Where(Function(b) b.Key <> "sharecursor")
                Assert.Equal(kv.Key & "=" & kv.Value, kv.Key & "=" & after(kv.Key))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ACustomStatusAddedAndSavedIsStoredWithItsChatWindow()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            Dim f As New PrivoRio.frmSettings()
            f.Show()
            Click(f.lblCustomStatus)
            f.txtStatus.TBox.Text = "At lunch"
            Click(f.lblCusAdd)
            Click(f.lblSaveSettings)
            Assert.True(PumpUntil(Function() f.IsDisposed))
            Dim cs = Assert.Single(Modcommon.OMDB.GetCustomStatus())
            Assert.Equal("At lunch|Open Normal", cs.Status & "|" & cs.ChatWindow)
        End Using
    End Sub

    <Fact>
    Public Sub TheIdleMinutesOfTheGeneralPageStayWhenTheChatPageIsOpened()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            ' no idle time forced by the server
            Modcommon.IDLE_MIN = ""
            Dim general = PrivoRio.UserSettings.GetGeneralOptions()
            general.IdleMinute = "15"
            PrivoRio.UserSettings.SetGeneralOptions(general)
            Dim f As New PrivoRio.frmSettings()
            f.Show()
            Click(f.lblChat)
            Click(f.chkGenexit)
            Click(f.lblSaveSettings)
            Assert.True(PumpUntil(Function() f.IsDisposed))
            Assert.Equal("15", PrivoRio.UserSettings.GetGeneralOptions().IdleMinute)
        End Using
    End Sub

    <Fact>
    Public Sub SavingOptionsWithNoSettingsStoreReportsFailure()
        Dim db = Modcommon.OMDB
        Try
            ' no one signed in yet, so no local settings store
            Modcommon.OMDB = Nothing
            Assert.False(PrivoRio.UserSettings.SetGeneralOptions(New PrivoRio.GeneralOptions()))
        Finally
            Modcommon.OMDB = db
        End Try
    End Sub

    <Fact>
    Public Sub RemovingTheOnlyHiddenGroupEmptiesItsList()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            Modcommon.OMDB.AddHideUserGroup(New OM.OMDB.DTO.HideUserGroup With {.UserId = 0, .GroupName = "Sales"})
            Modcommon.HIDE_USER_GROUPS = Nothing
            Dim f As New PrivoRio.frmSettings()
            f.Show()
            Dim chip = Assert.Single(f.FLPhidegroup.Controls.OfType(Of CurveUser)())
            ' the x beside the group's name
            Click(chip.Controls.OfType(Of Label)().Single(Function(l) l IsNot chip.lblDisplayname))
            Assert.Empty(f.FLPhidegroup.Controls)
            Assert.Empty(Modcommon.OMDB.GetHideUserGroup())
            f.Close()
            Modcommon.HIDE_USER_GROUPS = Nothing
        End Using
    End Sub

    <Fact>
    Public Sub EnterInTheLogsSearchBoxRunsTheSearch()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(sv.Dir, "OMLog.db3"))
            Dim f As New PrivoRio.frmViewLog()
            f.Show()
            f.txtFilterSearch.TBox.Text = "budget"
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.txtFilterSearch.TBox, {New KeyEventArgs(Keys.Enter)})
            Assert.Equal("budget", f.SearchMsg)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TheLogsOthersFilterCanBeChosenAgainAfterAnotherFilter()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            Dim f As New PrivoRio.frmViewLog()
            f.Show()
            f.mnuOthers.PerformClick()
            f.mnuImage.PerformClick()
            f.mnuOthers.PerformClick()
            Assert.Equal("days:all is:others", f.txtFilterSearch.TBox.Text)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub EnterInTheLogsSearchListPicksTheUserDownHighlighted()
        Using sv As New StandIn()
            SignIn(sv, "ann")
            For Each u In {(9801L, "QUILLA"), (9802L, "QUILLB"), (9803L, "QUILLC")}
                OM.User.UserCollection.Add(u.Item1, New OM.User.LUser With {.UserId = u.Item1, .Name = u.Item2, .Key = u.Item1 & "@test.local", .UserStatus = OM.User.UserStatus.Online})
            Next
            Dim f As New PrivoRio.frmViewLog()
            f.Show()
            Dim picked As String = Nothing
            AddHandler f.cboSearchUser.DropDownSelectedValue, Sub(name) picked = name
            Dim press = Sub(c As Control, k As Keys) GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New KeyEventArgs(k)})
            f.txtFilterSearch.TBox.Focus()
            f.txtFilterSearch.TBox.Text = "quill"
            Dim grid = f.cboSearchUser.dgvUsers
            Assert.Equal(3, grid.RowCount)
            Dim second = CStr(grid.Rows(1).Cells(0).Value)

            ' Down in the box highlights the second name and takes the focus to the list; Enter there
            press(f.txtFilterSearch.TBox, Keys.Down)
            Assert.True(grid.Item(0, 1).Selected)
            press(grid, Keys.Enter)

            Assert.Equal(second, picked)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TheStatusHistoryNamesSteppedOut()
        Using sv As New StandIn()
            Dim bob = sv.Client("bob")
            bob.Connect()
            Dim ann = SignIn(sv, "ann")
            Assert.True(WaitFor(Function() bob.Authenticated))
            Dim annSeen As Boolean, history As OM.Packet.protocol.client.Message = Nothing
            AddHandler bob.OnPresence, Sub(s, p) annSeen = annSeen OrElse p.Show = ShowType.xa
            AddHandler bob.OnMessage, Sub(s, m) If m.GetAttribute("mt") = CStr(CInt(MessageSubTypeType.statushistory)) Then history = m
            ' ann picks Stepped Out on the status menu (frmMain.SetMyStatus)
            ann.UserStatus = ShowType.xa
            PrivoRio.Actions.SendPresence()
            Assert.True(WaitFor(Function() annSeen))

            ' bob opens ann's profile
            PrivoRio.Actions.RequestStatusHistory(bob, ann.MyJid)
            Assert.True(WaitFor(Function() history IsNot Nothing))
            Assert.Contains("""Stepped Out""", history.Body)
            Assert.DoesNotContain("""xa""", history.Body)
        End Using
    End Sub

End Class
