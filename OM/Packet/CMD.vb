Namespace Packet

    ''' <summary>Command codes (the cmd attribute) of desktop-sharing and drive requests.</summary>
    Public Enum CMD
        ADaVA = 193
        DRV = 194
    End Enum

End Namespace
