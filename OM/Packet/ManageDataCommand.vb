Namespace Packet

    ''' <summary>The cmd attribute of a MessageModeType.ManageData message.</summary>
    Public Enum ManageDataCommand
        GetCustomGroups = 1
        AddCustomGroup = 2
        AddCustomGroupUsers = 3
    End Enum

End Namespace
