''' <summary>
''' Plays wave files (System.Media.SoundPlayer). SoundPlayer has no device choice, so the
''' device name is kept but the default output plays.
''' </summary>
Public Class WavePlayer
    Implements IPlaySound

    Private ReadOnly _deviceName As String
    Private _player As System.Media.SoundPlayer

    Public Sub New(deviceName As String)
        _deviceName = deviceName
    End Sub

    Public Property IsLooping As Boolean Implements IPlaySound.IsLooping
    Public Property IsTemp As Boolean Implements IPlaySound.IsTemp

    Public Sub PlaySound(fileName As String) Implements IPlaySound.PlaySound
        PlaySound(_deviceName, fileName)
    End Sub

    Public Sub PlaySound(deviceName As String, fileName As String) Implements IPlaySound.PlaySound
        Try
            If String.IsNullOrEmpty(fileName) OrElse Not IO.File.Exists(fileName) Then Exit Sub
            StopPlay()
            _player = New System.Media.SoundPlayer(fileName)
            If IsLooping Then _player.PlayLooping() Else _player.Play()
        Catch ex As Exception
            LogData("WavePlayer.PlaySound", ex)
        End Try
    End Sub

    Public Sub StopPlay() Implements IPlaySound.StopPlay
        If _player IsNot Nothing Then _player.Stop()
    End Sub

    Public Sub ClearSound() Implements IPlaySound.ClearSound
        StopPlay()
        If _player IsNot Nothing Then _player.Dispose()
        _player = Nothing
    End Sub

End Class
