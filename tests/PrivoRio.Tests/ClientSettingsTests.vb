Imports OM.Client
Imports OM.Common
Imports OM.OMLSDB.DTO
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Client settings saved in ServerManager reach a client that is signed in: the server sends the sign-in fields again and the client takes them.</summary>
Public Class ClientSettingsTests

    <Fact>
    Public Sub SavedClientSettingsReachASignedInClient()
        Using sv As New StandIn()
            Dim companyID = sv.Repo.GetUserByLoginName("ann").CompanyID
            Dim ann = sv.Client("ann")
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
                WaitFor(Function() ann.Authenticated)
                PrivoRio.frmMain.ApplyClientSettings(ann.LoginDetails)
                Assert.True(Modcommon.CHANGE_PASSWORD)
                Assert.Equal("", Modcommon.IDLE_MIN)

                ' frmClientSettings' OK: the settings are saved, then the web API is told (WebAPIClient.DeleteClientSettings)
                sv.Repo.SaveClientSettings(New ClientSettings With {.CompanyID = companyID, .Idle = True, .IdleMinutes = 10, .ChangePassword = False, .ChangePhone = True, .BuzzMessage = False})
                Call New ChatServer.WebApi(sv.Server).ManagerRequest("clientsettings", companyID.ToString(), "", "")

                WaitFor(Function() pushed IsNot Nothing)
                Assert.NotNull(pushed)
                Assert.False(Modcommon.CHANGE_PASSWORD)
                Assert.Equal("10", Modcommon.IDLE_MIN)
                Assert.False(Modcommon.ENABLE_BUZZ)
            Finally
                Modcommon.CHANGE_PASSWORD = True
                Modcommon.IDLE_MIN = ""
                Modcommon.ENABLE_BUZZ = True
            End Try
        End Using
    End Sub

End Class
