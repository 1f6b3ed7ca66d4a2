Namespace Packet

    ''' <summary>Command codes (the cmd attribute) of chat control messages.</summary>
    Public Enum ChatCommand
        ControlMessage = 195
        TerminalClient = 196
    End Enum

End Namespace
