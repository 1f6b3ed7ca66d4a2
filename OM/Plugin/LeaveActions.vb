Namespace Plugin

    Public Class LeaveActions

        ''' <summary>The first day on or after dt that is neither a day off nor a holiday.</summary>
        Public Shared Function GetNextWorkingDay(ByVal calSettings As CalendarSettings, ByVal dt As Date) As Date
            Dim result As Date = dt
            ' At most a year ahead, so a calendar with every day off still returns.
            For i As Integer = 0 To 366
                If Not calSettings.WeekendDays.Contains(CInt(result.DayOfWeek)) AndAlso
                   Not calSettings.Holidays.Any(Function(h) h.Date = result.Date) Then Return result
                result = result.AddDays(1)
            Next
            Return dt
        End Function

    End Class

End Namespace
