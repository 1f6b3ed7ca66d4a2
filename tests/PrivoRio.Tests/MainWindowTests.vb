Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>The plug-ins found at sign-in (PluginServices.FindPlugins over the Plugins folder), as frmMain binds them to the left rail.</summary>
Public Class PluginRailTests

    <Fact>
    Public Sub ReportAndWorkflowAreFoundWithTheirListingAndModuleClasses()
        Dim root = Path.Combine(Path.GetTempPath(), "pr-plugins-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        PrivoRio.PluginServices.CopyDefaultPluginFiles(root)
        For Each t In {GetType(BELREDOR.Report.ReportModule), GetType(BELREDOR.Workflow.WorkflowModule)}
            File.Copy(t.Assembly.Location, Path.Combine(Modcommon.PLUGIN_PATH, Path.GetFileName(t.Assembly.Location)))
        Next

        Dim plugins = PrivoRio.PluginServices.FindPlugins()

        ' BindPlugins gives Report its icon (listing class) and module.
        Assert.Equal("BELREDOR.Report.TempList", plugins.Single(Function(p) p.IModuleClassName = "BELREDOR.Report.ReportModule").ListingClassName)
        ' ToggleLocalPlugins looks Workflow up by its module class.
        Assert.Equal("BELREDOR.Workflow.TempList", plugins.Single(Function(p) p.IModuleClassName = "BELREDOR.Workflow.WorkflowModule").ListingClassName)
    End Sub

End Class

''' <summary>The main window's search box as ann uses it: Enter or a double click on the contacts and messages found, Enter on text that only her messages hold.</summary>
Public Class MainWindowSearchTests
    Inherits AnnAndBob

    Private ReadOnly _main As PrivoRio.frmMain = PrivoRio.My.MyProject.Forms.frmMain
    Private ReadOnly _bobUser As OM.User.LUser

    Public Sub New()
        Modcommon.CHATLOG_SAVE = True
        Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
        Dim bobJid As New Jid(_bob.UserId & "@test.local")
        ' online, as his presence left him
        _bobUser = New OM.User.LUser With {.UserId = _bob.UserId, .Name = "BOBBY", .Key = bobJid.Bare, .JKey = bobJid, .Status = "Available"}
        OM.User.UserCollection.Add(_bob.UserId, _bobUser)
        ' the main window shows the contact list (loaded, it starts a client of its own: ann's is the program's again)
        _main.Show()
        _main.LoadForms(Modcommon.FrmType.User, True, False)
        ExClient.Init(_ann)
    End Sub

    Private Sub TypeAndPressEnter(text As String)
        ' a click on "Search People or Message", then the text typed
        _main.ShowSearch(text)
        Windows.Forms.Application.DoEvents()
        GetType(Windows.Forms.Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(_main.txtSearch, {New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.Enter)})
    End Sub

    <Fact>
    Public Sub EnterOpensTheChatOfTheContactFound()
        TypeAndPressEnter("bobb")

        Assert.True(Modcommon.ICHAT_TABS.IsChatFormExsits(_bobUser.Key))
    End Sub

    <Fact>
    Public Sub DoubleClickOpensTheChatOfTheContactFound()
        _main.ShowSearch("bo")
        Windows.Forms.Application.DoEvents()
        Dim grid = PrivoRio.My.MyProject.Forms.frmUsers.dgvFilterUsers

        DoubleClick(grid, grid.Rows.Cast(Of Windows.Forms.DataGridViewRow)().First(Function(r) CType(r.Cells(0), TextAndImageCell).UserId = _bob.UserId).Index)

        Assert.True(PumpUntil(Function() Modcommon.ICHAT_TABS.IsChatFormExsits(_bobUser.Key)))
    End Sub

    <Fact>
    Public Sub DoubleClickOnAFoundMessageOpensTheChatOfItsContact()
        PrivoRio.ChatMaster.ReceiveMessage(New Message With {.Type = MessageType.chat, .From = New Jid(_bob.UserId & "@test.local/pc"), .To = New Jid(_ann.UserId & "@test.local"), .Body = "lunch at noon", .Id = "m1"})
        ' ann closes the chat the message opened
        Modcommon.ICHAT_TABS.CloseTab(_bobUser.Key)
        TypeAndPressEnter("lunch")
        Dim grid = PrivoRio.My.MyProject.Forms.frmUsers.dgvFilterUsers

        DoubleClick(grid, grid.Rows.Cast(Of Windows.Forms.DataGridViewRow)().First(Function(r) CType(r.Cells(0), TextAndImageCell).IsMessage).Index)

        Assert.True(PumpUntil(Function() Modcommon.ICHAT_TABS.IsChatFormExsits(_bobUser.Key)))
    End Sub

    <Fact>
    Public Sub DoubleClickOnAFoundGroupChatMessageOpensTheGroupChat()
        PrivoRio.ChatMaster.ReceiveMessage(New Message With {.Type = MessageType.groupchat, .From = New Jid("team@conference.test.local/BOB"), .To = New Jid(_ann.UserId & "@test.local"), .Body = "quarterly figures", .Id = "g1"})
        ' ann closes the chat the message opened
        Modcommon.ICHAT_TABS.CloseTab("team@conference.test.local")
        TypeAndPressEnter("quarterly")
        Dim grid = PrivoRio.My.MyProject.Forms.frmUsers.dgvFilterUsers

        DoubleClick(grid, grid.Rows.Cast(Of Windows.Forms.DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Tag) = "GC").Index)

        Assert.True(PumpUntil(Function() Modcommon.ICHAT_TABS.IsChatFormExsits("team@conference.test.local")))
    End Sub

    <Fact>
    Public Sub DoubleClickInTheGroupChatsAddUsersListInvitesOnlyTheContactClicked()
        ' ann's group chat, opened by bob's message, and its add-users list with bob and carl
        PrivoRio.ChatMaster.ReceiveMessage(New Message With {.Type = MessageType.groupchat, .From = New Jid("team@conference.test.local/BOB"), .To = New Jid(_ann.UserId & "@test.local"), .Body = "who else?", .Id = "g2"})
        OM.User.UserCollection.Add(9372L, New OM.User.LUser With {.UserId = 9372, .Name = "CARL", .Key = "9372@test.local", .JKey = New Jid("9372@test.local"), .Status = "Available"})
        Using f As New PrivoRio.SearchUsers("team@conference.test.local")
            f.Show()
            Click(f.lbluserss)
            Dim names = Function() f.dgvusers.Rows.Cast(Of Windows.Forms.DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).ToList()
            Dim before = names()

            DoubleClick(f.dgvusers, 0)

            ' the contact clicked is invited and leaves the list; the one below stays
            Assert.Equal(before.Skip(1), names())
        End Using
    End Sub

    Private Shared Sub DoubleClick(grid As Windows.Forms.DataGridView, row As Integer)
        ' the two clicks of a double click on the found row
        Dim e As New Windows.Forms.DataGridViewCellMouseEventArgs(0, row, 10, 10, New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, 10, 10, 0))
        For Each name In {"OnCellMouseClick", "OnCellMouseDoubleClick"}
            GetType(Windows.Forms.DataGridView).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {e})
        Next
    End Sub

    <Fact>
    Public Sub EnterListsTheMessagesThatHoldTheText()
        PrivoRio.ChatMaster.ReceiveMessage(New Message With {.Type = MessageType.chat, .From = New Jid(_bob.UserId & "@test.local/pc"), .To = New Jid(_ann.UserId & "@test.local"), .Body = "lunch at noon", .Id = "m1"})

        TypeAndPressEnter("lunch")

        Dim rows = PrivoRio.My.MyProject.Forms.frmUsers.dgvFilterUsers.Rows.Cast(Of Windows.Forms.DataGridViewRow)()
        Assert.Contains(rows, Function(r) CType(r.Cells(0), TextAndImageCell).UserId = _bob.UserId)
    End Sub

End Class
