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
                Assert.True(received.IsUnread.GetValueOrDefault)
                Assert.Equal("S", Modcommon.OMLOGDB.GetLogMessage(table, bob.UserId, "a1").Type)
            Finally
                ' the follow-up work that needs the main window
                PrivoRio.ToDoIntervalTask.RemoveTask("SENDOFFLINEMSGFROMDB")
                PrivoRio.ToDoIntervalTask.RemoveTask("CLEAROFFLINEMESSAGEID")
            End Try
        End Using
    End Sub

End Class
