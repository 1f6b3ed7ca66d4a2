Imports BELREDOR.Obo
Imports Xunit

''' <summary>Ask Obo: the bot client (OboClient, as Actions.ConnectToOboServer opens it) signs in to the bot server stand-in and a question gets its answer.</summary>
Public Class OboBotTests
    Implements IClassFixture(Of OboServerFixture)

    Private ReadOnly _port As Integer

    Public Sub New(fixture As OboServerFixture)
        _port = fixture.Port
    End Sub

    <Fact>
    Public Sub AQuestionAskedAfterSignInGetsItsAnswer()
        ' the client's host gives the server address and the sign-in message
        Dim host As New FakeHost(GetType(OM.Plugin.IPluginHost))
        host.Results("GetServerIpOnly") = "127.0.0.1"
        host.Results("GetCustomAuthMessage") = "auth-message"
        host.Results("GetSessionID") = "session-1"
        ' the client loads the plug-in: its host and the bot port
        Call New OboModule().Init(host.Proxy(Of OM.Plugin.IPluginHost)(), "obo", CStr(_port))
        Dim got As New List(Of OboDataDetails)
        Dim client As New OboClient()
        AddHandler client.MessageReceived, Sub(r)
                                               SyncLock got
                                                   got.Add(r)
                                               End SyncLock
                                           End Sub
        Try
            client.Connect()
            Assert.True(WaitFor(Function() client.Authenticated))

            client.SendMessage(CStr(OboCAD.SEARCHMSG), "where is the budget sheet", id:="q1")

            Assert.True(WaitFor(Function()
                                    SyncLock got
                                        Return got.Any(Function(r) r.type = CStr(OboCAD.SEARCHMSG) AndAlso r.d AndAlso Not String.IsNullOrEmpty(r.message))
                                    End SyncLock
                                End Function))
        Finally
            client.Signout()
        End Try
    End Sub

    <Fact>
    Public Sub ASuggestReplyAskedBeforeAnyConnectionGetsItsReply()
        Dim host As New FakeHost(GetType(OM.Plugin.IPluginHost))
        host.Results("GetServerIpOnly") = "127.0.0.1"
        host.Results("GetCustomAuthMessage") = "auth-message"
        host.Results("GetSessionID") = "session-1"
        Dim oboModule As New OboModule()
        oboModule.Init(host.Proxy(Of OM.Plugin.IPluginHost)(), "obo", CStr(_port))
        ' the help-desk plug-in asks for a suggested reply while no bot connection exists
        Dim request As New OM.Packet.protocol.client.Message()
        request.SetAttribute("suggestreply", "is the invoice paid")
        request.SetAttribute("chatkey", "desk-7")
        request.SetAttribute("plugin_id", "desk")
        Try
            Actions.ProcessMessage(request)

            ' the whole reply reaches the help-desk plug-in under the request's chat key
            Assert.True(WaitFor(Function()
                                    SyncLock host.Calls
                                        Return host.Calls.Any(Function(c) c.MethodName = "SendMessageToMyPlugin" AndAlso
                                            CType(c.Args(1), OM.Packet.protocol.client.Message).Id = "desk-7" AndAlso
                                            CType(c.Args(1), OM.Packet.protocol.client.Message).HasAttribute("suggestreply") AndAlso
                                            CType(c.Args(1), OM.Packet.protocol.client.Message).GetAttribute("done") = "1")
                                    End SyncLock
                                End Function))
        Finally
            oboModule.SignOff()
        End Try
    End Sub

    Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim until = DateTime.UtcNow.AddSeconds(10)
        While DateTime.UtcNow < until
            If cond() Then Return True
            Threading.Thread.Sleep(50)
        End While
        Return cond()
    End Function
End Class
