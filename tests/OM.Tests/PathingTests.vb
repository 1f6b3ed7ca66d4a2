Imports OM.Common
Imports Xunit

Public Class PathingTests

    ''' <summary>Web addresses and local paths in a message become links; text already inside a link or tag stays.</summary>
    <Fact>
    Public Sub AddressesAndPathsBecomeLinks()
        Dim html As String = Pathing.ConvertUrl("see www.example.org/a?b=1, then <a href='x'>http://in.link</a>")
        Assert.Contains("window.external.OpenInNewTab('http://www.example.org/a?b=1')", html)
        Assert.Contains(">www.example.org/a?b=1</a>,", html)
        Assert.Contains("<a href='x'>http://in.link</a>", html)
        Dim pathHtml As String = Pathing.ConvertLocalPath("open \\server\share\plan.docx now")
        Assert.Contains("window.external.OpenPath('\\\\server\\share\\plan.docx')", pathHtml)
        Assert.True(Pathing.IsLocalPath("C:\temp\a.txt"))
        Assert.False(Pathing.IsLocalPath("http://example.org"))
        Assert.Equal("click here", Pathing.RemoveAnchorTag("<a href=""#"">click here</a>"))
    End Sub

    ''' <summary>@names of known users give their ids for the atnotification attribute.</summary>
    <Fact>
    Public Sub AtNamesGiveTheUserIds()
        OM.User.UserCollection.Add(9101, New OM.User.UserInfo With {.UserId = 9101, .Name = "Ann Lee"})
        OM.User.UserCollection.Add(9102, New OM.User.UserInfo With {.UserId = 9102, .Name = "Bob"})
        Assert.Equal("9101,9102", Pathing.GetUserIdsFromAtName("@Ann Lee and @bob, see this"))
        Assert.Equal("", Pathing.GetUserIdsFromAtName("mail bob@example.org"))
    End Sub

End Class
