Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

' The program keeps its state in shared globals (Modcommon, ExClient) and its windows on one thread, so the tests of this project run one at a time on one thread.
<Assembly: CollectionBehavior(DisableTestParallelization:=True, MaxParallelThreads:=1)>
' ...and always in the same order (by class name), so a run is the same on every machine.
<Assembly: TestCollectionOrderer("PrivoRio.Tests.ByNameOrder", "PrivoRio.Tests")>

Public Class ByNameOrder
    Implements ITestCollectionOrderer
    Public Function OrderTestCollections(collections As IEnumerable(Of Abstractions.ITestCollection)) As IEnumerable(Of Abstractions.ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return collections.OrderBy(Function(c) c.DisplayName, StringComparer.Ordinal)
    End Function
End Class

''' <summary>The chat window's jobs that run without a page engine: receiving a message, the bubble HTML of a sent one.</summary>
Public Class ChatWindowTests

    Private Shared Sub SignIn(dir As String)
        Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        Modcommon.CHATLOG_SAVE = True
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})
        Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
    End Sub

    <Fact>
    Public Sub AReceivedMessageIsLoggedAsReceivedBeforeItsChatIsShown()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-chat-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        SignIn(dir)
        Dim msg As New Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local"), .Body = "hello there", .Id = "m1"}

        PrivoRio.ChatMaster.ReceiveMessage(msg)

        Dim row = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), 2, "m1")
        Assert.NotNull(row)
        Assert.Equal("hello there", row.Message)
        Assert.Equal("R", row.Type)
        Assert.True(msg.HasAttribute("saveddb"))
    End Sub

    <Fact>
    Public Sub AReceiptForAChatThatIsNotOpenIsLogged()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-chat-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        SignIn(dir)
        PrivoRio.Actions.SaveLog(New Message With {.Type = MessageType.chat, .From = New Jid("1@chat.local/pc"), .To = New Jid("2@chat.local"), .Body = "see you at 5", .Id = "s1"})
        ' bob's client reports it delivered; his chat is not open here
        Dim receipt As New Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local")}
        receipt.XEvent = New OM.Packet.protocol.x.Event With {.Id = "s1", .Delivered = True}

        PrivoRio.ChatMaster.ReceiveMessage(receipt)

        Assert.True(Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), 2, "s1").IsDelivered.GetValueOrDefault)
        Assert.True(receipt.HasAttribute("saveddb"))
    End Sub

    <Fact>
    Public Sub PlugInMessagesAreNotLoggedAsChat()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-chat-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        SignIn(dir)
        Dim msg As New Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local"), .Body = "{}", .Id = "p1"}
        msg.SetAttribute("pluginid", "Report")

        PrivoRio.ChatMaster.ReceiveMessage(msg)

        Assert.Null(Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), 2, "p1"))
    End Sub

    <Fact>
    Public Sub AnOutgoingBubbleCarriesTheMessageIdAndText()
        Dim xArg As New PrivoRio.ExtendsChatArgs With {.Key = "2@chat.local"}
        Dim html As String = New PrivoRio.BubbleChatView().GetOutgoingMessage(xArg, "m7", False, "Me", Now, "bullet", "height:12pt", "", "", "see you at 5")
        Assert.Contains("see you at 5", html)
        Assert.Contains("c_m7", html)
    End Sub

    <Fact>
    Public Sub AnIncomingBubbleShowsTheSenderAndASmileyAsItsPicture()
        Dim xArg As New PrivoRio.ExtendsChatArgs With {.Key = "2@chat.local"}
        ' as IncomingMessage prepares the text
        Dim text As String = Modcommon.ReplaceEmojiSymbolToImage("well done " & Char.ConvertFromUtf32(&H1F44D))
        Dim html As String = New PrivoRio.BubbleChatView().GetIncomingMessage(xArg, "m8", False, "BOB", Now, "bullet", "height:12pt", "", "", text)
        Assert.Contains("BOB", html)
        Assert.Contains("well done", html)
        Assert.Contains("1f44d.png", html)
        Assert.Contains("c_m8", html)
    End Sub

    <Fact>
    Public Sub APinFromAChatRoomIsKeptWithTheRoom()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-chat-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        SignIn(dir)
        Modcommon.OMDB = New OMRepository(Path.Combine(dir, "OM.db3"))
        Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomName = "Team", .ChatRoomKey = "team@conference.chat.local"})
        Dim pin As New Message With {.Type = MessageType.groupchat, .From = New Jid("team@conference.chat.local/BOB"), .To = New Jid("1@chat.local"), .Body = "{""MessageID"":""m9""}"}
        pin.SetAttribute("mt", 5)
        pin.SetAttribute("cmd", 142)
        pin.SetAttribute("chatroom", "1")

        PrivoRio.Actions.ProcessMessage(ExClient.Client(), pin)

        Assert.Equal(pin.Body, Modcommon.OMDB.GetChatRoom("team@conference.chat.local").PinMessage)
    End Sub

    <Fact>
    Public Sub AMessageStarredWhileDisconnectedIsKeptToBeSentLater()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-chat-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        SignIn(dir)
        PrivoRio.ChatMaster.ReceiveMessage(New Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local"), .Body = "the door code is 4711", .Id = "st1"})

        PrivoRio.StarredMessagesHelper.AddMessage(Modcommon.OMLOGDB.CTableName(Now), 2, "", "st1", "BOB")

        Assert.True(PrivoRio.StarredMessagesHelper.CheckMessageExists("st1"))
        Assert.Contains(Modcommon.OMLOGDB.GetOfflineStarredMessages(), Function(s) s.MessageID = "st1")
    End Sub

    <Fact>
    Public Sub AMessageSentWhileDisconnectedIsQueuedOffline()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-chat-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        SignIn(dir)

        ' The chat window passes the close attribute and the file size as text, empty for a typed message.
        PrivoRio.Actions.SaveOfflineMessage(Now, 1, 2, "Bob", "Me", "o1", "are you there?", "", "", "", "", True, False, False, False, "", "", "", "", "", 0L, "", True)

        Dim queued = Modcommon.OMLOGDB.GetOfflineMsg(1)
        Assert.Single(queued)
        Assert.Equal("o1", queued(0).MessageID)
        Assert.Equal("are you there?", queued(0).Message)
    End Sub

    <Fact>
    Public Sub AFileBubbleIsBuiltWhenNoChatArgsAreGiven()
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})
        ' the chat args are optional in AppendFile
        Dim html As String = New PrivoRio.BubbleChatView().AppendFile(Now, "f1", "", "<div class='file_container'>plan.pdf</div>", False, "")
        Assert.Contains("plan.pdf", html)
        Assert.Contains("c_f1", html)
    End Sub

    <Fact>
    Public Sub AGroupSubjectInTheHistoryShowsItsTextNotMarkup()
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})
        Dim view As New PrivoRio.BubbleChatView()
        Dim xArg As New PrivoRio.ExtendsChatArgs With {.Key = "team@conference.chat.local", .IsChatRoom = True}
        For Each html In {view.GetHistoryChat(Nothing, xArg, False, Now, 2, "R", "Me", "BOB", msg:="Plans for Q3", msgID:="s1", isGroupChatSubject:=True),
                          view.GetGalleryHistoryChat(Nothing, xArg, False, Now, 2, "R", "Me", "BOB", msg:="Plans for Q3", msgID:="s2", isGroupChatSubject:=True)}
            Assert.Contains(">Plans for Q3</div>", html)
            Assert.DoesNotContain("&lt;", html)
        Next
    End Sub

    <Fact>
    Public Sub AFileLoggedUnderABareNameHasItsEntryInTheClassicView()
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})
        ' a received file whose log row holds no folder and no copy is kept offline
        Using chat As New PrivoRio.ChatMaster()
            Dim html As String = New PrivoRio.DefaultChatView().GetFileLogHtml(chat, New PrivoRio.ExtendsChatArgs With {.Key = "2@chat.local"}, Now, "minutes.docx", "minutes.docx", "file received", "BOB", "h9")
            Assert.NotNull(html)
            Assert.Contains("minutes.docx", html)
        End Using
    End Sub

    <Fact>
    Public Sub ASyncedMessageSentAgainThatIsAlreadyLoggedOpensNoChat()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-chat-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        SignIn(dir)
        Modcommon.OMDB = New OMRepository(Path.Combine(dir, "OM.db3"))
        OM.User.UserCollection.Add(7301L, New OM.User.LUser With {.UserId = 7301, .Name = "DORA", .Key = "7301@chat.local", .JKey = New Jid("7301@chat.local")})
        OM.User.UserCollection.Add(7302L, New OM.User.LUser With {.UserId = 7302, .Name = "EVAN", .Key = "7302@chat.local", .JKey = New Jid("7302@chat.local")})
        Dim seen As Date = Now.AddMinutes(-10)
        ' dora's message, logged and read in an earlier session
        Modcommon.OMLOGDB.InsertUserLogTable(Modcommon.OMLOGDB.CTableName(seen), New OM.OMDB.DTO.UserLog With {.MessageID = "y1", .UserID = 7301, .Type = "R", .FromName = "DORA", .ToName = "Me", .Message = "lunch at 12", .CreatedTime = ToStandardDateString(seen), .IsUnread = False})

        ' the sign-in sync's answer: dora's message sent again (retry), then a new one from evan
        PrivoRio.Actions.RequestCentralLogOnly()
        For Each m In {New Message With {.Type = MessageType.chat, .From = New Jid("7301@chat.local"), .To = New Jid("1@chat.local"), .Body = "lunch at 12", .Id = "y1"},
                       New Message With {.Type = MessageType.chat, .From = New Jid("7302@chat.local"), .To = New Jid("1@chat.local"), .Body = "report is ready", .Id = "y2"}}
            m.SetAttribute("mt", CInt(MessageType.get_cetnralmessage))
            m.SetAttribute("tcnt", 2)
            m.SetAttribute("dt", PrivoRio.StringHelper.UTCFormatDate(If(m.Id = "y1", seen, Now.AddMinutes(-1))))
            If m.Id = "y1" Then m.SetAttribute("retry", "1")
            PrivoRio.Actions.ProcessMessage(ExClient.Client(), m)
        Next
        PrivoRio.ChatLogHelper.OpenChatWindows(New String() {})

        Assert.True(Modcommon.ICHAT_TABS.IsChatFormExsits("7302@chat.local"))
        Assert.False(Modcommon.ICHAT_TABS.IsChatFormExsits("7301@chat.local"))
    End Sub

End Class
