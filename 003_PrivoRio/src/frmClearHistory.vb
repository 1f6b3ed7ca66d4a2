Imports OM.Common

''' <summary>
''' The view log's "Delete" dialog: deletes the saved chat history older than the chosen period
''' (or all of it) from the log tables.
''' </summary>
Public Class frmClearHistory
    Inherits OM.Plugin.frmBorder

    Private ReadOnly _lblPeriod As New Label With {.AutoSize = True, .Location = New Point(12, 40)}
    Private ReadOnly _cboPeriod As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(15, 62), .Width = 250}
    Private WithEvents _btnClear As New Button With {.Location = New Point(109, 100), .Width = 75}
    Private WithEvents _btnCancel As New Button With {.Location = New Point(190, 100), .Width = 75}

    ''' <summary>The periods offered, with the days kept (0 = delete all).</summary>
    Private ReadOnly _periods As New List(Of KeyValuePair(Of String, Integer)) From {
        New KeyValuePair(Of String, Integer)(ADDaysTextType.SEVEN_DAYS, 7),
        New KeyValuePair(Of String, Integer)(ADDaysTextType.ONE_MONTH, 30),
        New KeyValuePair(Of String, Integer)(ADDaysTextType.THREE_MONTHS, 90),
        New KeyValuePair(Of String, Integer)(ADDaysTextType.SIX_MONTHS, 180),
        New KeyValuePair(Of String, Integer)(ADDaysTextType.ONE_YEAR, 365),
        New KeyValuePair(Of String, Integer)(ADDaysTextType.All, 0)}

    Public Sub New()
        ClientSize = New Size(280, 135)
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        HideMinMaxButton()
        Text = ChangeLanguageForText("Clear History")
        lblTitle.Text = Text
        _lblPeriod.Text = ChangeLanguageForText("Delete the history older than:")
        _btnClear.Text = ChangeLanguageForText("Clear")
        _btnCancel.Text = ChangeLanguageForText("Cancel")
        For Each p In _periods
            _cboPeriod.Items.Add(ChangeLanguageForText(p.Key))
        Next
        _cboPeriod.SelectedIndex = 1
        Controls.AddRange(New Control() {_lblPeriod, _cboPeriod, _btnClear, _btnCancel})
        SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    Private Sub _btnClear_Click(sender As Object, e As EventArgs) Handles _btnClear.Click
        Try
            Dim days As Integer = _periods(_cboPeriod.SelectedIndex).Value
            Dim question As String = If(days = 0, "Delete all the chat history?", String.Format("Delete the chat history older than {0}?", _cboPeriod.Text))
            If MessageBox.Show(Me, ChangeLanguageForText(question), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
            Modcommon.OMLOGDB.DeleteLogsBefore(If(days = 0, Date.MaxValue, Now.Date.AddDays(-days)))
            Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub _btnCancel_Click(sender As Object, e As EventArgs) Handles _btnCancel.Click
        Close()
    End Sub

End Class
