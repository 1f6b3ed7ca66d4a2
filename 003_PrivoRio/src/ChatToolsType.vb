''' <summary>
''' Chat tool kinds, numbered zero to eleven, from voice chat to auto detect.
''' </summary>
Enum ChatToolsType

    VOICE_CHAT = 0
    SCREEN_CLIPPER = 1
    PRESET_MESSAGE = 2
    BUZZ = 3
    OTR = 4
    ACKNOWLEDGE_MESSAGE = 5
    FILE_SEND = 6
    SHARE_SCREEN = 7
    VIDEO_CHAT = 8
    AUDIO_RECORD = 9
    VIDEO_CONFERENCE = 10
    AUTO_DETECT = 11

End Enum
