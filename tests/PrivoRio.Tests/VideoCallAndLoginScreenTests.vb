Imports BELREDOR.RDPro
Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports Xunit
Imports Application = System.Windows.Forms.Application

''' <summary>A video call's answer and a peer's video mute, signing in again after a sign-out, the login screen's personal message after it, a refused connection.</summary>
Public Class VideoCallAndLoginScreenTests

    <Fact>
    Public Sub AnAcceptedVideoCallIsAnsweredAndAPeersMuteIsShownAndNotSentBack()
        Environment.SetEnvironmentVariable("OM_RDAGENT_PATH", AppDomain.CurrentDomain.BaseDirectory)
        Dim bobVideo As RdProVideo = Nothing
        Dim heardByBob As New List(Of Boolean)
        Dim listen As RdProVideo.VideoEventEventHandler = Sub(v, name, p)
                                                              If v Is bobVideo AndAlso name = "vcall.muted" Then SyncLock heardByBob : heardByBob.Add(p("muted").ToObject(Of Boolean)()) : End SyncLock
                                                          End Sub
        Using sv As New StandIn()
            Dim ann = sv.SignIn("ann"), bob = sv.SignIn("bob")
            sv.UseAsProgramUser(ann)
            Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
            Dim bobJid As New Jid(bob.UserId & "@test.local")
            Dim bobUser As New OM.User.LUser With {.UserId = bob.UserId, .Name = "BOB", .Key = bobJid.Bare, .JKey = bobJid, .UserStatus = OM.User.UserStatus.Online}
            OM.User.UserCollection.Add(bob.UserId, bobUser)
            Dim chat = PrivoRio.Actions.OpenChatWindow(bobUser)
            ExClient.Init(ann)
            AddHandler RdProVideo.VideoEvent, listen
            Try
                ' bob calls: his agent listens and his offer reaches ann (Actions parks a cmd 56 offer so)
                bobVideo = RdProVideo.StartCaller(bobJid.Bare, New RdProVideoOptions())
                Dim offer As New Message With {.From = New Jid(bobJid.Bare & "/pc")}
                offer.SetAttribute("p2p", "1")
                offer.SetAttribute("ppin", bobVideo.Pin)
                offer.SetAttribute("pcand", bobVideo.Candidates)
                offer.SetAttribute("K", "chan1")
                PrivoRio.ChatMaster.RememberP2PVideoOffer(bobJid.Bare, offer)
                ' ann accepts on the call alert
                Dim atBob = sv.Received(bob)
                Dim xArg = Modcommon.ICHAT_TABS.GetExtendsArg(bobJid.Bare)
                chat.AcceptVideoVoiceRequest(xArg, "video", "chan1", "BOB")
                Assert.True(PumpUntil(Function() bobVideo.Connected AndAlso Modcommon.VOICECALL_KEY = bobJid.Bare), "connected " & bobVideo.Connected & " " & Modcommon.VOICECALL_KEY & " " & Application.OpenForms.OfType(Of PrivoRio.frmMain)().Count())
                ' her answer (cmd 55, A=1) with her agent's candidates reaches bob, so his ring timer keeps the call
                Dim answer = FirstReceived(Of Message)(atBob, Function(m) m.GetAttribute("cmd") = "55" AndAlso m.GetAttribute("A") = "1", AddressOf Application.DoEvents)
                Assert.Equal("chan1", answer.GetAttribute("K"))
                Assert.NotEmpty(answer.GetAttribute("pcand"))

                bobVideo.SetMuted(True)
                Dim mutedAt = Now

                Assert.True(PumpUntil(Function() xArg.MuteChatTag = "S"), "mute shown")
                ' two seconds for an answer that must not come
                PumpUntil(Function() heardByBob.Contains(True) OrElse Now > mutedAt.AddSeconds(2))
                Assert.DoesNotContain(True, heardByBob)
            Finally
                RemoveHandler RdProVideo.VideoEvent, listen
                bobVideo?.HangUp()
                bobVideo?.Dispose()
                Modcommon.VIDEOCALL = False
                Modcommon.VOICECALL_KEY = ""
            End Try
        End Using
    End Sub

    ''' <summary>The main window as the program starts it, its login screen handed to job; the server the login screen saves is put back after.</summary>
    Private Shared Sub OnTheLoginScreen(job As Action(Of PrivoRio.frmMain, PrivoRio.frmLogin))
        Dim config = IO.File.ReadAllBytes(PrivoRio.ConfigMaster.GetPath())
        Dim main As New PrivoRio.frmMain()
        Try
            main.Show()
            job(main, main.pnlRightfrm.Controls.OfType(Of PrivoRio.frmLogin)().Single())
        Finally
            main.Signoff()
            main.Dispose()
            IO.File.WriteAllBytes(PrivoRio.ConfigMaster.GetPath(), config)
        End Try
    End Sub

    ''' <summary>The user types the server, name and password and presses Sign In.</summary>
    Private Shared Sub PressSignIn(login As PrivoRio.frmLogin, port As Integer, name As String)
        login.stxtServerIP2.TBox.Text = "127.0.0.1:" & port
        login.stxtUsername.TBox.Text = name
        login.stxtShadowPassw.TBox.Focus()
        Application.DoEvents()
        Assert.True(login.stxtPassw.Visible, "a password box to type in")
        login.stxtPassw.TBox.Text = name & "pw"
        Click(login.lblLogin)
    End Sub

    ''' <summary>Signs in on the login screen, with the mailed code (AuthCodes.log) where one is asked for.</summary>
    Private Shared Sub SignInOn(login As PrivoRio.frmLogin, sv As StandIn, name As String)
        PressSignIn(login, sv.Server.Port, name)
        Dim codes = IO.Path.Combine(sv.Dir, "AuthCodes.log")
        Dim code = Function() If(IO.File.Exists(codes), IO.File.ReadAllLines(codes).Where(Function(l) l.Contains(" " & name & " ")).Select(Function(l) l.Split(" "c).Last()).LastOrDefault(), Nothing)
        Assert.True(PumpUntil(Function() ExClient.Client().Authenticated OrElse code() IsNot Nothing))
        If code() IsNot Nothing Then
            login.stxtCode.TBox.Text = code()
            Click(login.lblValidateCode)
        End If
    End Sub

    <Fact>
    Public Sub AfterASignOutTheLoginScreenSignsInTheNextUserWithHisOwnMessageAndGroups()
        Using sv As New StandIn()
            ' bob's own custom group, kept by the server
            Dim bobGroups = IO.Path.Combine(sv.Dir, "CustomGroups", sv.Repo.GetUserByLoginName("bob").UserID & ".txt")
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(bobGroups))
            IO.File.WriteAllText(bobGroups, "1||Team||0||||Sales||||0")
            OnTheLoginScreen(Sub(main, login)
                                 SignInOn(login, sv, "ann")
                                 Assert.True(PumpUntil(Function() main.IsUserForm() AndAlso ExClient.Client().Authenticated))
                                 ' ann's personal message, and her favourites in the local database
                                 PrivoRio.Actions.SetAndSendPersonalMessage("In Paris today")
                                 Modcommon.OMDB.AddCustomGroup(New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = 7, .CustomGroupName = "Favorites", .IsDefault = True})

                                 main.Signoff()
                                 Assert.True(PumpUntil(Function() main.IsLoginForm()))
                                 SignInOn(login, sv, "bob")

                                 Assert.True(PumpUntil(Function() main.IsUserForm() AndAlso ExClient.Client().Authenticated AndAlso ExClient.Client().Username = "bob"))
                                 Assert.Equal("", ExClient.Client().PersonalMessage)
                                 Assert.True(PumpUntil(Function() Modcommon.OMDB.GetCustomGroups().Select(Function(g) g.CustomGroupName).SequenceEqual({"Team"})))
                             End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub AfterASignOutTheLoginScreenShowsNoPersonalMessageOfTheLastUser()
        Using sv As New StandIn()
            OnTheLoginScreen(Sub(main, login)
                                 SignInOn(login, sv, "ann")
                                 Assert.True(PumpUntil(Function() main.IsUserForm() AndAlso ExClient.Client().Authenticated))
                                 ' ann clicks her personal message, types one and presses Enter
                                 Click(main.lblPersonalmsg)
                                 main.txtPersonalmsg.Text = "In Paris today"
                                 GetType(Windows.Forms.Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main.txtPersonalmsg, {New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.Enter)})

                                 main.Signoff()

                                 Assert.True(PumpUntil(Function() main.IsLoginForm()))
                                 Assert.Equal(PrivoRio.Constants.PERSONAL_MESSAGE, main.lblPersonalmsg.Text)
                             End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedConnectionIsReportedOnTheLoginScreen()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim closedPort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        OnTheLoginScreen(Sub(main, login)
                             PressSignIn(login, closedPort, "ann")

                             Assert.True(PumpUntil(Function() login.lblLogin.Enabled AndAlso login.lblStatus.Text <> ""))
                             Assert.Equal("Connection to Server has failed", login.lblStatus.Text)
                         End Sub)
    End Sub

End Class
