Imports System.Threading
Imports BELREDOR.Obo
Imports Xunit

Public Class AIChatTests
    Implements IClassFixture(Of AIServiceFixture)

    Private ReadOnly _url As String

    Public Sub New(fixture As AIServiceFixture)
        _url = fixture.Url
    End Sub

    Private Function Assistant(Optional url As String = Nothing, Optional model As String = "standin-small") As ApiChatProvider
        Return CType(ChatProviderFactory.CreateProvider(New OM.OMDB.DTO.AIChat With {
            .ServerUrl = If(url, _url), .ModelName = model, .SystemPrompt = "Answer briefly", .MaxHistoryMessages = 10}), ApiChatProvider)
    End Function

    ''' <summary>Collects what the provider raises until the final (done) chunk of a reply.</summary>
    Private Class Collector
        Public ReadOnly Chunks As New List(Of OboDataDetails)()
        Public ReadOnly Done As New ManualResetEvent(False)
        Public Sub OnMessage(r As OboDataDetails)
            SyncLock Chunks
                Chunks.Add(r)
            End SyncLock
            If (r.type = "3" AndAlso r.d) OrElse r.type = "54" Then Done.Set()
        End Sub
        Public Function Text() As String
            SyncLock Chunks
                Return String.Concat(Chunks.Where(Function(c) c.type = "3").Select(Function(c) Newtonsoft.Json.Linq.JObject.Parse(c.message)("r").ToString()))
            End SyncLock
        End Function
    End Class

    <Fact>
    Public Sub Assistant_ConnectsAndStreamsAnAnswerToTheQuestion()
        Dim provider = Assistant()
        Dim signedIn As New ManualResetEvent(False)
        AddHandler provider.ClientSignIn, Sub() signedIn.Set()
        provider.Connect()
        Assert.True(signedIn.WaitOne(10000))

        Dim c As New Collector()
        AddHandler provider.MessageReceived, AddressOf c.OnMessage
        provider.SendMessage(CStr(OboCAD.SEARCHMSG), "how are the builds today")
        Assert.True(c.Done.WaitOne(15000))
        Assert.Equal("53", c.Chunks(0).type)
        Assert.True(c.Chunks.Where(Function(x) x.type = "3" AndAlso x.s AndAlso Not x.d).Count() > 3)
        Assert.Contains("""how are the builds today""", c.Text())
        Assert.Contains("Answer briefly", c.Text())
    End Sub

    <Fact>
    Public Sub Assistant_SecondQuestionCarriesTheHistory()
        Dim provider = Assistant()
        For Each question In {"first question", "second question"}
            Dim c As New Collector()
            AddHandler provider.MessageReceived, AddressOf c.OnMessage
            provider.SendMessage(CStr(OboCAD.SEARCHMSG), question)
            Assert.True(c.Done.WaitOne(15000))
            RemoveHandler provider.MessageReceived, AddressOf c.OnMessage
            If question.StartsWith("second") Then Assert.Contains("question 2 of this conversation", c.Text())
        Next
        Assert.Equal(4, provider.Service.HistoryCount)
    End Sub

    <Fact>
    Public Sub Stop_EndsTheStreamEarly()
        Dim provider = Assistant()
        Dim c As New Collector()
        AddHandler provider.MessageReceived, AddressOf c.OnMessage
        provider.SendMessage(CStr(OboCAD.SEARCHMSG), "tell me a long story about many many things")
        Thread.Sleep(300)
        provider.StopCurrentRequest()
        Assert.True(c.Done.WaitOne(10000))
        Assert.DoesNotContain("My instructions", c.Text())
    End Sub

    <Fact>
    Public Sub TextFileAttachment_IsSentWithTheQuestion()
        Dim provider = Assistant()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "obo-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(file, "line one")
        Try
            Dim c As New Collector()
            AddHandler provider.MessageReceived, AddressOf c.OnMessage
            provider.SendMessageWithFile("summarize", file)
            Assert.True(c.Done.WaitOne(15000))
            Assert.Contains("the file " & IO.Path.GetFileName(file), c.Text())
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub WrongUrl_FailsTheTestWithTheError()
        Dim client As New AIChatClient With {.ServerUrl = "http://127.0.0.1:1", .ModelName = "standin-small", .TimeoutSeconds = 5}
        Dim result = client.TestConnection()
        Assert.False(result.Success)
        Assert.False(String.IsNullOrEmpty(result.ErrorMessage))
    End Sub

End Class
