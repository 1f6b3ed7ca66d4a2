Public Enum UpdateRDType
    All = 0
    MasterVolumn = 1
    ActivationLevel = 2
    ShareCursor = 3
    AllowControl = 4
    Colormode = 5
    ''' <summary>
    ''' Camera takes 6 and CaptureFormat takes 7, by counting on from the explicit values.
    ''' </summary>
    Camera
    CaptureFormat
    ''' <summary>The volume change that is also pushed to the calls already running (RDHelper).</summary>
    SOUND_VOLUME = MasterVolumn
    ''' <summary>Changes nothing.</summary>
    None = -1
End Enum

''' <summary>
''' No member is 0, so an uninitialised UCAD variable holds a value that no name covers. Later
''' members count upward from 1.
''' </summary>
Public Enum UCAD
    NoData = 1
    ServerIP
    AutoLogin
    WhoAreOnline
    AmOnline
    AmServer
    StopServer
End Enum

Friend Enum RegistryEnum
    VbaProgram
    ''' <summary>
    ''' This implicitly takes 1, the same value ProgramCount sets explicitly, so the two compare
    ''' equal.
    ''' </summary>
    CurrentVersion
    ProgramCount = 1
End Enum
