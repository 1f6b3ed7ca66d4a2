Namespace Plugin

    ''' <summary>The "calendar_settings" value kept in the Task plug-in's settings.</summary>
    Public Class LeaveSettings
        Public Calendar As CalendarSettings
    End Class

End Namespace
