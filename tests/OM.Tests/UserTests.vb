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

End Class
