Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports Xunit

''' <summary>The contact list's order (frmUsers.CDataGridViewComparer over the rows the list keeps) and its headers' clicks.</summary>
Public Class ContactListSortTests

    ' A row as frmUsers keeps it: name, kind, status, key, department, custom group id/name, default flag, recent flag, sort order.
    Private Shared Function Row(name As String, kind As String, key As String, group As String) As String
        Return String.Join("|^|", {name, kind, "Online", key, group, "", "", "False", "False", "0"})
    End Function

    <Fact>
    Public Sub DepartmentsSortByNameWithTheirContactsUnderThemAlphabetically()
        Modcommon.SORT_VIEW = Modcommon.SortType.Groups
        Modcommon.ALL_USERS_TAB_SELECTED = True
        Modcommon.RECENT_TAB_SELECTED = False
        Dim rows As New List(Of String) From {
            Row("Zoe", "U", "3@srv", "Sales"), Row("Sales", "G", "Sales", "Sales"), Row("Adam", "U", "1@srv", "Sales"),
            Row("Admin", "G", "Admin", "Admin"), Row("Bob", "U", "2@srv", "Admin")}
        rows.Sort(New PrivoRio.frmUsers.CDataGridViewComparer(False))
        Assert.Equal({"Admin", "Bob", "Sales", "Adam", "Zoe"}, rows.Select(Function(r) r.Split({"|^|"}, StringSplitOptions.None)(0)).ToArray())
    End Sub

    <Fact>
    Public Sub TheDefaultDepartmentLeadsWhicheverPlaceItHasInTheList()
        Modcommon.SORT_VIEW = Modcommon.SortType.Groups
        Modcommon.ALL_USERS_TAB_SELECTED = True
        Modcommon.RECENT_TAB_SELECTED = False
        Dim sales = String.Join("|^|", {"Sales", "G", "Online", "Sales", "Sales", "", "", "True", "False", "0"})
        Dim rows As New List(Of String) From {Row("Admin", "G", "Admin", "Admin"), sales}
        rows.Sort(New PrivoRio.frmUsers.CDataGridViewComparer(False))
        Assert.Equal({"Sales", "Admin"}, rows.Select(Function(r) r.Split({"|^|"}, StringSplitOptions.None)(0)).ToArray())
    End Sub

    <Fact>
    Public Sub TheOfflineHeaderGoesWhenItsLastContactComesOnline()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-offline-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OMRepository(Path.Combine(dir, "OM.db3"))
        ExClient.Init(New XMPPClient With {.UserId = 9380, .Displayname = "ANN", .Groupname = "Audit", .UserKey = "9380@test.local", .Authenticated = True, .ReceivedPresense = True, .IsRosterEnd = True})
        Dim carl As New OM.User.LUser With {.UserId = 9381, .Name = "CARL", .Groupname = "Audit", .Key = "9381@test.local", .UserStatus = OM.User.UserStatus.Offline}
        OM.User.UserCollection.Add(9381L, carl)
        Modcommon.SORT_VIEW = Modcommon.SortType.Groups
        Modcommon.ALL_USERS_TAB_SELECTED = True
        Modcommon.RECENT_TAB_SELECTED = False
        ' carl is the only offline contact the list shows
        Dim others = OM.User.UserCollection.GetOfflineUsers().Where(Function(u) u IsNot carl AndAlso Not u.IsHidden).ToList()
        others.ForEach(Sub(u) u.IsHidden = True)
        Try
            Dim list = PrivoRio.My.MyProject.Forms.frmUsers
            list.Show()
            list.ShowAllUsers()
            Dim offlineHeader = Function() list.userstable.Rows.Cast(Of DataRow)().Any(Function(r) CStr(r(0)).Split({"|^|"}, StringSplitOptions.None)(1) = "O")
            Assert.True(offlineHeader())
            ' carl signs in: the list moves him from Offline Users to his department
            carl.UserStatus = OM.User.UserStatus.Online
            list.AddUserOnline(carl)
            Assert.False(offlineHeader())
        Finally
            others.ForEach(Sub(u) u.IsHidden = False)
        End Try
    End Sub

    <Fact>
    Public Sub AHeaderClickOpensAndClosesItsDepartmentAndChatRoomsKeepsItsHeader()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-hide-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OMRepository(Path.Combine(dir, "OM.db3"))
        Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Planning", .ChatRoomKey = "r37@conference.test.local", .NewChatRoomName = "Planning", .NewChatRoomKey = "r37@conference.test.local", .UpdatedDate = Now})
        ExClient.Init(New XMPPClient With {.UserId = 9370, .Displayname = "ANN", .Groupname = "Legal", .UserKey = "9370@test.local", .Authenticated = True, .ReceivedPresense = True, .IsRosterEnd = True})
        OM.User.UserCollection.Add(9371L, New OM.User.LUser With {.UserId = 9371, .Name = "BOB", .Groupname = "Legal", .Key = "9371@test.local", .UserStatus = OM.User.UserStatus.Online})
        Modcommon.SORT_VIEW = Modcommon.SortType.Groups
        ' Legal closed, as a sign-in reads the stored HideGroups
        PrivoRio.HideGroupHelper.SetGroups("Legal")
        Dim list = PrivoRio.My.MyProject.Forms.frmUsers
        list.Show()
        list.ShowAllUsers()
        Dim listed = Function(key As String) list.userstable.Rows.Cast(Of DataRow)().Any(Function(r) CStr(r(0)).Contains("|^|" & key & "|^|"))
        Dim clickHeader = Sub(key As String)
                              Dim i = Enumerable.Range(0, list.userstable.Rows.Count).First(Function(n) CStr(list.userstable.Rows(n)(0)).Contains("|^|" & key & "|^|"))
                              ' the grid fills the row's cell as it shows it (CellValueNeeded)
                              Dim shown = list.dgvUsers(0, i).Value
                              GetType(DataGridView).GetMethod("OnCellMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list.dgvUsers,
                                  {New DataGridViewCellMouseEventArgs(0, i, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))})
                          End Sub
        Try
            Assert.False(listed("9371@test.local"))
            clickHeader("Legal")
            Assert.True(PumpUntil(Function() listed("9371@test.local")))
            clickHeader("Legal")
            Assert.True(PumpUntil(Function() Not listed("9371@test.local")))
            clickHeader("Chat Rooms")
            Assert.True(PumpUntil(Function() Not listed("r37@conference.test.local")))
            ' the headers stay to be clicked again
            Assert.True(listed("Legal") AndAlso listed("Chat Rooms"))
        Finally
            PrivoRio.HideGroupHelper.SetGroups("")
        End Try
    End Sub

End Class
