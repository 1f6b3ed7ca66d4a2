' Builds the audio settings object for RdPro calls from the user's saved voice chat options, and
' passes sound, remote desktop and video setting changes on to ICHAT_TABS. A sound-volume change
' is also applied to calls that are already running, before the tabs are told.
Imports Newtonsoft.Json.Linq
Imports OM.Common
Friend Class RDHelper
    Public Shared Function GetRdProAudioSettings() As JObject
        Dim voiceChatOptions As VoiceChatOptions = UserSettings.GetVoiceChatOptions
        ' Only the devices and the noise level come from the user's options. Gains are fixed at
        ' 1.0, and echo cancelling and automatic gain are switched on.
        Dim deviceSettings As JObject = New JObject From {
                    {"inputDevice", RdProDeviceName(voiceChatOptions.inputdeviceid, voiceChatOptions.inputdevicename)},
                    {"outputDevice", RdProDeviceName(voiceChatOptions.outputdeviceid, voiceChatOptions.outputdevicename)},
                    {"noise", VoiceAudioSettings.NoiseLevel(voiceChatOptions.noisesuppression)},
                    {"micGain", 1.0}, {"speakerGain", 1.0}, {"echoCancel", True}, {"autoGain", True}, {"bitrate", VoiceAudioSettings.RdProBitrate(1)}
                }
        Return deviceSettings
    End Function

    ''' <summary>
    ''' An empty name gives an empty string. So does an id that parses as a negative integer, such
    ''' as "-1". A non-numeric id with a name keeps the name.
    ''' </summary>
    Private Shared Function RdProDeviceName(id As String, name As String) As String
        Dim value As Integer
        If (String.IsNullOrEmpty(name) OrElse (Int32.TryParse(id, value) AndAlso value < 0)) Then
            Return String.Empty
        End If

        Return name
    End Function

    Public Shared Sub UpdateSoundSettings(rdType As UpdateRDType, value As Short)
        If (rdType = UpdateRDType.SOUND_VOLUME) Then
            BELREDOR.RDPro.RdProAudio.ApplyToRunningCalls()
        End If

        ICHAT_TABS.UpdateSoundSettings(rdType, value)
    End Sub

    Public Shared Sub UpdateRemoteDesktopSettings(rdType As UpdateRDType, value As String)
        ICHAT_TABS.UpdateRemoteDesktopSettings(rdType, value)
    End Sub

    Public Shared Sub UpdateVideoSettings(rdType As UpdateRDType, value As String)
        ICHAT_TABS.UpdateVideoSettings(rdType, value)
    End Sub
End Class
