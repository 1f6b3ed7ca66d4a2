Namespace Packet.protocol

    ''' <summary>Reads an enum from its wire name (case-insensitive), with a default for a missing or unknown name.</summary>
    Friend Module PacketEnum

        Public Function Parse(Of T As Structure)(value As String, defaultValue As T) As T
            Dim result As T
            If Not String.IsNullOrEmpty(value) AndAlso [Enum].TryParse(value, True, result) Then Return result
            Return defaultValue
        End Function

    End Module

End Namespace
