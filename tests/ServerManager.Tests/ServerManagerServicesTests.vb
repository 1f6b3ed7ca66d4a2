Imports System.IO
Imports System.Net
Imports OM.OMLS
Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports Xunit

''' <summary>The services list, the room list and Check for Updates, as ServerManager reads them.</summary>
Public Class ServerManagerServicesTests

    Private Shared Function TempDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "sm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub AStartedServiceReadsRunningUntilItIsStopped()
        ' ServerManager's folder as installed: the chat server stand-in as OMServerService.exe beside it, sharing
        ' ConfigOpt.xml and OMLS.db3; Main runs in a process of its own (Main below), its exe there and HOME and registry its own
        TestDisplay.Ensure()
        Dim d = TempDir()
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Where(Function(x) x.EndsWith(".dll") OrElse x.EndsWith(".exe"))
            File.Copy(f, Path.Combine(d, Path.GetFileName(f)))
        Next
        File.Copy(GetType(ChatServer.WebApi).Assembly.Location, Path.Combine(d, "OMServerService.exe"))
        File.WriteAllText(Path.Combine(d, "ConfigOpt.xml"), String.Format("<ConfigOpt><ApplicationPort>{0}</ApplicationPort><WebAPIPort>{1}</WebAPIPort><ContactServer>127.0.0.1:{2}</ContactServer></ConfigOpt>", ServerStatusTests.FreePort(), ServerStatusTests.FreePort(), ServerStatusTests.FreePort()))
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(d, Path.GetFileName(GetType(ServerManagerServicesTests).Assembly.Location)) & """") With {.UseShellExecute = False}
        psi.EnvironmentVariables("HOME") = d
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(d, "registry")
        Dim p = Process.Start(psi)
        If Not p.WaitForExit(60000) Then p.Kill()
        ' the trial's status; not started: Stopped; after Start and Refresh: Running, Stop enabled; after Stop and Refresh: Stopped, Start enabled
        Assert.Equal({"Trial Plan, 30 Days Remaining.", "Stopped", "Running", "True", "Stopped", "True"}, File.ReadAllLines(Path.Combine(d, "status.txt")))
        Directory.Delete(d, True)
    End Sub

    ''' <summary>Main as a user drives it: Tools, Services, Start, Refresh, Stop, Refresh; what the list shows goes to status.txt.</summary>
    Public Shared Sub Main()
        Dim m As New Main()
        Dim lines As New List(Of String)
        Try
            m.Show()
            m.ServicesToolStripMenuItem.PerformClick()
            lines.Add(m.ToolStripLSProStatus.Text)
            lines.Add(m.lstView.Items(0).SubItems(1).Text)
            For Each b In {m.tsbRun, m.tsbStop}
                b.PerformClick()
                m.tsbRefresh.PerformClick()
                lines.Add(m.lstView.Items(0).SubItems(1).Text)
                lines.Add(If(b Is m.tsbRun, m.tsbStop, m.tsbRun).Enabled.ToString())
            Next
        Finally
            File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "status.txt"), lines)
            ' ends the server should a step have failed before Stop
            WindowsServices.Service.UninstallService("PrivoRioServer")
            Environment.Exit(0)
        End Try
    End Sub

    <Fact>
    Public Sub TheRoomListNamesTheAdminAsOwner()
        Dim repo As New LSRepository("D", Path.Combine(TempDir(), "OMLS.db3"))
        Try
            Dim cid = repo.AddCompany(New Company With {.CompanyName = "Acme"})
            Dim ids = {"Ann", "Bob"}.Select(Function(n) repo.AddUser(New User With {.CompanyID = cid, .DisplayName = n, .LoginName = n.ToLower(), .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})).ToArray()
            Dim room = repo.AddChatRoom(New ChatRoom With {.RoomName = "Plans", .RoomKey = "1@conference.com", .CompanyID = cid, .UpdatedDate = Now})
            ' frmChatRoom's member string ("Set Admin Role" gives A)
            repo.AddChatRoomUser(room.ChatRoomID, String.Format("{0}|{0}@vm|A;{1}|{1}@vm|M", ids(0), ids(1)))
            Assert.Equal("Ann", repo.GetChatRoomListWithUserCount(cid).Single().OwnerName)
        Finally
            repo.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CheckForUpdatesAnswersFromTheClientPatchesTheServerHolds()
        Dim d = TempDir()
        Directory.CreateDirectory(Path.Combine(d, "ClientUpdates"))
        For Each v In {"1.9.0", "2.1.0"}
            File.WriteAllText(Path.Combine(d, "ClientUpdates", "om_wpatch_" & v & ".zip"), "")
        Next
        Dim repo As New LSRepository("D", Path.Combine(d, "OMLS.db3"))
        Dim api As New ChatServer.WebApi(New ChatServer.ChatServer(repo, d, "test.local"))
        Dim port = ServerStatusTests.FreePort()
        api.Start(port)
        Try
            ' ServerManager's VersionsUrl option
            OnlineServerClientVersion.VersionsUrl = String.Format("http://127.0.0.1:{0}/api/versions", port)
            Dim versions = OnlineServerClientVersion.GetVersions("Acme", "")
            ' CheckUpdates: "Client Version 2.1.0 available"; a server of the same version is up to date
            Assert.Equal("2.1.0", versions.ClientVersion)
            Assert.True(OnlineServerClientVersion.IsLatestVersion(New Version(versions.ClientVersion), New Version("1.0.0.0")))
            Assert.False(OnlineServerClientVersion.IsLatestVersion(New Version(versions.ServerVersion), GetType(ChatServer.WebApi).Assembly.GetName().Version))
        Finally
            api.Stop()
            repo.Close()
        End Try
    End Sub

End Class
