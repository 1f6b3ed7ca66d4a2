Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Download Logs: the months asked for come from the server as a zip of its month logs and are taken into the local log.</summary>
Public Class DownloadLogsTests

    <Fact>
    Public Sub TheServersLogOfTheAskedMonthsIsTakenIntoTheLocalLog()
        Using sv As New StandIn()
            Dim dir = sv.Dir
            Dim ann = sv.SignIn("ann")
            Dim bobID = sv.Repo.GetUserByLoginName("bob").UserID
            ann.Send(New Message(New Jid(bobID & "@test.local"), MessageType.chat, "quarterly numbers, final") With {.Id = "q1"})
            Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(dir, "ChatLogs", ann.UserId.ToString()))))

            sv.UseAsProgramUser(ann)
            Modcommon.FILE_PATH = Path.Combine(dir, "ann")
            Modcommon.TEMP_PATH = Path.Combine(dir, "temp")
            ' the file offer as the client takes it (Actions.ProcessIQ)
            AddHandler ann.OnIq, Sub(s, iq)
                                     If iq.Type = IqType.set AndAlso iq.HasTag(GetType(SI)) AndAlso iq.HasAttribute("downloadlogs") Then
                                         Dim ft As New FileTransfer()
                                         ft.Init(iq, onDownloadLogs:=AddressOf PrivoRio.DownloadLogsHelper.ProcessDownloadLogs)
                                         Dim worker As New PrivoRio.DownloadLogsFileWorker(ft)
                                     End If
                                 End Sub

            PrivoRio.DownloadLogsHelper.RequestDownloadLogs(1, False, False, False)

            Dim table = Modcommon.OMLOGDB.CTableName(Now)
            Assert.True(WaitFor(Function() Modcommon.OMLOGDB.GetLogMessage(table, bobID, "q1") IsNot Nothing))
            Dim row = Modcommon.OMLOGDB.GetLogMessage(table, bobID, "q1")
            Assert.Equal("quarterly numbers, final", row.Message)
            Assert.Equal("S", row.Type)
        End Using
    End Sub

    <Fact>
    Public Sub AnOfflineFileIsSavedInItsMonthsFolderEvenWhenTheFolderIsNewOrItsDescriptionIsMissing()
        Using sv As New StandIn()
            sv.UseAsProgramUser(sv.SignIn("ann"))
            Modcommon.FILE_PATH = Path.Combine(sv.Dir, "ann")
            ' the archive of files kept for ann: a file from bob, sent silently in March 2026, and its description in Info/
            Dim kept = Path.Combine(sv.Dir, "kept")
            Directory.CreateDirectory(Path.Combine(kept, "Info"))
            File.WriteAllText(Path.Combine(kept, "h1@D@plan.txt"), "the plan")
            File.WriteAllText(Path.Combine(kept, "Info", "h1@D@plan.txt"), "2@test.local@D@pc@D@BOB@D@True@D@@D@m9@D@False@D@@D@h1@D@False@D@2026-03-10T12:00:00.000Z")
            ' and one without its description, saved in this month's folder
            File.WriteAllText(Path.Combine(kept, "h2@D@notes.txt"), "the notes")
            Dim zip = Path.Combine(sv.Dir, "offline.zip")
            Call New ICSharpCode.SharpZipLib.Zip.FastZip().CreateZip(zip, kept, True, "")

            PrivoRio.DownloadOfflineFileHelper.ProcessDownloadOfflineFile(zip)

            Dim saved = Path.Combine(Modcommon.FILE_PATH, "Received Files", "202603", "plan.txt")
            Assert.Equal("the plan", If(File.Exists(saved), File.ReadAllText(saved), Nothing))
            Dim savedNotes = Path.Combine(Modcommon.FILE_PATH, "Received Files", Now.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture), "notes.txt")
            Assert.Equal("the notes", If(File.Exists(savedNotes), File.ReadAllText(savedNotes), Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub WithNoLogsOnTheServerTheDialogSaysSo()
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann")
            sv.UseAsProgramUser(ann)
            Modcommon.TEMP_PATH = Path.Combine(sv.Dir, "temp")
            Dim atAnn = sv.Received(ann)
            PrivoRio.DownloadLogsHelper.ShowDownloadLogsForm()
            Dim f As PrivoRio.DownloadLogs = PrivoRio.DownloadLogsHelper.GetDownloadLogForm()
            Click(f.lblDownload)
            ' the server's answer, handed on as frmMain.OnMessage does
            PrivoRio.Actions.ProcessMessage(ann, FirstReceived(Of Message)(atAnn, Function(m) m.GetAttribute("cmd") = "90"))
            Assert.True(PumpUntil(Function() f.lblProgressTitle.Text = "No Logs in Server!"))
            f.CloseForm()
        End Using
    End Sub

End Class
