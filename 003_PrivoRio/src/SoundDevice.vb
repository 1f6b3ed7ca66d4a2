''' <summary>
''' The client's sounds (message, login, logout, ring, buzz): IPLAY_SOUND plays them on the output
''' device chosen in the settings.
''' </summary>
Public Module SoundDevice

    ''' <summary>A player of wave files for the named output device ("" = the default device).</summary>
    Public Function GetSoundDeviceInterface(deviceName As String) As IPlaySound
        Return New WavePlayer(deviceName)
    End Function

    ''' <summary>Sets IPLAY_SOUND for the message sound device of the settings.</summary>
    Public Sub InitPlaySoundDevice()
        Try
            If IPLAY_SOUND IsNot Nothing Then DirectCast(IPLAY_SOUND, IPlaySound).ClearSound()
            IPLAY_SOUND = GetSoundDeviceInterface(MESSAGE_SOUND_DEVICE)
        Catch ex As Exception
            LogData("InitPlaySoundDevice", ex)
        End Try
    End Sub

End Module
