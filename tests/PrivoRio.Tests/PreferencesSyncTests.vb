Imports System.IO
Imports System.Threading
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Preferences saved on one device go to the server (SyncClientSettings, cmd 60) and come back to another device of the same user through the GET sync.</summary>
Public Class PreferencesSyncTests

    Private Shared Function WaitFor(check As Func(Of Boolean)) As Boolean
        Dim until = Now.AddSeconds(20)
        While Not check() AndAlso Now < until
            Thread.Sleep(50)
        End While
        Return check()
    End Function

    <Fact>
    Public Sub APresetMessageSavedOnOneDeviceComesBackToAFreshOneThroughTheGetSync()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-prefs-" & Guid.NewGuid().ToString("N"))
        Dim repo = New LSRepository("D", Path.Combine(dir, "OMLS.db3"))
        Dim companyID = repo.AddCompany(New Company With {.CompanyName = "Test"})
        repo.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = companyID, .DisplayName = "ANN", .LoginName = "ann", .Password = repo.SaltMd5AddSecret("annpw"),
                                                  .Role = "U", .Active = True, .CreatedDate = Now, .LastLoggedIN = Now})
        Dim server = New ChatServer.ChatServer(repo, dir, "test.local")
        server.Start(0)
        Dim first As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & server.Port, .ServerPort = server.Port, .Username = "ann", .Password = "annpw"}
        Dim second As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerIPs = "127.0.0.1:" & server.Port, .ServerPort = server.Port, .Username = "ann", .Password = "annpw"}
        ' what Actions.ProcessMessage does with a cmd 60 message
        AddHandler first.OnMessage, Sub(s, m) If m.GetAttribute("cmd") = "60" Then PrivoRio.SyncClientSettings.Process(m)
        AddHandler second.OnMessage, Sub(s, m) If m.GetAttribute("cmd") = "60" Then PrivoRio.SyncClientSettings.Process(m)
        Dim firstDB = New OMRepository(Path.Combine(dir, "OM1.db3"))
        Dim secondDB = New OMRepository(Path.Combine(dir, "OM2.db3"))
        Try
            first.Connect()
            Assert.True(WaitFor(Function() first.Authenticated))
            ExClient.Init(first)
            Modcommon.OMDB = firstDB
            ' frmSettings' Save with an edited preset list: the local DB, then the server
            firstDB.AddPresetMessages({New OM.OMDB.DTO.PresetMessage With {.PresetMsg = "On my way", .ShortcutKey = "Ctrl+E", .InstantSend = "Yes"}})
            PrivoRio.SyncClientSettings.SendClientSettings(False, True, isPresetMessage:=True)
            Assert.True(WaitFor(Function() firstDB.GetSettingsValue("ClientSettingsSyncDate", "", True) <> ""))

            second.Connect()
            Assert.True(WaitFor(Function() second.Authenticated))
            ExClient.Init(second)
            Modcommon.OMDB = secondDB
            PrivoRio.SyncClientSettings.RequestClientSettings()

            Assert.True(WaitFor(Function() secondDB.GetPresetMessages().Count = 1))
            Dim preset = secondDB.GetPresetMessages()(0)
            Assert.Equal("On my way", preset.PresetMsg)
            Assert.Equal("Yes", preset.InstantSend)
            Assert.Equal(firstDB.GetSettingsValue("ClientSettingsSyncDate", "", True), secondDB.GetSettingsValue("ClientSettingsSyncDate", "", True))
        Finally
            first.Close()
            second.Close()
            server.Stop()
            repo.Close()
            Modcommon.CHAT_PRESET_MESSAGES = Nothing
        End Try
    End Sub

End Class
