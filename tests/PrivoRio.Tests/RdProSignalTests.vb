Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Screen-share signals (cmd 154) between two signed-in users on the chat server stand-in.</summary>
Public Class RdProSignalTests

    <Fact>
    Public Sub AnOfferToAClientWithRDProSwitchedOffIsAnsweredSoTheSharerFallsBack()
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann"), bob = sv.SignIn("bob")
            Dim atBob = sv.Received(bob)
            ExClient.Init(ann)

            ' bob's direct offer, then his offer to a room, as ann's client receives them
            Dim direct As New Message With {.Type = MessageType.chat, .From = New Jid(bob.UserId & "@test.local/pc"), .To = New Jid(ann.UserId & "@test.local")}
            direct.SetAttribute("mt", 2)
            direct.SetAttribute("cmd", 154)
            direct.SetAttribute("P", "1")
            PrivoRio.ChatMaster.ReplyRDProSwitchedOff(direct)
            Dim reply = FirstReceived(Of Message)(atBob, Function(m) True)
            Assert.Equal("154", reply.GetAttribute("cmd"))
            Assert.Equal("1", reply.GetAttribute("C"))
            Assert.Equal("v", reply.GetAttribute("sr"))
            Assert.Equal(PrivoRio.ChatMaster.RDPRO_PEER_OFF, reply.GetAttribute("F"))

            direct.SetAttribute("g", "team@conference.test.local")
            PrivoRio.ChatMaster.ReplyRDProSwitchedOff(direct)
            Dim roomReply = FirstReceived(Of Message)(atBob, Function(m) m.HasAttribute("g"))
            Assert.Equal("1", roomReply.GetAttribute("F"))
            Assert.Equal("team@conference.test.local", roomReply.GetAttribute("g"))
            Assert.False(roomReply.HasAttribute("C"))
        End Using
    End Sub

    <Fact>
    Public Sub ACallRequestGetsItsCodecAnswerFromThePeerAndAnAcceptSentAsType4ReadsAsACallSignal()
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann"), bob = sv.SignIn("bob")
            Dim atAnn = sv.Received(ann)
            ExClient.Init(ann)
            Dim bobJid As New Jid(bob.UserId & "@test.local")

            ' ann's video button asks the server for the codec settings before it rings bob
            PrivoRio.Actions.GetVoiceCodecSettingsFromServer(New PrivoRio.ExtendsChatArgs With {.Key = bobJid.Bare, .SendKey = bobJid}, OM.Common.Commands.CAD.RB_VIDEO_CALL)
            Dim codecs = FirstReceived(Of Message)(atAnn, Function(m) True)
            Assert.Equal("193", codecs.GetAttribute("cmd"))
            Assert.Equal(CStr(CInt(OM.Common.Commands.CAD.RB_VIDEO_CALL)), codecs.GetAttribute("cmd2"))
            Assert.Equal(bobJid.Bare, codecs.From.Bare)

            ' bob's accept, built as AcceptVideoVoiceRequest builds it, reaches the one-to-one voice and video handlers
            Dim accept As New Message With {.Type = MessageType.normal, .To = New Jid(ann.UserId & "@test.local")}
            accept.SetAttribute("mt", 2)
            accept.SetAttribute("A", "1")
            accept.SetAttribute("K", "chan1")
            accept.SetAttribute("cmd", 56)
            bob.Send(accept)
            Dim accepted = FirstReceived(Of Message)(atAnn, Function(m) m.GetAttribute("cmd") = "56")
            Assert.Equal(MessageType.groupvoicechat, accepted.Type)
            Assert.Equal(MessageType.Voice, accepted.Type)
        End Using
    End Sub

    <Fact>
    Public Sub AShareOfferDeclinedOnTheOfferPageReachesTheSharerAsADecline()
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann"), bob = sv.SignIn("bob")
            Dim atBob = sv.Received(bob)
            sv.UseAsProgramUser(ann)
            OM.Common.Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
            Dim bobJid As New Jid(bob.UserId & "@test.local")
            Dim bobUser As New OM.User.LUser With {.UserId = bob.UserId, .Name = "BOB", .Key = bobJid.Bare, .JKey = bobJid, .UserStatus = OM.User.UserStatus.Online}
            OM.User.UserCollection.Add(bob.UserId, bobUser)
            PrivoRio.Actions.OpenChatWindow(bobUser)
            ExClient.Init(ann)

            ' bob offers his screen (cmd 154, P=1): ann's client shows the offer page
            Dim offer As New Message With {.Type = MessageType.chat, .From = New Jid(bobJid.Bare & "/pc"), .To = New Jid(ann.UserId & "@test.local")}
            For Each a In {("mt", "2"), ("cmd", "154"), ("P", "1"), ("ip", "127.0.0.1"), ("port", "47820"), ("pin", "123456")}
                offer.SetAttribute(a.Item1, a.Item2)
            Next
            PrivoRio.ChatMaster.ReceiveRDProSignal(offer)
            ' the page's voicevideodecline() calls its scripting object so
            Call New PrivoRio.ChatScriptHelper(New PrivoRio.VoipNotification()).CancelVideoVoiceRequest(bobJid.Bare, "BOB", "remotedesktop")

            Dim decline = FirstReceived(Of Message)(atBob, Function(m) m.GetAttribute("cmd") = "154" AndAlso m.HasAttribute("C"), AddressOf Windows.Forms.Application.DoEvents)
            Assert.Equal("declined", decline.GetAttribute("F"))
            Assert.Equal("v", decline.GetAttribute("sr"))
        End Using
    End Sub

End Class
