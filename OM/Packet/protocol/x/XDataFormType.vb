Namespace Packet.protocol.x

    Public Enum XDataFormType
        form
        submit
        cancel
        result
    End Enum

End Namespace
