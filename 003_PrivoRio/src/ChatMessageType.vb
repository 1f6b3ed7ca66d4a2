''' <summary>The "mt" kind of a chat packet; call signals (voice, video, screen) travel as Video.</summary>
Public Enum ChatMessageType
    Video = 2
End Enum
