Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Screen-share signals (cmd 154) between two signed-in users on the chat server stand-in.</summary>
Public Class RdProSignalTests

    Private Shared Function Received(c As XMPPClient) As List(Of Message)
        Dim list As New List(Of Message)
        AddHandler c.OnMessage, Sub(s, m)
                                    SyncLock list
                                        list.Add(m)
                                    End SyncLock
                                End Sub
        Return list
    End Function

    <Fact>
    Public Sub AnOfferToAClientWithRDProSwitchedOffIsAnsweredSoTheSharerFallsBack()
        Using sv As New StandIn()
            Dim ann = sv.Client("ann"), bob = sv.Client("bob")
            Dim atBob = Received(bob)
            ann.Connect()
            bob.Connect()
            Assert.True(WaitFor(Function() ann.Authenticated AndAlso bob.Authenticated))
            ExClient.Init(ann)

            ' bob's direct offer, then his offer to a room, as ann's client receives them
            Dim direct As New Message With {.Type = MessageType.chat, .From = New Jid(bob.UserId & "@test.local/pc"), .To = New Jid(ann.UserId & "@test.local")}
            direct.SetAttribute("mt", 2)
            direct.SetAttribute("cmd", 154)
            direct.SetAttribute("P", "1")
            PrivoRio.ChatMaster.ReplyRDProSwitchedOff(direct)
            Assert.True(WaitFor(Function() atBob.Count > 0))
            Dim reply As Message = atBob(0)
            Assert.Equal("154", reply.GetAttribute("cmd"))
            Assert.Equal("1", reply.GetAttribute("C"))
            Assert.Equal("v", reply.GetAttribute("sr"))
            Assert.Equal(PrivoRio.ChatMaster.RDPRO_PEER_OFF, reply.GetAttribute("F"))

            direct.SetAttribute("g", "team@conference.test.local")
            PrivoRio.ChatMaster.ReplyRDProSwitchedOff(direct)
            Assert.True(WaitFor(Function() atBob.Count > 1))
            Assert.Equal("1", atBob(1).GetAttribute("F"))
            Assert.Equal("team@conference.test.local", atBob(1).GetAttribute("g"))
            Assert.False(atBob(1).HasAttribute("C"))
        End Using
    End Sub

    <Fact>
    Public Sub ACallRequestGetsItsCodecAnswerFromThePeerAndAnAcceptSentAsType4ReadsAsACallSignal()
        Using sv As New StandIn()
            Dim ann = sv.Client("ann"), bob = sv.Client("bob")
            Dim atAnn = Received(ann)
            ann.Connect()
            bob.Connect()
            Assert.True(WaitFor(Function() ann.Authenticated AndAlso bob.Authenticated))
            ExClient.Init(ann)
            Dim bobJid As New Jid(bob.UserId & "@test.local")

            ' ann's video button asks the server for the codec settings before it rings bob
            PrivoRio.Actions.GetVoiceCodecSettingsFromServer(New PrivoRio.ExtendsChatArgs With {.Key = bobJid.Bare, .SendKey = bobJid}, OM.Common.Commands.CAD.RB_VIDEO_CALL)
            Assert.True(WaitFor(Function() atAnn.Count > 0))
            Assert.Equal("193", atAnn(0).GetAttribute("cmd"))
            Assert.Equal(CStr(CInt(OM.Common.Commands.CAD.RB_VIDEO_CALL)), atAnn(0).GetAttribute("cmd2"))
            Assert.Equal(bobJid.Bare, atAnn(0).From.Bare)

            ' bob's accept, built as AcceptVideoVoiceRequest builds it, reaches the one-to-one voice and video handlers
            Dim accept As New Message With {.Type = CType(4, MessageType), .To = New Jid(ann.UserId & "@test.local")}
            accept.SetAttribute("mt", 2)
            accept.SetAttribute("A", "1")
            accept.SetAttribute("K", "chan1")
            accept.SetAttribute("cmd", 56)
            bob.Send(accept)
            Assert.True(WaitFor(Function() atAnn.Count > 1))
            Assert.Equal("56", atAnn(1).GetAttribute("cmd"))
            Assert.Equal(MessageType.groupvoicechat, atAnn(1).Type)
            Assert.Equal(MessageType.Voice, atAnn(1).Type)
        End Using
    End Sub

End Class
