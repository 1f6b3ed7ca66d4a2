''' <summary>The voice settings in the form the remote-desktop agent takes them (call.setAudio).</summary>
Friend NotInheritable Class VoiceAudioSettings

    ''' <summary>Noise suppression levels by the stored choice (0 = off).</summary>
    Private Shared ReadOnly _noiseLevels As String() = {"off", "low", "moderate", "high", "veryhigh"}
    ''' <summary>Voice bitrates (bit/s) by quality (0 = low, 1 = normal, 2 = high).</summary>
    Private Shared ReadOnly _bitrates As Integer() = {16000, 32000, 64000}

    ''' <summary>The level of a stored choice; "moderate" when the choice is unknown.</summary>
    Public Shared Function NoiseLevel(choice As String) As String
        Dim i As Integer
        If Not Integer.TryParse(choice, i) OrElse i < 0 OrElse i >= _noiseLevels.Length Then i = 2
        Return _noiseLevels(i)
    End Function

    Public Shared Function RdProBitrate(quality As Integer) As Integer
        Return _bitrates(Math.Max(0, Math.Min(quality, _bitrates.Length - 1)))
    End Function

End Class
