' Lets the user pick how much history to fetch, asks DownloadLogsHelper to download logs from the
' server, and then shows progress and status until the user confirms or cancels. The chosen combo
' entry is turned into a month count before the request is made. The public ChangeProgressTitle
' and UpdateProgressBar post their work to the UI thread with BeginInvoke, so they can be called
' from a worker thread. Each status value changes which panels, buttons and progress bar are
' visible. Ok closes the form and refreshes the main views, while Cancel first tells the helper to
' stop.
Imports OM.Common
Imports OM.Plugin

Public Class DownloadLogs

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Moddoublebuffer.DoubleBuffered(pnlDaysSelection)
        Moddoublebuffer.DoubleBuffered(pnlProgress)
    End Sub

    Private Sub DownloadLogs_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        HideMinMaxButton()
        ChangeLanguage()
        LoadDays()
    End Sub

    Private Sub ChangeLanguage()
        Try
            lblTitle.Text = ChangeLanguageForText("Download History From Server") & " - " & Modcommon.PRODUCT_NAME
            ' The title is always translated, but the other labels are only rewritten for other
            ' languages, so English keeps the designer text.
            If OM_LANGUAGE.Equals("English") Then Return

            lblDays.Text = ChangeLanguageForText("Days")
            lblDownload.Text = ChangeLanguageForText("Process")
            lblCancel.Text = ChangeLanguageForText("Cancel")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadDays()
        Try

            ' These entries must stay in step with the Case strings in lblProcess_Click, which
            ' matches the selection after translating it back to English.
            With cboMonth.CBox.Items
                .Add(ChangeLanguageForText("1 Month"))
                .Add(ChangeLanguageForText("3 Months"))
                .Add(ChangeLanguageForText("6 Months"))
                .Add(ChangeLanguageForText("One Year"))
                .Add(ChangeLanguageForText("All"))
            End With
            cboMonth.CBox.SelectedIndex = 0
        Catch eX As Exception
            LogData(eX)
        End Try
    End Sub

    Private Sub lblProcess_Click(sender As Object, e As EventArgs) Handles lblDownload.Click
        Try
            Dim newDays As Short
            Dim selDays As String = ""
            ' The selection is translated back to English and title-cased so it matches the Case
            ' labels. For example, "3 Months" gives newDays 3 and "One Year" gives 12. Text that
            ' matches no case leaves newDays at 0, the same value as "All".
            selDays = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(ChangeEnglishText(cboMonth.CBox.SelectedItem.ToString))
            Select Case selDays
                Case "1 Month"
                    newDays = 1
                Case "3 Months"
                    newDays = 3
                Case "6 Months"
                    newDays = 6
                Case "One Year"
                    newDays = 12
                Case "All"
                    newDays = 0
            End Select
            ' Disabling the button stops a second request from being started while the first one
            ' is running.
            lblDownload.Enabled = False
            DownloadLogsHelper.RequestDownloadLogs(newDays, True, True, True, False, Nothing, #1/1/1900#, #1/1/1900#, "")
            Application.DoEvents()
        Catch eX As Exception
            LogData(eX)
        End Try
    End Sub

    Public Sub OnUpdateProgressBar(progress As Short)
        Try
            pbarDownloadLogs.Value = progress
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub UpdateProgressBar(progress As Short)
        Try
            ' BeginInvoke queues the update on the UI thread and returns at once. Any exception
            ' raised here, such as one from a disposed form, is dropped without logging.
            BeginInvoke(New MethodInvoker(Sub() OnUpdateProgressBar(progress)))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub IncreaseProgressBarValue()
        Try

            ' A value past Maximum throws, and the exception is caught and logged.
            pbarDownloadLogs.Value = pbarDownloadLogs.Value + 1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ResetProgressBarValue()
        pbarDownloadLogs.Value = 0
    End Sub

    Public Sub SetProgressBarMaxValue(val As Short)
        pbarDownloadLogs.Maximum = val
        pbarDownloadLogs.Value = 0
    End Sub

    Public Sub DownloadFileCompleted()

        ChangeProgressTitle(DownloadLogStatusEnum.FinishedLogDownload)
    End Sub

    Private Sub HidePanels()
        pnlDaysSelection.Visible = False
        pnlProgress.Visible = False
    End Sub

    Private Sub HideButtons()

        lblDownload.Visible = False
        lblCancel.Visible = False
        lblOk.Visible = False

    End Sub

    Private Sub SetControlsForProcess()
        Try
            HidePanels()
            HideButtons()
            pnlProgress.Visible = True
            lblCancel.Visible = True
            If Not pbarDownloadLogs.Visible Then pbarDownloadLogs.Visible = True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnChangeProgressTitle(val As DownloadLogStatusEnum)
        Try

            Application.DoEvents()
            Dim data As String
            Select Case val
                Case DownloadLogStatusEnum.StartLogDownload
                    SetControlsForProcess()
                    data = ChangeLanguageForText("Logs Downloading...")
                Case DownloadLogStatusEnum.FinishedLogDownload
                    ' The value 100 is only queued here. ResetProgressBarValue runs first, so the
                    ' bar later shows 100. If Maximum is below 100, the queued update fails and is
                    ' logged.
                    UpdateProgressBar(100)
                    data = ChangeLanguageForText("Logs Downloaded From Server")
                    ResetProgressBarValue()
                Case DownloadLogStatusEnum.StartProcessFile
                    SetControlsForProcess()
                    data = ChangeLanguageForText("Processing...")
                Case DownloadLogStatusEnum.FinishedProcessFile
                    HideButtons()
                    lblOk.Visible = True
                    data = ChangeLanguageForText("Successfully Downloaded Logs!")
                    pbarDownloadLogs.Visible = False
                Case DownloadLogStatusEnum.NoLogs
                    ' SetControlsForProcess shows the progress panel and Cancel. HideButtons then
                    ' removes Cancel again, which leaves only Ok.
                    SetControlsForProcess()
                    HideButtons()
                    lblOk.Visible = True
                    data = ChangeLanguageForText("No Logs in Server!")
                    pbarDownloadLogs.Visible = False
            End Select
            ' A status that matches no case leaves data as Nothing, which blanks the label.
            lblProgressTitle.Text = data
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeProgressTitle(val As DownloadLogStatusEnum)
        ' This call has no Try block, unlike UpdateProgressBar, so a BeginInvoke failure reaches
        ' the caller.
        BeginInvoke(New MethodInvoker(Sub() OnChangeProgressTitle(val)))
    End Sub

    Private Sub lblOk_Click(sender As Object, e As EventArgs) Handles lblOk.Click
        Try

            CloseForm()
            ' The recent users list is refreshed only when the recent tab is selected and showing
            ' recent users is turned on.
            If RECENT_TAB_SELECTED Then
                If SHOW_RECENT_USERS Then
                    frmUsers.ShowRecentUsers("")
                End If
            End If
            DEFAULTVIEW = Not DEFAULTVIEW
            frmMain.ChangeDefaultView()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCancel_Click(sender As Object, e As EventArgs) Handles lblCancel.Click
        ' The helper is cancelled before the form is closed and disposed.
        DownloadLogsHelper.CancelDownloadLogs()
        CloseForm()
    End Sub

    Public Sub CloseForm()
        Try
            Close()
            ' After Dispose, later BeginInvoke calls on this form fail. UpdateProgressBar swallows
            ' that failure, but ChangeProgressTitle does not.
            Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
