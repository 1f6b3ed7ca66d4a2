Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>Preferences saved on one device go to the server (SyncClientSettings, cmd 60) and come back to another device of the same user through the GET sync.</summary>
Public Class PreferencesSyncTests

    <Fact>
    Public Sub APresetMessageSavedOnOneDeviceComesBackToAFreshOneThroughTheGetSync()
        Using sv As New StandIn()
            Dim dir = sv.Dir
            ' what Actions.ProcessMessage does with a cmd 60 message
            Dim sync As XMPPClient.OnMessageEventHandler = Sub(s, m) If m.GetAttribute("cmd") = CStr(CInt(IQSubTypeCommand.SyncClientSettings)) Then PrivoRio.SyncClientSettings.Process(m)
            Dim firstDB = New OMRepository(Path.Combine(dir, "OM1.db3"))
            Dim secondDB = New OMRepository(Path.Combine(dir, "OM2.db3"))
            Try
                Dim first = sv.SignIn("ann")
                AddHandler first.OnMessage, sync
                ExClient.Init(first)
                Modcommon.OMDB = firstDB
                ' frmSettings' Save with an edited preset list: the local DB, then the server
                firstDB.AddPresetMessages({New OM.OMDB.DTO.PresetMessage With {.PresetMsg = "On my way", .ShortcutKey = "Ctrl+E", .InstantSend = "Yes"}})
                PrivoRio.SyncClientSettings.SendClientSettings(False, True, isPresetMessage:=True)
                Assert.True(WaitFor(Function() firstDB.GetSettingsValue("ClientSettingsSyncDate", "", True) <> ""))

                Dim second = sv.SignIn("ann")
                AddHandler second.OnMessage, sync
                ExClient.Init(second)
                Modcommon.OMDB = secondDB
                PrivoRio.SyncClientSettings.RequestClientSettings()

                Assert.True(WaitFor(Function() secondDB.GetPresetMessages().Count = 1 AndAlso secondDB.GetSettingsValue("ClientSettingsSyncDate", "", True) <> ""))
                Dim preset = secondDB.GetPresetMessages()(0)
                Assert.Equal("On my way", preset.PresetMsg)
                Assert.Equal("Yes", preset.InstantSend)
                Assert.Equal(firstDB.GetSettingsValue("ClientSettingsSyncDate", "", True), secondDB.GetSettingsValue("ClientSettingsSyncDate", "", True))
            Finally
                Modcommon.CHAT_PRESET_MESSAGES = Nothing
            End Try
        End Using
    End Sub

End Class
