Namespace Plugin

    ''' <summary>The leave calendar: the week days off and the holidays.</summary>
    Public Class CalendarSettings
        ''' <summary>Days off by DayOfWeek number (0 Sunday .. 6 Saturday).</summary>
        Public WeekendDays As New List(Of Integer)
        Public Holidays As New List(Of Date)
    End Class

End Namespace
