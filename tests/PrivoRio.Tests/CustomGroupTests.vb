Imports System.IO
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Custom groups as the server sends them (ManageData, GetCustomGroups) land in the local database.</summary>
Public Class CustomGroupTests

    <Fact>
    Public Sub FullRefreshStoresTheGroupsWithTheirMembersAndDropsTheDeletedOnes()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-cg-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OMRepository(Path.Combine(dir, "OM.db3"))
        Modcommon.OMDB.AddCustomGroup(New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = 9, .CustomGroupName = "Old", .IsDefault = False})

        Dim m As New Message With {.Body = "5||Team||0||12,13||Sales||room1@conference||2"}
        m.SetAttribute("fullrefresh", "1")
        m.SetAttribute("customgroups", "9")
        PrivoRio.CustomGroupHelper.ProcessCustomGroups(m)

        Dim group = Modcommon.OMDB.GetCustomGroups().Single()
        Assert.Equal("Team", group.CustomGroupName)
        Assert.Equal(2, group.SortOrder)
        Dim members = Modcommon.OMDB.GetCustomGroupUsers().Where(Function(u) u.CustomGroupID = group.CustomGroupID).ToList()
        Assert.Equal({12L, 13L}, members.Where(Function(u) u.ServerUserID > 0).Select(Function(u) u.ServerUserID).OrderBy(Function(x) x).ToArray())
        Assert.Contains(members, Function(u) u.GroupName = "Sales")
        Assert.Contains(members, Function(u) u.ChatroomKey = "room1@conference")
    End Sub

    <Fact>
    Public Sub AGroupSentWithoutASortOrderIsStoredWithZeroNotThePreviousGroupsOrder()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-cg-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OMRepository(Path.Combine(dir, "OM.db3"))

        ' the second record's sort-order field is empty
        Dim m As New Message With {.Body = "5||Team||0||12||||||2;6||Sales||0||13||||||"}
        PrivoRio.CustomGroupHelper.ProcessCustomGroups(m)

        Dim groups = Modcommon.OMDB.GetCustomGroups()
        Assert.Equal(2, groups.Single(Function(g) g.CustomGroupName = "Team").SortOrder)
        Assert.Equal(0, groups.Single(Function(g) g.CustomGroupName = "Sales").SortOrder)
    End Sub

    <Fact>
    Public Sub TypedTextInTheAddUsersBoxOffersTheUserJustUnderItAndAClickAddsHim()
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann"), bob = sv.SignIn("bob")
            sv.UseAsProgramUser(ann)
            Dim host As New PrivoRio.UserHost() ' as frmMain makes it at sign-in: the box reads the users through UserServices
            OM.User.UserCollection.Add(bob.UserId, New OM.User.LUser With {.UserId = bob.UserId, .Name = "Bobbie", .Key = bob.UserId & "@test.local"})
            ' Preferences > Groups > Add on a directory of more than 200 users
            Using f As New PrivoRio.frmCustomGroupsNew(True, False)
                f.Show()
                f.SearchUserBox.txtUser.Text = "Bo"

                Dim list = f.Controls.OfType(Of Windows.Forms.ListBox)().Single()
                Assert.True(list.Visible)
                Assert.Equal(f.PointToClient(f.SearchUserBox.PointToScreen(New Drawing.Point(0, f.SearchUserBox.Height))).Y, list.Top)
                list.SelectedIndex = list.FindStringExact("Bobbie")
                Click(list)
                Assert.Equal({"Bobbie"}, f.SearchUserBox.SelectedUsers.Select(Function(u) u.Name).ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TypedTextInForwardsToBoxOffersACustomGroupWhoseChipForwardsToItsMembers()
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann"), bob = sv.SignIn("bob")
            sv.UseAsProgramUser(ann)
            Dim host As New PrivoRio.UserHost()
            Dim ids = {bob.UserId, 9372L} ' bob and carl, in OM.db3's custom group Team
            For Each id In ids
                OM.User.UserCollection.Add(id, New OM.User.LUser With {.UserId = id, .Name = If(id = 9372, "CARL", "BOB"), .Key = id & "@test.local"})
            Next
            Dim team = Modcommon.OMDB.AddCustomGroup(New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = 5, .CustomGroupName = "Team"})
            Modcommon.OMDB.AddCusGroupUsers(team, ids.Select(Function(id) New OM.OMDB.DTO.CustomGroupUser With {.ServerUserID = id, .IsActive = True}))
            Using f As New PrivoRio.ForwardMessage()
                f.Show()
                f.ToUserBox.txtUser.Text = "Te"
                Dim list = f.Controls.OfType(Of Windows.Forms.ListBox)().Single()
                list.SelectedIndex = list.FindStringExact("Team (2)")
                Click(list)
                Assert.True(f.ToUserBox.SelectedUsers.Single().IsCustomGroup)
                ' the send's own collect code, once the To menu it reads the members from is loaded
                Assert.True(PumpUntil(Function() f.mnuChatGroups.DropDownItems.ContainsKey("Team (2)")))
                Dim servers As New Microsoft.VisualBasic.Collection
                GetType(PrivoRio.ForwardMessage).GetMethod("CollectUserCollection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {False, False, servers, Nothing, Nothing, New List(Of String)})
                Assert.Equal(ids.Select(Function(id) id & "@test.local"), DirectCast(servers("test.local"), Microsoft.VisualBasic.Collection).Cast(Of String)())
            End Using
            ' Preferences > Groups > Add offers no custom group
            Using g As New PrivoRio.frmCustomGroupsNew(True, False)
                g.Show()
                g.SearchUserBox.txtUser.Text = "Te"
                Assert.DoesNotContain(g.Controls.OfType(Of Windows.Forms.ListBox)().SelectMany(Function(l) l.Items.Cast(Of SearchUser)()), Function(s) s.IsCustomGroup)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SavingAnEditedGroupKeepsItsDepartment()
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann"), bob = sv.SignIn("bob")
            sv.UseAsProgramUser(ann)
            Dim atAnn = sv.Received(ann)
            Dim host As New PrivoRio.UserHost()
            OM.User.UserCollection.Add(bob.UserId, New OM.User.LUser With {.UserId = bob.UserId, .Name = "BOB", .Key = bob.UserId & "@test.local"})
            ' Team on the server and in OM.db3: bob and the department Sales
            Dim serverFile = Path.Combine(sv.Dir, "CustomGroups", ann.UserId & ".txt")
            Directory.CreateDirectory(Path.GetDirectoryName(serverFile))
            File.WriteAllLines(serverFile, {"1||Team||0||" & bob.UserId & "||Sales||||0"})
            Dim team = Modcommon.OMDB.AddCustomGroup(New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = 1, .CustomGroupName = "Team"})
            Modcommon.OMDB.AddCusGroupUsers(team, {New OM.OMDB.DTO.CustomGroupUser With {.ServerUserID = bob.UserId, .IsActive = True}, New OM.OMDB.DTO.CustomGroupUser With {.GroupName = "Sales", .IsActive = True}})
            ' Preferences > Groups > Edit, then Save with its members unchanged
            Using f As New PrivoRio.frmCustomGroupsNew(True, False)
                f.Show()
                f.EditCusGroup(team)
                Click(f.lblSaveSettings)
                Assert.NotNull(FirstReceived(Of Message)(atAnn, Function(m) m.GetAttribute("cmd") = "2", AddressOf Windows.Forms.Application.DoEvents))
            End Using
            Assert.Equal("1||Team||0||" & bob.UserId & "||Sales||||0", File.ReadAllLines(serverFile).Single())
        End Using
    End Sub

End Class
