''' <summary>
''' Define seconds function interval
''' </summary>
Public Enum EnumToDoIntervalTaskSeconds

    One = 1
    Two = 2
    Three = 3
    Four = 4
    Five = 5
    Six = 6
    Seven = 7
    Eight = 8
    Nine = 9
    Ten = 10
    Thrity = 30
    ''' <summary>
    ''' OneMin is 60 times One, so TwoMins is 120 and TenMins is 600 seconds.
    ''' </summary>
    OneMin = 60 * One
    TwoMins = OneMin * 2
    TenMins = OneMin * Ten
End Enum
