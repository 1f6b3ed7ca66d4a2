Namespace Common
    ''' <summary>
    ''' A date picker that takes the theme's colours and lights the rounded frame around it while
    ''' it has the focus.
    ''' </summary>
    Public Class ThemedDateTimePicker
        Inherits DateTimePicker

        ''' <summary>
        ''' The frame gets SELECT_BLUE_COLOR while the picker has the focus and EDIT_BORDER_COLOR
        ''' otherwise.
        ''' </summary>
        Public Shared Sub HookFocusBorder(picker As DateTimePicker, frame As RoundedPanel)
            If picker Is Nothing OrElse frame Is Nothing Then Return
            AddHandler picker.Enter, Sub() frame.BorderColor = Template.SELECT_BLUE_COLOR
            AddHandler picker.Leave, Sub() frame.BorderColor = Template.EDIT_BORDER_COLOR
        End Sub

        Public Sub ApplyTheme()
            Try
                BackColor = Template.BACKGROUND_COLOR
                ForeColor = Template.FORE_COLOR
                CalendarMonthBackground = Template.BACKGROUND_COLOR
                CalendarForeColor = Template.FORE_COLOR
                CalendarTitleBackColor = Template.SELECT_BLUE_COLOR
                CalendarTitleForeColor = Color.White
                Invalidate()
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
