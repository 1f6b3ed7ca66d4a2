Namespace Common

    ''' <summary>The screen scaling the main window measured (dots per inch).</summary>
    Public Enum DPIType
        DPI_96 = 96
        DPI_120 = 120
        DPI_144 = 144
        DPI_192 = 192
    End Enum

End Namespace
