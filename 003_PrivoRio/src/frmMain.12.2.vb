' Part of the main window that applies the current theme's colors, images and fonts to the form's
' controls and swaps hover images on the arrow and expand/collapse labels. It implements the
' search-box members of IPluginHost: caret placement, "@" command checks and running a search for
' a plugin. It also tracks whether the input language is Korean, and a one-shot 200 ms timer
' defers search-box text handling through BeginInvokeSearchBoxTextChanged. It switches the border
' style when the window is maximized on a multi-screen setup. When a roster arrives as a
' transferred file, it reads that file, deletes it, and falls back to RequestRoster(False)
' whenever the content is unusable.
Imports System.Threading
Imports System.Web
Imports OM
Imports OM.Plugin
Imports OM.Common
Imports Newtonsoft.Json
Imports PrivoRio.ExtendedTimer
Imports System.Text

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

    ''' <summary>
    ''' Applies every Template color to the panels, labels and search box, then picks the dark or
    ''' light image set. Layout is suspended for the whole batch so the form is laid out once, not
    ''' once per property change.
    ''' </summary>
    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Try
            lblTopRest.BackColor = Template.RIGHT_BG_COLOR
            lblTopSep.BackColor = Template.RIGHT_BG_COLOR
            stcMain.BackColor = Template.RIGHT_BG_COLOR
            stcMain.Panel2.BackColor = Template.RIGHT_BG_COLOR

            stcCenter.BackColor = Template.RIGHT_BG_COLOR
            stcCenter.Panel1.BackColor = Template.LEFT_BG_COLOR
            stcCenter.Panel2.BackColor = Template.RIGHT_BG_COLOR

            pnlRightfrm.BackColor = Template.LEFT_BG_COLOR
            pnlStatus.BackColor = Template.LEFT_BG_COLOR
            lblStatusSep.BackColor = Template.LINE_SEP_COLOR

            pnlRightcenter.BackColor = Template.LEFT_BG_COLOR
            lblPluginTitle.BackColor = Template.LEFT_BG_COLOR
            pnlTools.BackColor = Template.LEFT_MENU_COLOR

            lblOMicon.BackColor = Template.LEFT_HEADER_COLOR
            lblCmpname.BackColor = Template.LEFT_HEADER_COLOR
            lblMin.BackColor = Template.LEFT_HEADER_COLOR
            lblMax.BackColor = Template.LEFT_HEADER_COLOR
            lblClose.BackColor = Template.LEFT_HEADER_COLOR

            pnlPersonalMsg.BackColor = Template.USER_NAME_BG_COLOR
            pnltxtPersonalMsg.BackColor = Template.USER_NAME_BG_COLOR
            pnlcmptop.BackColor = Template.USER_NAME_BG_COLOR
            lblUsername.BackColor = Template.USER_NAME_BG_COLOR
            lblPersonalmsg.BackColor = Template.USER_NAME_BG_COLOR
            lblPMArrow.BackColor = Template.USER_NAME_BG_COLOR
            pnlSearch.BackColor = Template.USER_NAME_BG_COLOR

            lblArrow.BackColor = Template.USER_NAME_BG_COLOR
            lblArrow.OpacityColor = Template.USER_NAME_BG_COLOR
            lblArrow.OrgBackColor = Template.USER_NAME_BG_COLOR

            lblPersonalMsgBottom.BackColor = Template.LINE_SEP_COLOR

            ' The max/restore image follows the current WindowState, so calling this after a state
            ' change leaves lblMax showing the right glyph for either theme.
            If Template.IS_DARK_THEME Then
                picSearchL.Image = My.Resources.search_left_new_dark
                picSearchR.Image = My.Resources.search_right_new_dark
                lblMin.Image = My.Resources.min2
                If WindowState = FormWindowState.Maximized Then
                    lblMax.Image = My.Resources.restore2
                Else
                    lblMax.Image = My.Resources.max2
                End If
                lblClose.Image = My.Resources.close2
                PicRetryIcon.Image = My.Resources.load_20_2
                lblCloseSearch.Image = My.Resources.closegc2
            Else
                picSearchL.Image = My.Resources.search_left_new3
                picSearchR.Image = My.Resources.search_right_new3
                lblMin.Image = My.Resources.min3
                If WindowState = FormWindowState.Maximized Then
                    lblMax.Image = My.Resources.restore3
                Else
                    lblMax.Image = My.Resources.max3
                End If
                lblClose.Image = My.Resources.close3
                lblCloseSearch.Image = My.Resources.closegc
                PicRetryIcon.Image = My.Resources.loader_20
            End If

            pnlSearchBorder.BackColor = Template.SEARCH_BOX_COLOR
            picSearchC.BackColor = Template.SEARCH_BOX_COLOR
            lblSearch.BackColor = Template.SEARCH_BOX_COLOR
            lblCloseSearch.BackColor = Template.SEARCH_BOX_COLOR
            txtSearch.BackColor = Template.SEARCH_BOX_COLOR

            lblCmpname.ForeColor = Template.HEADER_FORE_COLOR
            lblUsername.ForeColor = Template.HEADER_FORE_COLOR2
            lblPersonalmsg.ForeColor = Template.PERSONAL_MESSAGE_FORE_COLOR
            txtPersonalmsg.BackColor = Template.PERSONAL_MESSAGE_BG_COLOR
            txtPersonalmsg.ForeColor = Template.HEADER_FORE_COLOR
            txtSearch.ForeColor = Template.HEADER_FORE_COLOR2
            lblStatus.ForeColor = Template.HEADER_FORE_COLOR2

            ' Passes True unless the arrow's Tag is "LeftArrow". A Nothing Tag throws here; the
            ' Catch logs it, and every color set above stays applied.
            ToggleArrowColor((Not lblArrow.Tag.Equals("LeftArrow")))

        Catch ex As Exception
            LogData(ex)
        End Try
        ' ResumeLayout and Refresh sit outside the Try, so layout is resumed and the form
        ' repainted even when a step above throws.
        Me.ResumeLayout()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the same maximize image that SetTemplateColor assigns to lblMax for each theme, so
    ''' the two must change together.
    ''' </summary>
    Private Function GetMaxImg() As Image
        If Template.IS_DARK_THEME Then
            Return My.Resources.max2
        Else
            Return My.Resources.max3
        End If
    End Function

    ''' <summary>
    ''' Restore-image counterpart of GetMaxImg; it mirrors the maximized branch of SetTemplateColor.
    ''' </summary>
    Private Function GetRestoreImg() As Image
        If Template.IS_DARK_THEME Then
            Return My.Resources.restore2
        Else
            Return My.Resources.restore3
        End If
    End Function

    ''' <summary>
    ''' Shows the active border color while txtSearch has focus and the normal search-box color
    ''' otherwise. Only the dark theme swaps the edge images; the light theme uses the same pair in
    ''' both states.
    ''' </summary>
    Private Sub SetSearchBGColor()
        Try
            If txtSearch.Focused Then
                pnlSearchBorder.BackColor = Template.PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
                If Template.IS_DARK_THEME Then
                    picSearchL.Image = My.Resources.search_left_new_active_dark
                    picSearchR.Image = My.Resources.search_right_new_active_dark
                Else
                    picSearchL.Image = My.Resources.search_left_new3
                    picSearchR.Image = My.Resources.search_right_new3
                End If
            Else
                pnlSearchBorder.BackColor = Template.SEARCH_BOX_COLOR
                If Template.IS_DARK_THEME Then
                    picSearchL.Image = My.Resources.search_left_new_dark
                    picSearchR.Image = My.Resources.search_right_new_dark
                Else
                    picSearchL.Image = My.Resources.search_left_new3
                    picSearchR.Image = My.Resources.search_right_new3
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Interface Implementation"

    ''' <summary>
    ''' Puts the caret after the last character with no selection; on empty text both values are 0.
    ''' </summary>
    Public Sub MoveCursorToEnd() Implements IPluginHost.MoveCursorToEnd
        Try
            txtSearch.SelectionStart = txtSearch.Text.Length
            txtSearch.SelectionLength = 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "lblPMArrow"

    ''' <summary>
    ''' Hover images here do not depend on the theme.
    ''' </summary>
    Private Sub lblPMArrow_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblPMArrow.MouseHover
        lblPMArrow.Image = My.Resources.arrow2s_blue
    End Sub

    Private Sub lblPMArrow_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblPMArrow.MouseLeave
        lblPMArrow.Image = My.Resources.arrow2
    End Sub

#End Region

#Region "lblAlertImage"

    Private Sub lblImgstatus_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblImgstatus.MouseHover
        lblImgstatus.Image = My.Resources.arrow2s_blue
    End Sub

    Private Sub lblImgstatus_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblImgstatus.MouseLeave
        lblImgstatus.Image = My.Resources.arrow2
    End Sub

#End Region

    ''' <summary>
    ''' Hover always shows the blue image; MouseLeave restores the theme-specific one through
    ''' SetArrowImage.
    ''' </summary>
    Private Sub lblArrow_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblArrow.MouseHover
        lblArrow.Image = My.Resources.leftmenu_blue
    End Sub
    Private Sub lblArrow_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblArrow.MouseLeave
        SetArrowImage()
    End Sub

    Private Sub SetArrowImage()
        If Template.IS_DARK_THEME Then
            lblArrow.Image = My.Resources.leftmenu
        Else
            lblArrow.Image = My.Resources.leftmenu_light
        End If
    End Sub

    ''' <summary>
    ''' Resting image for the expand label; MouseLeave calls it to undo the blue hover image.
    ''' </summary>
    Private Sub SetDoubleArrowExpandRightImage()
        If Template.IS_DARK_THEME Then
            lblExpandRightPlugins.Image = My.Resources.double_arrow_right_13
        Else
            lblExpandRightPlugins.Image = My.Resources.double_arrow_right_light
        End If
    End Sub

    ''' <summary>
    ''' Resting image for the collapse label; MouseLeave calls it to undo the blue hover image.
    ''' </summary>
    Private Sub SetDoubleArrowCollapseRightImage()
        If Template.IS_DARK_THEME Then
            lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_13
        Else
            lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_light
        End If
    End Sub

    Private Sub lblCollapseRightPlugins_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCollapseRightPlugins.MouseHover
        lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_13_blue
    End Sub

    Private Sub lblCollapseRightPlugins_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCollapseRightPlugins.MouseLeave
        SetDoubleArrowCollapseRightImage()
    End Sub

    Private Sub lblExpandRightPlugins_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblExpandRightPlugins.MouseHover
        lblExpandRightPlugins.Image = My.Resources.double_arrow_right_13_blue
    End Sub

    Private Sub lblExpandRightPlugins_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblExpandRightPlugins.MouseLeave
        SetDoubleArrowExpandRightImage()
    End Sub

    ''' <summary>
    ''' Sends the current title text to plugins through PluginEventHandlers.
    ''' </summary>
    Private Sub lblPluginTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPluginTitle.Click
        Try
            PluginEventHandlers.RaisePluginTitleClicked(lblPluginTitle.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the maximum size on every move, for example when the form is dragged onto another
    ''' screen.
    ''' </summary>
    Private Sub frmMain_LocationChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LocationChanged
        Try
            SetMaxSize()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsValidAtCommand() As Boolean Implements IPluginHost.IsValidAtCommand
        If String.IsNullOrEmpty(txtSearch.Text.Trim()) Then
            Return False
        End If

        Dim isValid As Boolean = False
        Dim txt As String
        txt = Microsoft.VisualBasic.Left(txtSearch.Text, txtSearch.SelectionStart())
        ' The end-with check runs first; the general check is tried only when it fails.
        isValid = StringHelper.IsValidEndWithAtCommand(txt)
        If Not isValid Then
            isValid = StringHelper.IsValidAtCommand(txt)
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' Runs a search as if the user had typed searchText and pressed Enter. The function has no
    ''' Return, so it yields Nothing on every path.
    ''' </summary>
    Public Function AssignAndDoSearch(ByVal searchText As String) As Object Implements IPluginHost.AssignAndDoSearch
        Try
            ' The main view is restored first so the search box is visible before text is
            ' assigned.
            If Not DEFAULTVIEW Then
                ShowMainformstate(True)
            End If
            ' The "AS" tag marks the synthetic Enter below, so the key handler can tell it apart
            ' from a real key press; it is cleared once the handler returns.
            txtSearch.Tag = "AS"
            ShowSearch(searchText)
            ' Calls the KeyDown handler directly with an Enter KeyEventArgs instead of sending a
            ' real key stroke.
            Call txtSearch_KeyDown(txtSearch, New KeyEventArgs(Keys.Enter))
            txtSearch.Tag = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#Region "Please sir don't ask me...."

    Private Sub frmMain_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        CheckKoreanLanguage()
    End Sub

    ''' <summary>
    ''' Takes the first segment of the culture name, so "ko-KR" splits to "ko" and sets the flag to
    ''' True. Any other culture sets it to False.
    ''' </summary>
    Private Sub CheckKoreanLanguage()
        Try
            Dim code() As String = InputLanguage.CurrentInputLanguage.Culture.ToString().Split(New Char() {"-"c})
            _isKoreanLanguage = code(0).Equals("ko")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while a timer is already running, so repeated calls inside the 200 ms window
    ''' keep the first schedule instead of restarting it. A Windows Forms timer raises Tick on the
    ''' UI thread.
    ''' </summary>
    Public Sub StartKoreanSearchUserTimer()
        Try
            If _koreanSearchUserTimer IsNot Nothing AndAlso _koreanSearchUserTimer.Enabled Then
                Return
            End If
            _koreanSearchUserTimer = New System.Windows.Forms.Timer()
            _koreanSearchUserTimer.Enabled = True
            _koreanSearchUserTimer.Interval = 200
            AddHandler _koreanSearchUserTimer.Tick, AddressOf KoreanSearchUserTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the timer and drops the reference; the next Start call creates a fresh one. Calling
    ''' this when no timer exists is a no-op.
    ''' </summary>
    Public Sub EndKoreanSearchUserTimer()
        Try
            If _koreanSearchUserTimer Is Nothing Then Return
            _koreanSearchUserTimer.Enabled = False
            _koreanSearchUserTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the timer before queuing the text-changed work, so each Start produces a single tick.
    ''' </summary>
    Private Sub KoreanSearchUserTimerElapsed()
        Try
            EndKoreanSearchUserTimer()
            BeginInvokeSearchBoxTextChanged()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when more than one screen is present. Maximized removes the border so the form
    ''' fills the whole screen; any other state restores a sizable border. On a single screen the
    ''' border style is left untouched.
    ''' </summary>
    Private Sub OnWindowStateChanged(nextWindowState As FormWindowState)
        Try
            'Special case for Multi Screen.
            'http://stackoverflow.com/questions/30015917/how-do-i-have-one-maximized-form-occupy-the-whole-screen-when-there-is-another-m
            If Not OM.Plugin.Func.HaveMultiScreen() Then Return
            Select Case nextWindowState
                Case FormWindowState.Maximized
                    FormBorderStyle = FormBorderStyle.None
                Case Else
                    FormBorderStyle = FormBorderStyle.Sizable
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fonts are assigned while layout is suspended, and ResumeLayout sits outside the Try so it
    ''' runs even if an assignment throws.
    ''' </summary>
    Private Sub ApplyFontToControls()
        Try
            Me.SuspendLayout()

            ' These three Font objects are shared by several controls below; the remaining labels
            ' get their own instances.
            Dim _fontMain As Drawing.Font = New Drawing.Font("Calibri", 10, FontStyle.Regular)
            Dim _fontUsername As Drawing.Font = New Drawing.Font("Calibri", 10, FontStyle.Regular)
            Dim _fontPersonalMsg As Drawing.Font = New Drawing.Font("Calibri", 9, FontStyle.Regular)

            lblCmpname.Font = New Drawing.Font("Calibri", 13, FontStyle.Regular)
            lblUsername.Font = New Drawing.Font("Calibri", 12, FontStyle.Bold)
            lblPersonalmsg.Font = _fontPersonalMsg
            txtPersonalmsg.Font = _fontMain
            lblSearch.Font = _fontMain
            txtSearch.Font = New Drawing.Font("Calibri", 11, FontStyle.Regular)
            lblStatus.Font = _fontPersonalMsg

            mnuOnline.Font = _fontPersonalMsg
            mnuIdle.Font = _fontPersonalMsg
            mnuSteppedOut.Font = _fontPersonalMsg
            mnuLunch.Font = _fontPersonalMsg
            mnuMeeting.Font = _fontPersonalMsg
            mnuBusy.Font = _fontPersonalMsg
            mnuSignoutStatus.Font = _fontPersonalMsg
            mnuPluginsDock.Font = _fontPersonalMsg

            mnuReceivedFiles.Font = _fontMain
            mnuSettingsT.Font = _fontMain
            mnuViewLog.Font = _fontMain
            mnuHideWhenMinimized.Font = _fontMain
            mnuStatusT.Font = _fontMain
            mnuMyProfile.Font = _fontMain
            mnuOpen.Font = _fontMain
            mnuLoadAtWindowsStartup.Font = _fontMain
            mnuSignout.Font = _fontMain
            mnuExit.Font = _fontMain

            ' False makes these labels draw text with TextRenderer (GDI) rather than GDI+
            ' Graphics.
            lblCmpname.UseCompatibleTextRendering = False
            lblUsername.UseCompatibleTextRendering = False
            lblPersonalmsg.UseCompatibleTextRendering = False
            lblSearch.UseCompatibleTextRendering = False
            lblStatus.UseCompatibleTextRendering = False
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Subscribes to completion of a roster file transfer; OnUsersFileCompleted unsubscribes itself
    ''' when it runs, so each transfer is handled once.
    ''' </summary>
    Public Sub AddUsersFileHandler(ByVal fTransfer As OM.File.FileTransfer)
        Try
            AddHandler fTransfer.FileCompleted, AddressOf Me.OnUsersFileCompleted
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the transferred roster as UTF-8 and deletes the file at once. An empty file, JSON that
    ''' gives Nothing, a Users list that is Nothing or empty, or any exception each make it request
    ''' the roster again with RequestRoster(False).
    ''' </summary>
    Private Sub OnUsersFileCompleted(ByVal fTransfer As OM.File.FileTransfer)
        Try
            ' The file-based flag is cleared before anything can fail, so the fallback request in
            ' any path runs with it already False.
            ExClient.Client().IsUsersAsFile = False
            RemoveHandler fTransfer.FileCompleted, AddressOf Me.OnUsersFileCompleted
            ' The path is rebuilt from the transfer's CreatedTime, so it must match the name used
            ' when the file was written.
            Dim _filePath As String = fTransfer.GetFullPath(fTransfer.CreatedTime)
            Dim _content As String
            _content = System.IO.File.ReadAllText(_filePath, System.Text.Encoding.UTF8)
            ' The file is removed before parsing, so an unusable payload is not left on disk.
            System.IO.File.Delete(_filePath)
            If String.IsNullOrEmpty(_content) Then
                ExClient.Client().RequestRoster(False)
                Return
            Else
                Dim _rosterResponse As RosterUsersFileResponse = JsonConvert.DeserializeObject(Of RosterUsersFileResponse)(_content)
                If _rosterResponse Is Nothing OrElse _rosterResponse.Users Is Nothing OrElse _rosterResponse.Users.Count = 0 Then
                    ExClient.Client().RequestRoster(False)
                    Return
                End If
                Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(
                Sub()

                End Sub))
            End If
        Catch ex As Exception
            LogData(ex)
            ' Also covers failures in reading or deleting the file, not only in JSON parsing.
            ExClient.Client().RequestRoster(False)
        End Try
    End Sub

#End Region

End Class
