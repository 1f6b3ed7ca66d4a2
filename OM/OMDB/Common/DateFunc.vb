Namespace OMDB.Common

    ''' <summary>Date text as the log database stores it (reached as OM.OMDB.Common.ConvertFullDate).</summary>
    Public Module DateFunc

        ''' <summary>The date with milliseconds, sortable and readable back with CDate.</summary>
        Public Function ConvertFullDate(d As Date) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
