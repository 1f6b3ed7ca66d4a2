' Shows the product version, the registration name and a set of links in a dialog, colored from
' the shared Template. On Load, the labels are translated first. Then the version and company text
' are filled in, and panels are hidden when there is no company or product name. Only after that
' are the template colors applied and the theme-change handler subscribed. FormClosed removes that
' handler again. The log link copies the tail of the log file to a second file and opens it in
' Notepad.
Imports System.IO
Imports OM.Common
Imports OM.Client

Public Class Information

    ''' <summary>
    ''' Both panels share this handler, which draws a bottom separator; Height - 1 keeps the line on
    ''' the last visible pixel row rather than just outside the panel.
    ''' </summary>
    Private Sub pnlLine1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlLine1.Paint, PnlLine2.Paint
        Dim pnl As Panel = CType(sender, Panel)
        Using p As New Pen(Template.CONTROL_SEP_COLOR)
            e.Graphics.DrawLine(p, 0, pnl.Height - 1, pnl.Width, pnl.Height - 1)
        End Using
    End Sub

    'Since this is a dialog atleast trying to update on toggle language
    Private Sub ChangeLanguage()
        Try
            ' With English selected the designer text is kept unchanged, so the method returns
            ' before any lookups.
            If OM_LANGUAGE.Equals("English") Then
                Return
            End If
            lblInformation.Text = ChangeLanguageForText("Information")
            lblReg1.Text = ChangeLanguageForText("Registered to:")
            lblHelp.Text = ChangeLanguageForText("Assistance")
            lblCheckForUpdates.Text = ChangeLanguageForText("Update Client From Server")
            lnkRecommendUS.Text = ChangeLanguageForText("Recommend Us")
            lnkLog.Text = ChangeLanguageForText("Logs")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub Information_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ChangeLanguage()

        lblVersion.Text = String.Format("{0} V{1} (x{2})", PRODUCT_NAME, My.Application.Info.Version.ToString(3), IIf(Environment.Is64BitProcess, "64", "32"))
        lblCompanyName.Text = COMPANY_NAME

        If String.IsNullOrEmpty(COMPANY_NAME) Then
            pnlRegis.Visible = False
        End If

        ' With no product name the center panel and registration labels are hidden, and the
        ' padding and height give the update link spacing at the top.
        If HaveProductName() = False Then
            pnlCenter.Visible = False
            lblCompanyName.Visible = False
            lblReg1.Visible = False
            lblCheckForUpdates.Padding = New Padding(0, 10, 0, 0)
            lblCheckForUpdates.Height = 25
            lnkRecommendUS.Visible = False
        End If

        SetTemplateColor()
        AddHandlers()

    End Sub

    Private Sub SetTemplateColor()
        ' ResumeLayout sits outside the Try so layout is resumed even when a color assignment
        ' throws and is logged.
        SuspendLayout()
        Try
            Me.BackColor = Template.LEFT_BG_COLOR
            pnlTop.BackColor = Template.LEFT_BG_COLOR
            pnlRegis.BackColor = Template.LEFT_BG_COLOR
            pnlCenter.BackColor = Template.LEFT_BG_COLOR
            pnlTitle.BackColor = Template.LEFT_BG_COLOR

            lblVersion.ForeColor = Template.FORE_COLOR

            lblCheckForUpdates.LinkColor = Template.LINK_FORE_COLOR
            lblHelp.LinkColor = Template.LINK_FORE_COLOR
            lnkRecommendUS.LinkColor = Template.LINK_FORE_COLOR
            lnkLog.LinkColor = Template.LINK_FORE_COLOR

        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    Private Sub lblCheckForUpdates_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblCheckForUpdates.LinkClicked
        Try
            ' The update form is shown before the check runs and is then raised above this dialog.
            UpdateVersion.Show()
            UpdateVersion.CheckUpdateVersion()
            UpdateVersion.BringToFront()
            ' Schedules the "CHECKUPDATES" interval task with the version request, then clears
            ' both stored last-sync message IDs.
            ToDoIntervalTask.Add("CHECKUPDATES", AddressOf AutoUpdateClient.RequestLatestVersionNumber, 1)

            Actions.ClearLastSyncMessageID()
            Actions.ClearChatRoomLastSyncMessageID()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets a host hide or show the title label.
    ''' </summary>
    Public Sub HideTitle(ByVal hide As Boolean)
        Try
            If hide Then
                lblInformation.Visible = False
            Else
                lblInformation.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblWebsite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblWebsite.Click
        OpenURL("https://www.vendor-site.example")
    End Sub

    Private Sub lblHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHelp.Click
        OpenURL("https://support.vendor-site.example/privorio/")
    End Sub

    Private Sub lnkRecommendUS_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkRecommendUS.LinkClicked
        OpenURL("https://www.vendor-site.example/recommend-us/")
    End Sub

    ' For rebinding OnThemeChange handler
    ' For hiding forms instead of closing them
    ' to avoid multiple exception when again an object is created
    Public Sub AddHandlers()
        Try
            ' Template's event holds a delegate to this form, so each subscription here must be
            ' matched by RemoveHandlers on close, or theme changes would keep calling into a
            ' closed form.
            AddHandler Template.OnThemeChange, AddressOf Me.OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' For removing handlers
    Private Sub RemoveHandlers()
        Try
            RemoveHandler Template.OnThemeChange, AddressOf Me.OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ' Subroutine for Theme
    Private Sub OnThemeChange()

        ' The nested SuspendLayout in SetTemplateColor is counted, so layout only resumes at this
        ' outer ResumeLayout.
        SuspendLayout()
        Try
            SetTemplateColor()
        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    Private Sub Information_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        RemoveHandlers()
    End Sub

    Friend Class LogMutex
        ''' <summary>
        ''' Named system mutex, not owned on creation, so any process opening "LogMutex" gets the
        ''' same kernel object.
        ''' </summary>
        Public Shared mutexFile As New System.Threading.Mutex(False, "LogMutex")
    End Class

    Private Sub lnkLog_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLog.LinkClicked
        Try

            Dim appDir As String = KnownFolders.GetPath(KnownFolder.RoamingAppData)
            ' The full log and the "Recent" copy both sit in the product folder under roaming app
            ' data, named after the assembly's product name.
            Dim filePath As String = Path.Combine(appDir, PRODUCT_FOLDER_NAME, My.Application.Info.ProductName & ".log")
            Dim filePathRecent As String = Path.Combine(appDir, PRODUCT_FOLDER_NAME, My.Application.Info.ProductName & "Recent.log")
            If File.Exists(filePath) = False Then
                MessageBox.Show(ChangeLanguageForText("Log file does not exist!"), PRODUCT_NAME)
                Return
            End If

            If File.Exists(filePathRecent) = True Then
                ' Any earlier copy is removed before it is rewritten.
                DeleteFile(filePathRecent)
            End If

            Dim reversedLines As List(Of String) = File.ReadAllLines(filePath).Reverse().Take(50).Reverse().ToList()
            File.WriteAllLines(filePathRecent, reversedLines)

            ' Notepad opens the copy, so the full log file is left untouched.
            Process.Start("notepad.exe", filePathRecent)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
