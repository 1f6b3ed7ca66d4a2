Imports System.Globalization
Imports Newtonsoft.Json.Linq

Namespace Plugin

    ''' <summary>
    ''' Helpers of the Task plug-in's data layer: the local database, the date formats sent to the
    ''' server and the rome date picker, and reading values out of parsed JSON replies.
    ''' </summary>
    Public Class TaskActions

        Private Const STANDARD_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>Opens (and creates when new) the Task plug-in's database OT.db3 in the app data folder.</summary>
        Public Shared Sub OpenDBConnection(ByVal appDataPath As String, ByRef db As OTDatabase)
            Try
                db = New OTDatabase(IO.Path.Combine(appDataPath, "OT.db3"))
            Catch ex As Exception
                Common.Func.LogData(ex)
            End Try
        End Sub

        ''' <summary>The date format the server exchanges, e.g. 2024-03-15 09:30:00.</summary>
        Public Shared Function StandardDateFormat(ByVal dt As Date) As String
            Return dt.ToString(STANDARD_FORMAT, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date as the server takes it in UTC (ISO 8601).</summary>
        Public Shared Function UTCFormatDate(ByVal dt As Date) As String
            Return Packet.util.Time.ISO_8601Date(dt)
        End Function

        ''' <summary>Reads a server date as UTC; an empty or bad value gives 1 Jan 1900.</summary>
        Public Shared Function UTCFormatDate(ByVal dt As String) As Date
            Dim result As Date
            If Date.TryParse(dt, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, result) Then
                Return Date.SpecifyKind(result, DateTimeKind.Utc)
            End If
            Return New Date(1900, 1, 1)
        End Function

        ''' <summary>A server date field converted to local time, or 1 Jan 1900 when missing.</summary>
        Public Shared Function ConvertToDate(ByVal obj As Object, ByVal key As String) As Date
            Dim val As String = GetVal(obj, key)
            If String.IsNullOrEmpty(val) Then Return New Date(1900, 1, 1)
            Dim dt As Date = UTCFormatDate(val)
            If dt.Year <= 1900 Then Return dt
            Return dt.ToLocalTime()
        End Function

        ''' <summary>The text of a field of a parsed JSON object, or defaultValue when it is missing.</summary>
        Public Shared Function GetVal(ByVal obj As Object, ByVal key As String, Optional ByVal defaultValue As Object = "") As String
            Dim token As JToken = GetVals(obj, key)
            If token Is Nothing OrElse token.Type = JTokenType.Null Then Return CStr(defaultValue)
            If token.Type = JTokenType.Date Then Return StandardDateFormat(token.Value(Of Date)())
            Return token.ToString()
        End Function

        ''' <summary>The raw JSON value of a field (an array for lists), or Nothing.</summary>
        Public Shared Function GetVals(ByVal obj As Object, ByVal key As String) As Object
            Dim jo As JObject = TryCast(obj, JObject)
            If jo Is Nothing Then Return Nothing
            Return jo(key)
        End Function

        Public Shared Function ObjectToIntegerArray(ByVal obj As Object) As List(Of Long)
            Dim result As New List(Of Long)
            Dim arr As JArray = TryCast(obj, JArray)
            If arr Is Nothing Then Return result
            For Each t As JToken In arr
                result.Add(CLng(t))
            Next
            Return result
        End Function

        ''' <summary>The start's day of month kept inside the given month: 31 in April gives 30.</summary>
        Public Shared Function CheckAndConvertToLastMonthDay(ByVal startDate As Date, ByVal year As Integer, ByVal month As Integer) As Integer
            Return Math.Min(startDate.Day, Date.DaysInMonth(year, month))
        End Function

        Public Shared Function DisplayRomeTimeFormat(ByVal dt As Date) As String
            Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
        End Function

        Public Shared Function DisplayRomeDateOnlyFormat(ByVal dt As Date) As String
            Return dt.ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
        End Function

        ''' <summary>The system short date pattern in the picker's tokens: M/d/yyyy gives M/D/YYYY.</summary>
        Public Shared Function SystemDateFormatToRome() As String
            Return CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.Replace("d", "D").Replace("y", "Y")
        End Function

        Public Shared Function SystemFullDateFormatToRome() As String
            Return SystemDateFormatToRome() & " " & SystemFullTimeFormatToRome()
        End Function

        ''' <summary>The system short time pattern in the picker's tokens: h:mm tt gives h:mm A.</summary>
        Public Shared Function SystemFullTimeFormatToRome() As String
            Return CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.Replace("tt", "A").Replace("t", "A")
        End Function

    End Class

End Namespace
