Namespace Packet

    ''' <summary>Packet ids unique within this process.</summary>
    Public Class Id

        Private Shared _counter As Long
        Private Shared ReadOnly _prefix As String = Guid.NewGuid().ToString("N").Substring(0, 8) & "_"

        Public Shared Function GetNextId() As String
            Return _prefix & Threading.Interlocked.Increment(_counter).ToString()
        End Function

    End Class

End Namespace
