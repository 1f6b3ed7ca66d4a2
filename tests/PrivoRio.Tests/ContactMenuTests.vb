Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit


''' <summary>
''' The contact list's menu jobs: the chat a contact's row opens is the one the chat window sends
''' to, View ▸ Popup, Sort by Gender, Open Received Folder.
''' </summary>
Public Class ContactMenuTests

    Private Shared Function Contact(c As XMPPClient, name As String) As OM.User.LUser
        Dim u As New OM.User.LUser With {.UserId = c.UserId, .Name = name, .Key = c.UserId & "@test.local", .JKey = New Jid(c.UserId & "@test.local"), .UserStatus = OM.User.UserStatus.Online}
        OM.User.UserCollection.Add(u.UserId, u)
        Return u
    End Function

    ''' <summary>ann, bob and carl (added to ann's group) signed in, in that order; the program is the one named, in the tabbed view.</summary>
    Private Shared Function SignInThreeTabbed(sv As StandIn, programUser As String) As XMPPClient()
        Dim first = sv.Repo.GetUser(1)
        sv.Repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = first.CompanyID, .DisplayName = "CARL", .LoginName = "carl", .Password = sv.Repo.SaltMd5AddSecret("carlpw"),
                                                     .GroupId = first.GroupId, .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
        Dim users = {"ann", "bob", "carl"}.Select(Function(n) sv.SignIn(n)).ToArray()
        sv.UseAsProgramUser(users.First(Function(c) c.Username = programUser))
        Modcommon.WINDOW_VIEW = Modcommon.WindowViewType.Tabbed
        Modcommon.DEFAULTVIEW = True
        Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
        Return users
    End Function

    <Fact>
    Public Sub ALineSentAfterOpeningASecondChatReachesTheSecondContact()
        Using sv As New StandIn()
            Dim users = SignInThreeTabbed(sv, "ann")
            Dim ann = users(0), bob = users(1), carl = users(2)
            Dim atCarl = sv.Received(carl), atBob = sv.Received(bob)

            ' a double click on a row, and Send ▸ File / Clipboard Text, open the chat through Actions.OpenChatWindow
            PrivoRio.Actions.OpenChatWindow(Contact(bob, "BOB"))
            ' the main window, loaded by the first chat, starts a client of its own: ann is the signed-in one
            ExClient.Init(ann)
            Dim chat = PrivoRio.Actions.OpenChatWindow(Contact(carl, "CARL"))
            chat.Send("for carl")

            Assert.NotNull(FirstReceived(Of Message)(atCarl, Function(m) m.Body = "for carl"))
            Assert.DoesNotContain(atBob.OfType(Of Message)(), Function(m) m.Body = "for carl")
        End Using
    End Sub

    <Fact>
    Public Sub AfterViewPopupEachChatHasItsWindowAndALineGoesToTheChatItNames()
        Using sv As New StandIn()
            Dim users = SignInThreeTabbed(sv, "carl")
            Dim ann = users(0), bob = users(1), carl = users(2)
            Dim atAnn = sv.Received(ann), atBob = sv.Received(bob)
            Dim annUser = Contact(ann, "ANN")
            ' signed in Tabbed, ann's chat in the main window, then View ▸ Popup on the contact list's menu
            PrivoRio.Actions.OpenChatWindow(annUser)
            ExClient.Init(carl)
            PrivoRio.My.MyProject.Forms.frmUsers.mnuPopup.PerformClick()

            Dim bobChat = PrivoRio.Actions.OpenChatWindow(Contact(bob, "BOB"))
            Dim annChat = PrivoRio.Actions.OpenChatWindow(annUser)
            annChat.Send("for ann")
            ' the other tests' view
            Modcommon.DEFAULTVIEW = True
            Modcommon.WINDOW_VIEW = Modcommon.WindowViewType.Tabbed

            ' ann's chat is a window of its own, not the main window's tab host, nor bob's window
            Assert.True(annChat.TopLevel)
            Assert.NotSame(annChat, bobChat)
            Assert.NotNull(FirstReceived(Of Message)(atAnn, Function(m) m.Body = "for ann"))
            Assert.DoesNotContain(atBob.OfType(Of Message)(), Function(m) m.Body = "for ann")
        End Using
    End Sub

    <Fact>
    Public Sub SortByGenderListsEachGenderTogetherByName()
        Modcommon.SORT_VIEW = Modcommon.SortType.Gender
        Modcommon.ALL_USERS_TAB_SELECTED = True
        Modcommon.RECENT_TAB_SELECTED = False
        Dim rows As New List(Of String)
        For Each g In {Tuple.Create(21L, "Zoe", "F"), Tuple.Create(22L, "Bob", "M"), Tuple.Create(23L, "Ann", "F"), Tuple.Create(24L, "Adam", "M")}
            ' the Gender comes with the contact's vCard (Actions.ProcessIQ)
            OM.User.UserCollection.Add(g.Item1, New OM.User.LUser With {.UserId = g.Item1, .Name = g.Item2, .Gender = g.Item3, .Key = g.Item1 & "@srv"})
            ' a row as frmUsers keeps it: name, kind, status, key, department...
            rows.Add(String.Join("|^|", {g.Item2, "U", "Online", g.Item1 & "@srv", "Sales", "", "", "False", "False", "0"}))
        Next

        rows.Sort(New PrivoRio.frmUsers.GenderComparer())

        Assert.Equal({"Ann", "Zoe", "Adam", "Bob"}, rows.Select(Function(r) r.Split({"|^|"}, StringSplitOptions.None)(0)).ToArray())
    End Sub

    <Fact>
    Public Sub OpenReceivedFolderOpensTheFolderReceivedFilesAreWrittenTo()
        Modcommon.FILE_PATH = Path.Combine(Path.GetTempPath(), "pr-received-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Modcommon.FILE_PATH)

        Dim list As New PrivoRio.frmUsers()
        list.mnuOpenReceivedFolder.PerformClick()

        ' OM.File.FileTransfer writes received files there; the system is asked to open it (no file manager here)
        Assert.True(Directory.Exists(Path.Combine(Modcommon.FILE_PATH, "Received Files")))
    End Sub

End Class
