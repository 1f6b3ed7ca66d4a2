Imports OM.User
Imports Xunit

Public Class UserTests

    <Fact>
    Public Sub UserCollectionFindsUsersByIdAndNameAndHidesHiddenOnes()
        UserCollection.Add(910001, New LUser With {.UserId = 910001, .Name = "Ann Test", .UserStatus = UserStatus.Online})
        UserCollection.Add(910002, New LUser With {.UserId = 910002, .Name = "Bob Hidden", .IsHidden = True})

        Assert.Equal("Ann Test", UserCollection.GetUser(910001).Name)
        Assert.Equal(910001, UserCollection.GetUserByName("ann test").UserId)
        Assert.Null(UserCollection.GetUser(910099))
        Assert.DoesNotContain(UserCollection.GetUsers(), Function(u) u.UserId = 910002)
        Assert.Contains(UserCollection.GetAllUsers(), Function(u) u.UserId = 910002)
        Assert.Contains(UserCollection.GetOfflineUsers(), Function(u) u.UserId = 910002)
        Assert.DoesNotContain(UserCollection.GetOfflineUsers(), Function(u) u.UserId = 910001)
    End Sub

    <Fact>
    Public Sub StatusTextSpellsTheStatusNameInWords()
        Assert.Equal("Do Not Disturb", UserStatus.DoNotDisturb.ToFullString())
        Assert.Equal("Online Mobile", UserStatus.Online_Mobile.ToFullString())
        Assert.Equal("Offline", UserStatusText.ToFullString(UserStatus.Offline))
    End Sub

    <Fact>
    Public Sub GroupCollectionLeavesCustomGroupsOutOfDepartments()
        GroupCollection.Add("Sales-T", New GroupInfo With {.Groupname = "Sales-T"})
        GroupCollection.Add("Friends-T", New GroupInfo With {.Groupname = "Friends-T", .IsCustomGroup = True})

        Assert.True(GroupCollection.CheckGroupExists("Sales-T"))
        Assert.Contains(GroupCollection.GetUserGroupsOnly(), Function(g) g.Groupname = "Sales-T")
        Assert.DoesNotContain(GroupCollection.GetUserGroupsOnly(), Function(g) g.Groupname = "Friends-T")
    End Sub

End Class
