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

End Class
