Imports System.IO
Imports OM.Common
Imports Newtonsoft.Json
Imports Xunit

<Collection("Modcommon globals")>
Public Class HtmlHelperTests

    ''' <summary>A reply's JSON body gives the quoted block (name, time, text) and hands the parsed body back.</summary>
    <Fact>
    Public Sub ReplyBodyBecomesTheQuotedBlock()
        Dim body As String = JsonConvert.SerializeObject(New JsonMessage With {.Message = "Sure",
            .UsersMessages = New List(Of JsonMessageDetails) From {New JsonMessageDetails With {.Displayname = "Ann", .Date = "10:15", .Message = "Lunch <today>?"}}})
        Dim jm As JsonMessage = Nothing
        Dim html As String = HtmlHelper.GetReplyMessage(Nothing, jm, body, 7, "", "m1")
        Assert.Equal("Sure", jm.Message)
        Assert.Contains("Ann", html)
        Assert.Contains("Lunch &lt;today&gt;?", html)
        Assert.Equal("Sure", HtmlHelper.GetChildReplyMessage(body, "m1"))
        Assert.Equal("Ann", HtmlHelper.GetJsonReplyMessageDetails(body).Displayname)
        Assert.Equal("", HtmlHelper.GetReplyMessage(Nothing, jm, "plain text", 7, "", "m1"))
        Assert.Null(jm)
    End Sub

    ''' <summary>The log's earlier-messages link runs the call View Log gives it and holds the loader and text that showprevmsgloader switches.</summary>
    <Fact>
    Public Sub EarlierMessagesLinkRunsItsCall()
        Dim html As String = HtmlHelper.GetLoadMoreHtml("prevmsg_m1", "window.external.ShowMoreViewLog(""5"", 1,""m1"","""")", "Show Previous Messages")
        Assert.Contains("<span class='info' onclick='window.external.ShowMoreViewLog(""5"", 1,""m1"","""")'>Show Previous Messages</span>", html)
        Assert.Contains("<img class='load'", html)
        Assert.Contains("id='prevmsg_m1' class='load-more previous_message'", html)
    End Sub

    ''' <summary>An embedded image is written once into TEMP_PATH and the page gets its file URI.</summary>
    <Fact>
    Public Sub EmbeddedImageIsSavedIntoTempPath()
        Dim temp As String = Modcommon.TEMP_PATH
        Modcommon.TEMP_PATH = Path.Combine(Path.GetTempPath(), "omtests-" & Guid.NewGuid().ToString("N"))
        Try
            Dim uri As String = HtmlHelper.EmbedImageToSourcePath(New Bitmap(4, 4), "dot.png")
            Assert.True(IO.File.Exists(Path.Combine(Modcommon.TEMP_PATH, "dot.png")))
            Assert.StartsWith("file:///", uri)
            Assert.Contains("dot.png", HtmlHelper.EmbedImageToHtmlImage(New Bitmap(4, 4), "dot.png", "A dot"))
            Directory.Delete(Modcommon.TEMP_PATH, True)
        Finally
            Modcommon.TEMP_PATH = temp
        End Try
    End Sub

End Class
