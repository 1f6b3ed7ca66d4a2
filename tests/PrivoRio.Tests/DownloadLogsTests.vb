Imports System.IO
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Download Logs: the months asked for come from the server as a zip of its month logs and are taken into the local log.</summary>
Public Class DownloadLogsTests

    Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(20)
        While Now < until
            If cond() Then Return True
            Thread.Sleep(50)
        End While
        Return cond()
    End Function

    <Fact>
    Public Sub TheServersLogOfTheAskedMonthsIsTakenIntoTheLocalLog()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-dl-" & Guid.NewGuid().ToString("N"))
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
        Try
            ann.Connect()
            Assert.True(WaitFor(Function() ann.Authenticated))
            Dim bobID = repo.GetUserByLoginName("bob").UserID
            ann.Send(New Message(New Jid(bobID & "@test.local"), MessageType.chat, "quarterly numbers, final") With {.Id = "q1"})
            Assert.True(WaitFor(Function() Directory.Exists(Path.Combine(dir, "ChatLogs", ann.UserId.ToString()))))

            ExClient.Init(ann)
            Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(dir, "OMLog.db3"))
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
        Finally
            ann.Close()
            server.Stop()
            repo.Close()
        End Try
    End Sub

End Class
