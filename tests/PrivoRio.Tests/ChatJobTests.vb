Imports System.IO
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>
''' The chat jobs between two users signed in on the chat server stand-in, ann being the program's
''' own user: what the chat code sends and logs when a message, an edit, a reaction... comes or goes.
''' </summary>
Public Class ChatJobTests
    Inherits AnnAndBob

    Public Sub New()
        Modcommon.CHATLOG_SAVE = True
        Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
    End Sub

    Private Function AtBob(Of T As Element)(cond As Func(Of T, Boolean)) As T
        Return FirstReceived(_atBob, cond)
    End Function

    Private ReadOnly Property BobJid As Jid
        Get
            Return New Jid(_bob.UserId & "@test.local")
        End Get
    End Property

    Private Function FromBob(id As String, body As String) As Message
        Return New Message With {.Type = MessageType.chat, .From = New Jid(_bob.UserId & "@test.local/pc"), .To = New Jid(_ann.UserId & "@test.local"), .Body = body, .Id = id}
    End Function

    <Fact>
    Public Sub AReceivedMessageIsReportedDeliveredToItsSender()
        PrivoRio.ChatMaster.ReceiveMessage(FromBob("m1", "hello ann"))

        Dim report = AtBob(Of Message)(Function(m) m.XEvent IsNot Nothing AndAlso m.XEvent.Delivered)
        Assert.NotNull(report)
        Assert.Equal("m1", report.XEvent.Id)
    End Sub

    <Fact>
    Public Sub AReceivedEditReplacesTheLoggedText()
        PrivoRio.ChatMaster.ReceiveMessage(FromBob("m1", "see you at 5"))
        Dim edit = FromBob("m2", "see you at 6")
        edit.XReplace = New OM.Packet.protocol.advanced.MessageReplace With {.Id = "m1"}

        PrivoRio.ChatMaster.ReceiveMessage(edit)

        Dim row = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), _bob.UserId, "m1")
        Assert.Equal("see you at 6", row.Message)
        Assert.True(row.IsEdit.GetValueOrDefault)
    End Sub

    <Fact>
    Public Sub AReceivedDeletionEmptiesTheLoggedText()
        PrivoRio.ChatMaster.ReceiveMessage(FromBob("m1", "wrong chat, sorry"))
        Dim deletion = FromBob("m2", "")
        deletion.XReplace = New OM.Packet.protocol.advanced.MessageReplace With {.Id = "m1"}

        PrivoRio.ChatMaster.ReceiveMessage(deletion)

        Dim row = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), _bob.UserId, "m1")
        Assert.Equal("", row.Message)
    End Sub

    <Fact>
    Public Sub AReadReportNamesTheMessagesSeen()
        PrivoRio.MessageAcknowledgement.SendDisplayedReport(BobJid, "m1,m2", Modcommon.OMLOGDB.CTableName(Now))

        Dim report = AtBob(Of Message)(Function(m) m.XEvent IsNot Nothing AndAlso m.XEvent.Displayed)
        Assert.NotNull(report)
        Assert.Equal("m1,m2", report.XEvent.Id)
    End Sub

    <Fact>
    Public Sub MessagesReadWhileSignedOutAreReportedToEachSenderAtTheNextSignIn()
        Dim bobRow = _sv.Repo.GetUserByLoginName("bob")
        _sv.Repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = bobRow.CompanyID, .DisplayName = "CARL", .LoginName = "carl", .Password = _sv.Repo.SaltMd5AddSecret("carlpw"),
                                                      .GroupId = bobRow.GroupId, .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
        Dim carl = _sv.SignIn("carl")
        Dim atCarl = _sv.Received(carl)
        Dim carlJid As New Jid(carl.UserId & "@test.local")
        OM.User.UserCollection.Add(_bob.UserId, New OM.User.LUser With {.UserId = _bob.UserId, .Name = "BOB", .Key = BobJid.Bare, .JKey = BobJid})
        OM.User.UserCollection.Add(carl.UserId, New OM.User.LUser With {.UserId = carl.UserId, .Name = "CARL", .Key = carlJid.Bare, .JKey = carlJid})
        ' signed out, ann reads a message of bob's, then one of carl's, of this month
        Dim table = Modcommon.OMLOGDB.CTableName(Now)
        ExClient.Init(New XMPPClient With {.UserId = _ann.UserId, .UserKey = _ann.UserKey, .MyJid = _ann.MyJid})
        PrivoRio.MessageAcknowledgement.SendDisplayedReport(BobJid.Bare, "b1", table)
        PrivoRio.MessageAcknowledgement.SendDisplayedReport(carlJid.Bare, "c1", table)
        ExClient.Init(_ann)

        PrivoRio.Actions.SendOfflineMsgFromDB(_ann.UserId)

        Dim toCarl = FirstReceived(Of Message)(atCarl, Function(m) m.XEvent IsNot Nothing AndAlso m.XEvent.Displayed)
        Assert.Equal("c1", toCarl?.XEvent.Id)
        Dim toBob = AtBob(Of Message)(Function(m) m.XEvent IsNot Nothing AndAlso m.XEvent.Displayed)
        Assert.Equal("b1", toBob?.XEvent.Id)
    End Sub

    <Fact>
    Public Sub AtSignInTheSentOfflineMessagesLeaveTheQueueAndAnUnsentOneStays()
        OM.User.UserCollection.Add(_bob.UserId, New OM.User.LUser With {.UserId = _bob.UserId, .Name = "BOB", .Key = BobJid.Bare, .JKey = BobJid})
        ' written while signed out: to bob, and to user 9300, not in ann's list yet
        PrivoRio.Actions.SaveOfflineMessage(Now, _ann.UserId, _bob.UserId, "BOB", "ANN", "o1", "are you there?", "", "", "", "", True)
        PrivoRio.Actions.SaveOfflineMessage(Now, _ann.UserId, 9300, "DAN", "ANN", "o2", "and you?", "", "", "", "", True)

        PrivoRio.Actions.SendOfflineMsgFromDB(_ann.UserId)

        Assert.NotNull(AtBob(Of Message)(Function(m) m.Body = "are you there?"))
        Assert.Equal({"o2"}, Modcommon.OMLOGDB.GetOfflineMsg(_ann.UserId).Select(Function(m) m.MessageID))
    End Sub

    <Fact>
    Public Sub AReactionGoesToTheOtherSideAsAChatEvent()
        PrivoRio.ChatMaster.ReceiveMessage(FromBob("m1", "lunch?"))

        PrivoRio.Actions.SendReactMessage(BobJid, "m1", "1F44D", Modcommon.OMLOGDB.CTableName(Now))

        Dim react = AtBob(Of Message)(Function(m) m.XEvent IsNot Nothing AndAlso m.XEvent.Reacted)
        Assert.NotNull(react)
        Assert.Equal(MessageType.chat, react.Type)
        Assert.Equal("m1", react.XEvent.Id)
        Assert.Equal("1F44D", react.GetAttribute("rm"))
    End Sub

    <Fact>
    Public Sub APollVoteGoesToThePollsSender()
        PrivoRio.ChatMaster.ReceiveMessage(FromBob("p1", "Friday or Monday?"))

        PrivoRio.Actions.SendVoteMessage(BobJid, "p1", "2", Modcommon.OMLOGDB.CTableName(Now))

        Dim vote = AtBob(Of Message)(Function(m) m.XEvent IsNot Nothing AndAlso m.XEvent.Voted)
        Assert.NotNull(vote)
        Assert.Equal(MessageType.chat, vote.Type)
        Assert.Equal("p1", vote.XEvent.Id)
        Assert.Equal("2", vote.GetAttribute("vm"))
    End Sub

    <Fact>
    Public Sub ThePersonalStatusCommandTypedInAChatReachesTheOthers()
        PrivoRio.SystemCommands.Init()

        Assert.True(CommandService.ProcessChatCommand(BobJid.Bare, "/p busy"))

        Dim status = AtBob(Of Presence)(Function(p) p.Status = "busy")
        Assert.NotNull(status)
    End Sub

    <Fact>
    Public Sub TheChatCommandWritesToAUserWhoseChatIsNotOpen()
        PrivoRio.SystemCommands.Init()
        OM.User.UserCollection.Add(_bob.UserId, New OM.User.LUser With {.UserId = _bob.UserId, .Name = "BOBBY", .Key = BobJid.Bare, .JKey = BobJid, .UserStatus = OM.User.UserStatus.Online})
        ' ann's chat with carl is open (the main window it loads starts a client of its own: ann's is the program's again)
        Dim carl As New Jid("9100@test.local")
        PrivoRio.Actions.OpenChatWindow(New OM.User.LUser With {.UserId = 9100, .Name = "CARL", .Key = carl.Bare, .JKey = carl})
        ExClient.Init(_ann)

        Assert.True(CommandService.ProcessChatCommand(carl.Bare, "/c BOBBY see you at 5"))

        Assert.NotNull(AtBob(Of Message)(Function(m) m.Type = MessageType.chat AndAlso m.Body = "see you at 5"))
    End Sub

    <Fact>
    Public Sub TheChatCommandInCarlsTabWritesToBobsOpenTabAndSoDoTheNextLines()
        PrivoRio.SystemCommands.Init()
        Dim bobby As New OM.User.LUser With {.UserId = _bob.UserId, .Name = "BOBBY", .Key = BobJid.Bare, .JKey = BobJid, .UserStatus = OM.User.UserStatus.Online}
        OM.User.UserCollection.Add(_bob.UserId, bobby)
        ' in the tabbed view ann has bob's tab open and carl's active
        PrivoRio.Actions.OpenChatWindow(bobby)
        ExClient.Init(_ann)
        Dim carl As New Jid("9100@test.local")
        Dim chat = PrivoRio.Actions.OpenChatWindow(New OM.User.LUser With {.UserId = 9100, .Name = "CARL", .Key = carl.Bare, .JKey = carl})

        Assert.True(CommandService.ProcessChatCommand(carl.Bare, "/c BOBBY see you at 5"))
        chat.Send("bring the keys")

        Assert.NotNull(AtBob(Of Message)(Function(m) m.Body = "see you at 5"))
        Assert.NotNull(AtBob(Of Message)(Function(m) m.Body = "bring the keys"))
    End Sub

    <Fact>
    Public Sub AGroupMessageIsLoggedUnderItsGroup()
        Dim msg As New Message With {.Type = MessageType.groupchat, .From = New Jid("team@conference.test.local/BOB"), .To = New Jid(_ann.UserId & "@test.local"), .Body = "stand-up now", .Id = "g1"}

        PrivoRio.ChatMaster.ReceiveMessage(msg)

        Dim row = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), 0, "g1", "team@conference.test.local")
        Assert.NotNull(row)
        Assert.Equal("R", row.Type)
        Assert.True(row.IsGroupChat.GetValueOrDefault)
    End Sub

    <Fact>
    Public Sub ACustomStatusRepliesOnceToASenderAndClosesHisChat()
        OM.User.UserCollection.Add(_bob.UserId, New OM.User.LUser With {.UserId = _bob.UserId, .Name = "BOBBY", .Key = BobJid.Bare, .JKey = BobJid})
        ' ann's saved status, loaded as at her sign-in, is her personal message
        Modcommon.OMDB.AddCustomStatuses(New List(Of OM.OMDB.DTO.CustomStatus) From {New OM.OMDB.DTO.CustomStatus With {.Status = "Gone home", .ReplyMessage = "Back at 3", .ChatWindow = "Close"}})
        PrivoRio.CustomStatusHelper.Init()
        Modcommon.ICHAT_DESIGN = New PrivoRio.BubbleChatView()
        _ann.PersonalMessage = "Gone home"
        ' in the tabbed view ann is in her chat with carl (the main window it loads starts a client of its own: ann's is the program's again)
        Dim carl As New Jid("9100@test.local")
        PrivoRio.Actions.OpenChatWindow(New OM.User.LUser With {.UserId = 9100, .Name = "CARL", .Key = carl.Bare, .JKey = carl})
        ExClient.Init(_ann)

        PrivoRio.ChatMaster.ReceiveMessage(FromBob("m1", "are you there?"))

        Assert.NotNull(AtBob(Of Message)(Function(m) m.Body = "Auto Reply : Back at 3"))
        ' bob's chat closes after its timer, carl's stays
        Assert.True(PumpUntil(Function() Not Modcommon.ICHAT_TABS.IsChatFormExsits(BobJid.Bare)))
        Assert.True(Modcommon.ICHAT_TABS.IsChatFormExsits(carl.Bare))
        ' a second line gets none (what ann's client sent before "last" has reached bob)
        PrivoRio.ChatMaster.ReceiveMessage(FromBob("m2", "call me"))
        _ann.Send(New Message With {.Type = MessageType.chat, .To = BobJid, .Body = "last"})
        Assert.NotNull(AtBob(Of Message)(Function(m) m.Body = "last"))
        Assert.Single(_atBob.OfType(Of Message)().Where(Function(m) m.Body = "Auto Reply : Back at 3"))
    End Sub

End Class
