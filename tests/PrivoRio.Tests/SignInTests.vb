Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>The login screen's jobs: forgot password, finding the server on the network; and the favourites the My tab shows.</summary>
Public Class SignInTests

    <Fact>
    Public Sub AForgottenPasswordIsSetAgainWithTheCodeSentToTheEmail()
        Using sv As New StandIn()
            Dim api As New ChatServer.WebApi(sv.Server)
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim apiPort = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            api.Start(apiPort)
            Dim u = sv.Repo.GetUserByLoginName("ann")
            u.Email = "ann@test.local"
            sv.Repo.UpdateUser(u, False)
            Try
                ' A sign-in keeps the server's web API where ForgotPassword_Load reads it.
                Dim ann = sv.SignIn("ann")
                PrivoRio.frmMain.ApplyClientSettings(ann.LoginDetails)
                ann.Close()
                Modcommon.WEB_API_PORT = CInt(RegistryHelper.GetValue("Security", RegistryKeyword.WebApiPort, 14125))
                Dim url = Modcommon.GetWebApiUrl("127.0.0.1:" & sv.Server.Port)

                ' ForgotPassword's three steps over the web API
                Using http As New HttpClient()
                    Dim ask = Function(q As String) Newtonsoft.Json.JsonConvert.DeserializeObject(Of PrivoRio.ForgotPasswordResponse)(http.GetStringAsync(url & q).Result).success
                    Assert.False(ask("?type=sendcode&arg1=nobody@test.local&arg2=x"))
                    Assert.True(ask("?type=sendcode&arg1=ann@test.local&arg2=x"))
                    Dim code = File.ReadAllLines(Path.Combine(sv.Dir, "AuthCodes.log")).Last().Split(" "c).Last()
                    Assert.True(ask("?type=validatecode&arg1=ann@test.local&arg2=" & code))
                    Dim req = Newtonsoft.Json.JsonConvert.SerializeObject(New PrivoRio.ChangePasswordPostRequest With {.email = "ann@test.local", .code = code, .newpassw = "fresh1"})
                    Assert.True(http.PostAsync(url, New StringContent(req, Text.Encoding.UTF8, "application/json")).Result.IsSuccessStatusCode)
                End Using

                sv.SignIn("ann", "fresh1")
                Dim refused = False
                Dim withOld = sv.Client("ann")
                AddHandler withOld.OnAuthError, Sub(s, e) refused = True
                withOld.Connect()
                Assert.True(WaitFor(Function() refused))
            Finally
                api.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheServerFoundOnTheNetworkTakesTheSignIn()
        Using sv As New StandIn()
            Dim discovery As New ChatServer.Discovery(sv.Server)
            discovery.Start(14129)
            Try
                ' frmLogin.FindServerIP: the answer's sender is the server (other servers here answer with their own port).
                Dim found As IPEndPoint = Nothing
                Call New PrivoRio.UDPConnection().Connect("2", Sub(s, a)
                                                                   If Text.Encoding.UTF8.GetString(a.ReceiveBytes) = CStr(sv.Server.Port) Then found = a.RemoteIpEndPoint
                                                               End Sub)
                Assert.True(WaitFor(Function() found IsNot Nothing))
                Dim ann = sv.Client("ann")
                ann.ServerIP = found.Address.ToString()
                ann.ServerIPs = ann.ServerIP & ":" & sv.Server.Port
                ann.Connect()
                Assert.True(WaitFor(Function() ann.Authenticated))
            Finally
                discovery.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FavoritesComeWithTheCustomGroupsOfTheMyTabAlsoAfterARestart()
        Dim db = Path.Combine(Path.GetTempPath(), "pr-fav-" & Guid.NewGuid().ToString("N") & ".db3")
        Modcommon.OMDB = New OMRepository(db)
        ' the server's answer after Add to ▸ Favorites: the default group with user 12
        Dim m As New Message With {.Body = "7||Favorites||1||12||||||0"}
        PrivoRio.CustomGroupHelper.ProcessCustomGroups(m)

        Modcommon.OMDB = New OMRepository(db)
        ' frmUsers.ShowCustomGroupsInfavorites builds the My tab from these, LoadMyGroupMenus the Add to menu (a contact's ChatroomKey is "")
        Dim fav = Modcommon.OMDB.GetCustomGroups().Single()
        Assert.Equal("Favorites", fav.CustomGroupName)
        Assert.Contains(Modcommon.OMDB.GetCustomGroupUsers(), Function(x) x.CustomGroupID = fav.CustomGroupID AndAlso x.ServerUserID = 12 AndAlso x.ChatroomKey.Equals(""))
    End Sub

End Class
