Imports System.Globalization

Namespace Packet.util

    ''' <summary>Date stamps on the wire (ISO 8601, UTC).</summary>
    Public Class Time

        Public Shared Function ISO_8601Date(d As DateTime) As String
            Return d.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture)
        End Function

        Public Shared Function ISO_8601Date(s As String) As DateTime
            Dim d As DateTime
            If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, d) Then Return d.ToLocalTime()
            Return DateTime.MinValue
        End Function

    End Class

End Namespace
