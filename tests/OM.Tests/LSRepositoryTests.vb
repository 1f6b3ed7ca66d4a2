Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports Xunit

Public Class LSRepositoryTests

    ''' <summary>Adds a user as ServerManager's frmUser does and reads it back from a fresh connection.</summary>
    Private Shared Sub AddUserAndReadBack(dbType As String, connection As String)
        Dim ls = New LSRepository(dbType, connection)
        Dim login = "ann" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim groupID = ls.AddGroup(New Group With {.CompanyID = 1, .GroupName = "Sales"})
        Dim id = ls.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = 1, .DisplayName = "Ann", .LoginName = login, .Password = ls.SaltMd5AddSecret("secret"),
                                           .GroupId = groupID, .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
        ls.Close()

        ls = New LSRepository(dbType, connection)
        Dim u = ls.GetUser(id)
        Assert.Equal("Ann", u.DisplayName)
        Assert.Equal("Sales", u.GroupName)
        Assert.Contains(ls.GetUserList(1L), Function(x) x.UserID = id)
        ' The server signs users in by login name and the stored hash.
        Assert.Equal(ls.SaltMd5AddSecret("secret"), ls.GetUserByLoginName(login).Password)
        Assert.NotEqual(ls.SaltMd5AddSecret("wrong"), u.Password)
        ls.DeleteUser(New List(Of Long) From {id})
        ls.DeleteGroup(1, groupID)
        ls.Close()
    End Sub

    ''' <summary>Needs MariaDB/MySQL: OM_TEST_MYSQL or a local omls_test database for om/om (.ci/run makes it); fails when none answers.</summary>
    <Fact>
    Public Sub UserAddedOnMariaDBIsReadBack()
        AddUserAndReadBack("M", If(Environment.GetEnvironmentVariable("OM_TEST_MYSQL"), "Server=127.0.0.1;Port=3306;Database=omls_test;Uid=om;Pwd=om;SslMode=Disabled"))
    End Sub

End Class
