''' <summary>
''' Declares two contracts: sound playback, optionally on a named device, with stop and clear, and a
''' status notification with a per-user validity check.
''' </summary>
Public Interface IPlaySound
    Property IsLooping() As Boolean
    Property IsTemp() As Boolean
    Sub PlaySound(ByVal fileName As String)
    Sub PlaySound(ByVal deviceName As String, ByVal fileName As String)
    Sub StopPlay()
    Sub ClearSound()
End Interface

Public Interface IStatusNotification
    Sub Init()
    Sub Dispose()
    Function IsValid(ByVal userID As Long) As Boolean
End Interface
