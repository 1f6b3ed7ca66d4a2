''' <summary>
''' Sound playback contract: play a file, optionally naming a device, stop or clear, with settable
''' IsLooping and IsTemp flags.
''' </summary>
Public Interface IPlaySound

    Sub PlaySound(ByVal fileName As String)

    Sub PlaySound(ByVal deviceName As String, ByVal fileName As String)

    Sub StopPlay()

    Sub ClearSound()

    Property IsLooping As Boolean

    Property IsTemp As Boolean
End Interface
