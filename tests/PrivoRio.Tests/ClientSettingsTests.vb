Imports System.IO
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Client settings saved in ServerManager reach a client that is signed in: the server sends the sign-in fields again and the client takes them.</summary>
Public Class ClientSettingsTests

    <Fact>
    Public Sub SavedClientSettingsReachASignedInClient()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-cs-" & Guid.NewGuid().ToString("N"))
        Dim repo = New LSRepository("D", Path.Combine(dir, "OMLS.db3"))
        Dim companyID = repo.AddCompany(New Company With {.CompanyName = "Test"})
        repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = companyID, .DisplayName = "ANN", .LoginName = "ann", .Password = repo.SaltMd5AddSecret("annpw"),
                                                  .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
        Dim server = New ChatServer.ChatServer(repo, dir, "test.local")
        server.Start(0)
        Dim ann As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & server.Port, .ServerPort = server.Port, .Username = "ann", .Password = "annpw"}
        Dim pushed As Message = Nothing
        ' what Actions.ProcessMessage does with the server's CAD.ClientSettings message
        AddHandler ann.OnMessage, Sub(s, m)
                                      If m.GetAttribute("cmd") = CStr(CInt(OM.Common.Commands.CAD.ClientSettings)) Then
                                          PrivoRio.frmMain.ApplyClientSettings(Split(m.Body, ControlChars.NullChar))
                                          pushed = m
                                      End If
                                  End Sub
        Try
            ann.Connect()
            Dim until = Now.AddSeconds(20)
            While Not ann.Authenticated AndAlso Now < until
                Thread.Sleep(50)
            End While
            PrivoRio.frmMain.ApplyClientSettings(ann.LoginDetails)
            Assert.True(Modcommon.CHANGE_PASSWORD)
            Assert.Equal("", Modcommon.IDLE_MIN)

            ' frmClientSettings' OK: the settings are saved, then the web API is told (WebAPIClient.DeleteClientSettings)
            repo.SaveClientSettings(New ClientSettings With {.CompanyID = companyID, .Idle = True, .IdleMinutes = 10, .ChangePassword = False, .ChangePhone = True, .BuzzMessage = False})
            Call New ChatServer.WebApi(server).ManagerRequest("clientsettings", companyID.ToString(), "", "")

            until = Now.AddSeconds(20)
            While pushed Is Nothing AndAlso Now < until
                Thread.Sleep(50)
            End While
            Assert.NotNull(pushed)
            Assert.False(Modcommon.CHANGE_PASSWORD)
            Assert.Equal("10", Modcommon.IDLE_MIN)
            Assert.False(Modcommon.ENABLE_BUZZ)
        Finally
            ann.Close()
            server.Stop()
            repo.Close()
            Modcommon.CHANGE_PASSWORD = True
            Modcommon.IDLE_MIN = ""
            Modcommon.ENABLE_BUZZ = True
        End Try
    End Sub

End Class
