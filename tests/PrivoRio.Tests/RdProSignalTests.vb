Imports System.IO
Imports System.Threading
Imports OM.Client
Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Screen-share signals (cmd 154) between two signed-in users on the chat server stand-in.</summary>
Public Class RdProSignalTests

    Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(20)
        While Now < until
            If cond() Then Return True
            Thread.Sleep(50)
        End While
        Return cond()
    End Function

    <Fact>
    Public Sub AnOfferToAClientWithRDProSwitchedOffIsAnsweredSoTheSharerFallsBack()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-rd-" & Guid.NewGuid().ToString("N"))
        Dim repo = New LSRepository("D", Path.Combine(dir, "OMLS.db3"))
        Dim companyID = repo.AddCompany(New Company With {.CompanyName = "Test"})
        Dim groupID = repo.AddGroup(New OM.OMLSDB.DTO.Group With {.CompanyID = companyID, .GroupName = "Sales"})
        For Each name In {"ann", "bob"}
            repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = companyID, .DisplayName = name.ToUpper(), .LoginName = name, .Password = repo.SaltMd5AddSecret(name & "pw"),
                                                 .GroupId = groupID, .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
        Next
        Dim server = New ChatServer.ChatServer(repo, dir, "test.local")
        server.Start(0)
        Dim ann As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & server.Port, .ServerPort = server.Port, .Username = "ann", .Password = "annpw"}
        Dim bob As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & server.Port, .ServerPort = server.Port, .Username = "bob", .Password = "bobpw"}
        Dim atBob As New List(Of Message)
        AddHandler bob.OnMessage, Sub(s, m)
                                      SyncLock atBob
                                          atBob.Add(m)
                                      End SyncLock
                                  End Sub
        Try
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
        Finally
            ann.Close()
            bob.Close()
            server.Stop()
            repo.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ACallRequestGetsItsCodecAnswerFromThePeerAndAnAcceptSentAsType4ReadsAsACallSignal()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-rd-" & Guid.NewGuid().ToString("N"))
        Dim repo = New LSRepository("D", Path.Combine(dir, "OMLS.db3"))
        Dim companyID = repo.AddCompany(New Company With {.CompanyName = "Test"})
        Dim groupID = repo.AddGroup(New OM.OMLSDB.DTO.Group With {.CompanyID = companyID, .GroupName = "Sales"})
        For Each name In {"ann", "bob"}
            repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = companyID, .DisplayName = name.ToUpper(), .LoginName = name, .Password = repo.SaltMd5AddSecret(name & "pw"),
                                                 .GroupId = groupID, .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
        Next
        Dim server = New ChatServer.ChatServer(repo, dir, "test.local")
        server.Start(0)
        Dim ann As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & server.Port, .ServerPort = server.Port, .Username = "ann", .Password = "annpw"}
        Dim bob As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & server.Port, .ServerPort = server.Port, .Username = "bob", .Password = "bobpw"}
        Dim atAnn As New List(Of Message)
        AddHandler ann.OnMessage, Sub(s, m)
                                      SyncLock atAnn
                                          atAnn.Add(m)
                                      End SyncLock
                                  End Sub
        Try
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
        Finally
            ann.Close()
            bob.Close()
            server.Stop()
            repo.Close()
        End Try
    End Sub

End Class
