' Applies the active Template's colors, fonts and dark or light image sets to the main form's
' controls, and implements several IPluginHost members that let plugins drive the search box. Most
' visual methods branch on Template.IS_DARK_THEME and pick matching resources, so
' SetTemplateColor, SetSearchBGColor and the MouseLeave helpers must agree on which image belongs
' to which theme. Search input flows through txtSearch: AssignAndDoSearch fills it and simulates
' Enter, while the Korean timer defers a text-changed pass by 200 ms. A roster delivered as a file
' is read, deleted and passed to ExClient.Client.sendRoster on the UI thread, and
' RequestRoster(False) is the fallback whenever that file can't be used.
Imports OM.Common.Controllers.Abstracts.OMDB
Imports OM.Common.DB.Models.OMDB
Imports OM.User
Imports OM.Client
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.Common.Database
Imports System.Windows.Interop
Imports OM.ChatCommands
Imports System.Data.Entity
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.IO
Imports OM.RD
Imports OM.File
Imports OM.Common
Imports BELREDOR.RDPro

Partial Public Class frmMain
    Inherits PrivoRio.frmResize
    Implements OM.Plugin.IPluginHost


#Region "Template Settings"
    ''' <summary>
    ''' Repaints the themed controls from the current Template values, so it must be called again
    ''' after the template changes. Layout is suspended around the many color assignments so they
    ''' are applied as one batch. ResumeLayout and Refresh run after the Try block, so they still
    ''' run if an assignment throws, and any colors set before the failure remain applied.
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
            ' lblArrow carries two extra color properties besides BackColor, and all three get the
            ' same header color so none of them keeps the previous theme's value.
            lblArrow.OpacityColor = Template.USER_NAME_BG_COLOR
            lblArrow.OrgBackColor = Template.USER_NAME_BG_COLOR
            lblPersonalMsgBottom.BackColor = Template.LINE_SEP_COLOR

            If (Template.IS_DARK_THEME) Then
                picSearchL.Image = My.Resources.search_left_new_dark
                picSearchR.Image = My.Resources.search_right_new_dark
                lblMin.Image = My.Resources.min2
                ' The maximize button's image follows the current window state: a maximized form
                ' shows the restore icon and any other state shows the maximize icon.
                If (Me.WindowState = FormWindowState.Maximized) Then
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
                If (Me.WindowState = FormWindowState.Maximized) Then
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

            ' ToggleArrowColor receives True unless lblArrow.Tag equals "LeftArrow". If Tag is
            ' Nothing, Equals throws, and the Catch only logs it; by then every color above has
            ' already been applied.
            ToggleArrowColor(Not lblArrow.Tag.Equals("LeftArrow"))

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.ResumeLayout()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Returns the same maximize image that SetTemplateColor picks for a non-maximized form: max2
    ''' for dark, max3 for light.
    ''' </summary>
    Private Function GetMaxImg() As Image
        If (Template.IS_DARK_THEME) Then
            Return My.Resources.max2
        End If
        Return My.Resources.max3
    End Function

    ''' <summary>
    ''' Returns the restore image matching the theme, paired the same way as the maximized case in
    ''' SetTemplateColor.
    ''' </summary>
    Private Function GetRestoreImg() As Image
        If (Template.IS_DARK_THEME) Then
            Return My.Resources.restore2
        End If
        Return My.Resources.restore3
    End Function

#End Region

#Region "Search Box Change"
    ''' <summary>
    ''' When the search box is focused, the border takes the active color and the early Return skips
    ''' the unfocused branch. In the light theme, the focused and unfocused side images are the same
    ''' resources, so only the border color shows focus there.
    ''' </summary>
    Private Sub SetSearchBGColor()
        Try
            If (Me.txtSearch.Focused) Then
                Me.pnlSearchBorder.BackColor = Template.PLUGIN_SEARCH_BOX_ACTIVE_BORDER_COLOR
                If (Template.IS_DARK_THEME) Then
                    picSearchL.Image = My.Resources.search_left_new_active_dark
                    picSearchR.Image = My.Resources.search_right_new_active_dark
                    Return
                Else
                    picSearchL.Image = My.Resources.search_left_new3
                    picSearchR.Image = My.Resources.search_right_new3
                    Return
                End If
            End If
            Me.pnlSearchBorder.BackColor = Template.SEARCH_BOX_COLOR
            If Template.IS_DARK_THEME Then
                picSearchL.Image = My.Resources.search_left_new_dark
                picSearchR.Image = My.Resources.search_right_new_dark
            Else
                picSearchL.Image = My.Resources.search_left_new3
                picSearchR.Image = My.Resources.search_right_new3
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try


    End Sub
#End Region

#Region "Text Box Cursor Move"
    ''' <summary>
    ''' Collapses any selection to a caret after the last character; for example, text "abc" gives
    ''' SelectionStart 3 and SelectionLength 0.
    ''' </summary>
    Public Sub MoveCursorToEnd() Implements OM.Plugin.IPluginHost.MoveCursorToEnd
        Try
            txtSearch.SelectionStart = txtSearch.Text.Length
            txtSearch.SelectionLength = 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Change Arrow Image On MouseHover In Plugin Expanding Collapsing"
    ''' <summary>
    ''' On hover, the arrow labels swap to blue images. lblPMArrow and lblImgstatus restore arrow2
    ''' in either theme. lblArrow and the double-arrow labels restore a theme-specific image through
    ''' their helper methods.
    ''' </summary>
    Private Sub lblPMArrow_MouseHover(sender As Object, e As EventArgs) Handles lblPMArrow.MouseHover
        Me.lblPMArrow.Image = My.Resources.arrow2s_blue
    End Sub

    Private Sub lblPMArrow_MouseLeave(sender As Object, e As EventArgs) Handles lblPMArrow.MouseLeave
        Me.lblPMArrow.Image = My.Resources.arrow2
    End Sub

    Private Sub lblImgstatus_MouseHover(sender As Object, e As EventArgs) Handles lblImgstatus.MouseHover
        Me.lblImgstatus.Image = My.Resources.arrow2s_blue
    End Sub

    Private Sub lblImgstatus_MouseLeave(sender As Object, e As EventArgs) Handles lblImgstatus.MouseLeave
        Me.lblImgstatus.Image = My.Resources.arrow2
    End Sub

    Private Sub lblArrow_MouseHover(sender As Object, e As EventArgs) Handles lblArrow.MouseHover
        Me.lblArrow.Image = My.Resources.leftmenu_blue
    End Sub

    Private Sub lblArrow_MouseLeave(sender As Object, e As EventArgs) Handles lblArrow.MouseLeave
        Me.SetArrowImage()
    End Sub

    ''' <summary>
    ''' Restores lblArrow's theme image after hover; leftmenu is the dark-theme image and
    ''' leftmenu_light the light one.
    ''' </summary>
    Private Sub SetArrowImage()
        If Template.IS_DARK_THEME Then
            Me.lblArrow.Image = My.Resources.leftmenu
        Else
            Me.lblArrow.Image = My.Resources.leftmenu_light
        End If
    End Sub

    ''' <summary>
    ''' Restores the expand image after hover. It is shared with the MouseLeave handler below so
    ''' both use the same theme rule.
    ''' </summary>
    Private Sub SetDoubleArrowExpandRightImage()
        If (Template.IS_DARK_THEME) Then
            Me.lblExpandRightPlugins.Image = My.Resources.double_arrow_right_13
        Else
            Me.lblExpandRightPlugins.Image = My.Resources.double_arrow_right_light
        End If
    End Sub

    Private Sub SetDoubleArrowCollapseRightImage()
        If (Template.IS_DARK_THEME) Then
            Me.lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_13
        Else
            Me.lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_light
        End If
    End Sub

    Private Sub lblCollapseRightPlugins_MouseHover(sender As Object, e As EventArgs) Handles lblCollapseRightPlugins.MouseHover
        Me.lblCollapseRightPlugins.Image = My.Resources.double_arrow_left_13_blue
    End Sub
    Private Sub lblCollapseRightPlugins_MouseLeave(sender As Object, e As EventArgs) Handles lblCollapseRightPlugins.MouseLeave
        SetDoubleArrowCollapseRightImage()
    End Sub
    Private Sub lblExpandRightPlugins_MouseHover(sender As Object, e As EventArgs) Handles lblExpandRightPlugins.MouseHover
        Me.lblExpandRightPlugins.Image = My.Resources.double_arrow_right_13_blue
    End Sub
    Private Sub lblExpandRightPlugins_MouseLeave(sender As Object, e As EventArgs) Handles lblExpandRightPlugins.MouseLeave
        SetDoubleArrowExpandRightImage()
    End Sub

#End Region

#Region "Click Event of PLugin Title"


    ''' <summary>
    ''' Forwards the title's current text to plugins through RaisePluginTitleClicked. Any exception
    ''' a subscriber raises is logged here instead of propagating into the click.
    ''' </summary>
    Private Sub lblPluginTitle_Click(sender As Object, e As EventArgs) Handles lblPluginTitle.Click
        Try
            OM.Plugin.PluginEventHandlers.RaisePluginTitleClicked(lblPluginTitle.Text)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Location Change of Searchfo"

    ''' <summary>
    ''' Calls SetMaxSize on every move of the form. Exceptions are logged, not rethrown, so dragging
    ''' the window never fails from this handler.
    ''' </summary>
    Private Sub frmMain_LocationChanged(sender As Object, e As System.EventArgs) Handles Me.LocationChanged
        Try
            SetMaxSize()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region
    Public Function IsValidAtCommand() As Boolean Implements OM.Plugin.IPluginHost.IsValidAtCommand
        Dim currentString As String
        If String.IsNullOrEmpty(txtSearch.Text.Trim()) Then
            Return False
        End If

        currentString = Strings.Left(txtSearch.Text, txtSearch.SelectionStart)

        Return StringHelper.IsValidEndWithAtCommand(currentString) OrElse StringHelper.IsValidAtCommand(currentString)
    End Function
#Region "Plugin Assign And Perform Search"
    ''' <summary>
    ''' Restores the main view first when DEFAULTVIEW is False, then fills the search box and runs
    ''' the KeyDown handler with Enter as if the user pressed it. Tag is "AS" only during that
    ''' simulated keypress, so code reading it then can tell this call from typing. If anything
    ''' throws before the Tag is reset, it stays "AS". The function has no Return, so it returns
    ''' Nothing.
    ''' </summary>
    Public Function AssignAndDoSearch(searchText As String) As Object Implements OM.Plugin.IPluginHost.AssignAndDoSearch
        Try
            If DEFAULTVIEW = False Then
                ShowMainformstate(True)
            End If

            txtSearch.Tag = "AS"
            Me.ShowSearch(searchText)
            txtSearch_KeyDown(txtSearch, New KeyEventArgs(System.Windows.Forms.Keys.Enter))
            txtSearch.Tag = String.Empty
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

#End Region


#Region "Language Chnaged"


    Private Sub frmMain_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        CheckKoreanLanguage()
    End Sub

    ''' <summary>
    ''' Keeps only the language part of the culture name: "ko-KR" splits to "ko" and sets
    ''' _isKoreanLanguage to True, while "en-US" gives "en" and sets it to False.
    ''' </summary>
    Private Sub CheckKoreanLanguage()
        Try
            Dim cultureName = InputLanguage.CurrentInputLanguage.Culture.ToString().Split("-"c)(0)
            _isKoreanLanguage = cultureName.Equals("ko")

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
#End Region

#Region "Korean Search user timer"
    ''' <summary>
    ''' Starts a one-shot 200 ms delay before handling search text. If a timer is already running,
    ''' the call returns without restarting it, so the first pending tick wins. A stopped timer left
    ''' over from before is replaced by a new instance.
    ''' </summary>
    Public Sub StartKoreanSearchUserTimer()
        Try
            If (_koreanSearchUserTimer IsNot Nothing) Then
                If (_koreanSearchUserTimer.Enabled) Then
                    Return
                End If
            End If
            _koreanSearchUserTimer = New System.Windows.Forms.Timer
            _koreanSearchUserTimer.Enabled = True
            _koreanSearchUserTimer.Interval = 200

            AddHandler _koreanSearchUserTimer.Tick,
                Sub(sender As System.Object, e As System.EventArgs)
                    KoreanSearchUserTimerElapsed()
                End Sub
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Stops the timer and drops the reference, so the next StartKoreanSearchUserTimer call creates
    ''' a fresh one. A second call finds Nothing and returns.
    ''' </summary>
    Public Sub EndKoreanSearchUserTimer()
        Try
            If (_koreanSearchUserTimer Is Nothing) Then
                Return
            End If
            _koreanSearchUserTimer.Enabled = False
            _koreanSearchUserTimer = Nothing

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the timer first makes each start produce exactly one tick. The text-changed
    ''' handling is then queued through BeginInvokeSearchBoxTextChanged instead of running inline.
    ''' </summary>
    Private Sub KoreanSearchUserTimerElapsed()
        Try
            EndKoreanSearchUserTimer()
            BeginInvokeSearchBoxTextChanged()
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub


#End Region
#Region "Windowstate Change event"
    ''' <summary>
    ''' Has an effect only on multi-screen setups. A maximized state removes the border, and every
    ''' other state restores a sizable border.
    ''' </summary>
    Private Sub OnWindowStateChanged(nextWindowState As FormWindowState)
        Try
            If OM.Plugin.Func.HaveMultiScreen() = False Then
                Return
            End If

            Select Case nextWindowState
                Case FormWindowState.Maximized
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None

                Case Else
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Apply Font to Controls"
    ''' <summary>
    ''' Status text and status menu items share one 9pt font, other tray menu items use 10pt, and
    ''' header labels get their own sizes. UseCompatibleTextRendering False makes those labels draw
    ''' with GDI TextRenderer instead of GDI+.
    ''' </summary>
    Private Sub ApplyFontToControls()
        Try
            Me.SuspendLayout()
            Dim font1 As New Font("Calibri", 10, FontStyle.Regular)
            Dim font2 As New Font("Calibri", 10, FontStyle.Regular)
            Dim fontStatus As New Font("Calibri", 9, FontStyle.Regular)

            lblCmpname.Font = New Font("Calibri", 13, FontStyle.Regular)
            lblUsername.Font = New Font("Calibri", 12, FontStyle.Bold)
            lblPersonalmsg.Font = fontStatus
            txtPersonalmsg.Font = font1
            lblSearch.Font = font1
            txtSearch.Font = New Font("Calibri", 11, FontStyle.Regular)
            lblStatus.Font = fontStatus


            mnuOnline.Font = fontStatus
            mnuIdle.Font = fontStatus
            mnuSteppedOut.Font = fontStatus
            mnuLunch.Font = fontStatus
            mnuMeeting.Font = fontStatus
            mnuBusy.Font = fontStatus
            mnuSignoutStatus.Font = fontStatus

            mnuPluginsDock.Font = fontStatus

            mnuReceivedFiles.Font = font1
            mnuSettingsT.Font = font1
            mnuViewLog.Font = font1
            mnuHideWhenMinimized.Font = font1
            mnuStatusT.Font = font1
            mnuMyProfile.Font = font1
            mnuOpen.Font = font1
            mnuLoadAtWindowsStartup.Font = font1
            mnuSignout.Font = font1
            mnuExit.Font = font1

            lblCmpname.UseCompatibleTextRendering = False
            lblUsername.UseCompatibleTextRendering = False
            lblPersonalmsg.UseCompatibleTextRendering = False
            lblSearch.UseCompatibleTextRendering = False
            lblStatus.UseCompatibleTextRendering = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

#End Region
#Region "File Transfer Handlers"

    ''' <summary>
    ''' Subscribes the completion handler. OnUsersFileCompleted removes it again, so each transfer
    ''' delivers at most one callback.
    ''' </summary>
    Public Sub AddUsersFileHandler(fTransfer As FileTransfer) Implements OM.Plugin.IPluginHost.AddUsersFileHandler
        Try
            AddHandler fTransfer.FileCompleted, AddressOf OnUsersFileCompleted
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears IsUsersAsFile and detaches itself first, then reads the file as UTF-8 and deletes it
    ''' before parsing, so the file is removed even when its JSON is invalid. An empty file, a null
    ''' result, a null or empty Users list, or any exception falls back to RequestRoster(False). A
    ''' usable list is handed to sendRoster with OnServerAt through BeginInvoke, so it runs on the
    ''' form's UI thread.
    ''' </summary>
    Private Sub OnUsersFileCompleted(fTransfer As FileTransfer)
        Try
            ExClient.Client.IsUsersAsFile = False
            RemoveHandler fTransfer.FileCompleted, AddressOf OnUsersFileCompleted
            Dim fullPath = fTransfer.GetFullPath(fTransfer.CreatedTime)
            Dim usersJson = System.IO.File.ReadAllText(fullPath, System.Text.Encoding.UTF8)
            System.IO.File.Delete(fullPath)
            If (String.IsNullOrEmpty(usersJson)) Then
                ExClient.Client.RequestRoster(False)
                Return
            End If
            Dim rosterResponse = JsonConvert.DeserializeObject(Of RosterUsersFileResponse)(usersJson)
            If (rosterResponse Is Nothing OrElse rosterResponse.Users Is Nothing OrElse rosterResponse.Users.Count = 0) Then
                ExClient.Client.RequestRoster(False)
                Return
            End If

            Me.BeginInvoke(New MethodInvoker(Sub() ExClient.Client.sendRoster(rosterResponse.Users, rosterResponse.OnServerAt)))
        Catch ex As Exception
            Func.LogData(ex)
            ExClient.Client.RequestRoster(False)
        End Try


    End Sub
#End Region

End Class
