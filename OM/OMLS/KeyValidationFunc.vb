Imports System.Globalization

Namespace OMLS

    ''' <summary>The trial's registry stamps: a date kept as its ticks in hexadecimal.</summary>
    Public Module KeyValidationFunc

        Public Function Encode(value As Date) As String
            Return value.Ticks.ToString("X")
        End Function

        Public Function Decode(value As String) As Date
            Return New Date(Long.Parse(value, NumberStyles.HexNumber))
        End Function

    End Module

End Namespace
