''' <summary>
''' Define Web Browser Version.
''' </summary>
Enum BrowserVersionEnum

    ''' <summary>
    ''' Each value equals the major version number, for example Eleven = 11.
    ''' </summary>
    Seven = 7
    Eight = 8
    Nine = 9
    Ten = 10
    Eleven = 11

End Enum
