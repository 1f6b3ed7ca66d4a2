Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>The sign-in sync: what was sent and received while this copy of the client was signed out comes into its log.</summary>
Public Class ActivityLogSyncTests

    <Fact>
    Public Sub MessagesOfTheSignedOutTimeComeInWithTheSignInSync()
        Using sv As New StandIn()
            Dim dir = sv.Dir
            Try
                Dim bob = sv.SignIn("bob")
                Dim annID = sv.Repo.GetUserByLoginName("ann").UserID
                ' bob writes while ann is signed out everywhere, then ann answers from her other copy
                bob.Send(New Message(New Jid(annID & "@test.local"), MessageType.chat, "are you there?") With {.Id = "b1"})
                Dim laptop = sv.SignIn("ann")
                laptop.Send(New Message(New Jid(bob.UserId & "@test.local"), MessageType.chat, "yes, on my laptop") With {.Id = "a1"})
                Assert.True(WaitFor(Function() File.Exists(Path.Combine(dir, "ChatLogs", annID.ToString(), Date.UtcNow.ToString("yyyyMM") & ".csv")) AndAlso
                                        File.ReadAllText(Path.Combine(dir, "ChatLogs", annID.ToString(), Date.UtcNow.ToString("yyyyMM") & ".csv")).Contains("a1")))
                laptop.Close()

                Dim ann = sv.SignIn("ann")
                sv.UseAsProgramUser(ann)
                PrivoRio.frmMain.ApplyClientSettings(ann.LoginDetails)
                Modcommon.CHATLOG_SAVE = True
                AddHandler ann.OnMessage, Sub(s, m) PrivoRio.Actions.ProcessMessage(ann, m)

                ' what the sign-in schedules once the roster is in (Actions.RequestViewLog)
                PrivoRio.Actions.RequestCentralLog(ann)

                Dim table = Modcommon.OMLOGDB.CTableName(Now)
                Assert.True(WaitFor(Function() Modcommon.OMLOGDB.GetLogMessage(table, bob.UserId, "b1") IsNot Nothing AndAlso Modcommon.OMLOGDB.GetLogMessage(table, bob.UserId, "a1") IsNot Nothing))
                Dim received = Modcommon.OMLOGDB.GetLogMessage(table, bob.UserId, "b1")
                Assert.Equal("R", received.Type)
                Assert.Equal("S", Modcommon.OMLOGDB.GetLogMessage(table, bob.UserId, "a1").Type)
            Finally
                ' the follow-up work that needs the main window
                PrivoRio.ToDoIntervalTask.RemoveTask("SENDOFFLINEMSGFROMDB")
                PrivoRio.ToDoIntervalTask.RemoveTask("CLEAROFFLINEMESSAGEID")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AnAnsweredChatIsReadAndAnotherUsersMessageStaysUnread()
        Using sv As New StandIn()
            Try
                Dim ann0 = sv.Repo.GetUserByLoginName("ann")
                sv.Repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = ann0.CompanyID, .DisplayName = "CARL", .LoginName = "carl", .Password = sv.Repo.SaltMd5AddSecret("carlpw"),
                                                             .GroupId = ann0.GroupId, .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
                Dim bob = sv.SignIn("bob"), carl = sv.SignIn("carl")
                ' while ann is signed out, bob writes and she answers him from her laptop; carl writes too
                bob.Send(New Message(New Jid(ann0.UserID & "@test.local"), MessageType.chat, "are you there?") With {.Id = "b1"})
                Dim laptop = sv.SignIn("ann")
                ' a second later, as the log keeps whole seconds
                Threading.Thread.Sleep(1100)
                laptop.Send(New Message(New Jid(bob.UserId & "@test.local"), MessageType.chat, "yes, on my laptop") With {.Id = "a1"})
                carl.Send(New Message(New Jid(ann0.UserID & "@test.local"), MessageType.chat, "lunch?") With {.Id = "c1"})
                Dim logFile = Path.Combine(sv.Dir, "ChatLogs", ann0.UserID.ToString(), Date.UtcNow.ToString("yyyyMM") & ".csv")
                Assert.True(WaitFor(Function() File.Exists(logFile) AndAlso File.ReadAllText(logFile).Contains("a1") AndAlso File.ReadAllText(logFile).Contains("c1")))
                laptop.Close()

                Dim ann = sv.SignIn("ann")
                sv.UseAsProgramUser(ann)
                Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
                PrivoRio.frmMain.ApplyClientSettings(ann.LoginDetails)
                Modcommon.CHATLOG_SAVE = True
                Dim roster As IQ = Nothing
                AddHandler ann.OnRoster, Sub(s, iq) roster = iq
                ann.RequestRoster(False)
                Assert.True(WaitFor(Function() roster IsNot Nothing))
                PrivoRio.Actions.ProcessRoster(ann, roster)
                ExClient.Init(ann)
                ' taken on this thread, as the main window's thread takes them (the chats the sync opens stay on it)
                Dim inbox As New Concurrent.ConcurrentQueue(Of Message)
                AddHandler ann.OnMessage, Sub(s, m) inbox.Enqueue(m)

                PrivoRio.Actions.RequestCentralLog(ann)

                ' ann's answer is bob's newest entry, so his message counts as seen; carl's does not
                Dim table = Modcommon.OMLOGDB.CTableName(Now)
                Assert.True(PumpUntil(Function()
                                        Dim m As Message = Nothing
                                        While inbox.TryDequeue(m)
                                            PrivoRio.Actions.ProcessMessage(ann, m)
                                        End While
                                        Dim b1 = Modcommon.OMLOGDB.GetLogMessage(table, bob.UserId, "b1")
                                        Return b1 IsNot Nothing AndAlso Not b1.IsUnread.GetValueOrDefault
                                    End Function))
                Assert.True(Modcommon.OMLOGDB.GetLogMessage(table, carl.UserId, "c1").IsUnread.GetValueOrDefault)
            Finally
                PrivoRio.ToDoIntervalTask.RemoveTask("SENDOFFLINEMSGFROMDB")
                PrivoRio.ToDoIntervalTask.RemoveTask("CLEAROFFLINEMESSAGEID")
            End Try
        End Using
    End Sub

End Class
