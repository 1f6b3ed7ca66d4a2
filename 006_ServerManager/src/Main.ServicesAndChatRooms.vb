' Drives the server manager window's left-hand views for Windows services and chat rooms, and
' updates the status strip labels for the server, chat connection and license. Each view rebuilds
' the shared lstView and writes a keyword into lstView.Tag, such as "SERVICE" or "CHATROOM". The
' double-click, selection, refresh and menu handlers all branch on that Tag, so a loader has to
' set it before those handlers run. Starting or stopping a service works on the selected row and
' then re-runs the selection handler, so the toolbar and menu buttons follow the new status.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.ServiceProcess
Imports System.Security.AccessControl
Imports System.Net.Http
Imports OM.OMLSDB
Imports OM.Plugin
Imports OM.Plugin.Model
Partial Public Class Main
    Inherits Form


    ''' <summary>
    ''' Keeps the full error text in the label's Tag and shows only a short red, underlined caption
    ''' with a hand cursor, which marks the label as clickable.
    ''' </summary>
    Private Sub SetSSLErrorStatus(ByVal err As String)
        lblSSLStatus.Text = "SSL Error"
        lblSSLStatus.ForeColor = Color.Red
        lblSSLStatus.Font = New Font(lblSSLStatus.Font.FontFamily, lblSSLStatus.Font.Size, FontStyle.Underline)
        lblSSLStatus.Cursor = Cursors.Hand
        lblSSLStatus.Tag = err
    End Sub

    ''' <summary>
    ''' Unlike SetCSStatus, this does not marshal to the UI thread, so callers must already be on
    ''' it; any failure is logged rather than raised.
    ''' </summary>
    Private Sub SetLSStatus(ByVal frm As Main, ByVal text As String)
        Try
            frm.tStrip.Items("ToolStripLSStatus").Text = "Server Status: " & text
            ' InStr here is a plain substring test, so "Error 5" turns the label red and "Running"
            ' keeps it black; "STOPPED" has no "Err" and stays black.
            If InStr(text, "Err") > 0 Then
                frm.tStrip.Items("ToolStripLSStatus").ForeColor = Color.Red
            Else
                frm.tStrip.Items("ToolStripLSStatus").ForeColor = Color.Black
            End If
        Catch ex As Exception
            Func.AppendFile("SetLSStatus", ex)
        End Try

    End Sub

    Private Sub SetCSStatus(ByVal frm As Main, ByVal text As String)
        ' When called from a worker thread, this re-enters itself through Invoke with the same two
        ' arguments, so the strip is only touched on the UI thread.
        If frm.InvokeRequired Then
            Dim d As New SetTextDelegate(AddressOf SetCSStatus)
            frm.Invoke(d, New Object() {frm, text})
        Else
            frm.tStrip.Items("ToolStripCSStatus").Text = "Chat Server Connection: " & text
            If InStr(text, "Err") > 0 Then
                frm.tStrip.Items("ToolStripCSStatus").ForeColor = Color.Red
            Else
                frm.tStrip.Items("ToolStripCSStatus").ForeColor = Color.Black
            End If
        End If

    End Sub

    ''' <summary>
    ''' Marshals to the UI thread like SetCSStatus, and logs any failure instead of raising it.
    ''' </summary>
    Private Sub SetLSLicenseKeyStatus(ByVal frm As Main, ByVal text As String)
        Try
            If frm.InvokeRequired Then
                Dim d As New SetTextDelegate(AddressOf SetLSLicenseKeyStatus)
                frm.Invoke(d, New Object() {frm, text})
            Else
                ' The license label and its separator start hidden, and the first call reveals
                ' them; ResetTBButtons later hides the separator only while this label is still
                ' hidden.
                If frm.tStrip.Items("ToolStripLSProStatus").Visible = False Then
                    frm.tStrip.Items("ToolStripLSProStatus").Visible = True
                End If
                If frm.tStrip.Items("ToolStripSeparator1").Visible = False Then
                    frm.tStrip.Items("ToolStripSeparator1").Visible = True
                End If
                frm.tStrip.Items("ToolStripLSProStatus").Text = text
                frm.tStrip.Items("ToolStripLSProStatus").ToolTipText = text
                ' Only text containing "Free Plan" is shown in black; any other license text is
                ' shown in red.
                If text.Contains("Free Plan") Then
                    frm.tStrip.Items("ToolStripLSProStatus").ForeColor = Color.Black
                Else
                    frm.tStrip.Items("ToolStripLSProStatus").ForeColor = Color.Red
                End If
            End If
        Catch ex As Exception
            Func.AppendFile("SetLSLicenseKeyStatus", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each row of m_services describes one service: column 0 is the Windows service name, 1 the
    ''' display name, 2 the description, 3 the ports and 4 the executable's file name. Passing False
    ''' rebuilds the list without forcing it visible, for callers working from another view.
    ''' </summary>
    Private Sub LoadServices(Optional ByVal visibleListView As Boolean = True)
        If (visibleListView AndAlso lstView.Visible = False) Then
            lstView.Visible = True
        End If
        Dim li As ListViewItem
        Dim svcController As ServiceController = Nothing
        Try
            Cursor.Current = Cursors.WaitCursor
            lstView.Items.Clear()
            lstView.Columns.Clear()
            lstView.Sorting = SortOrder.None
            lstView.Tag = "SERVICE"
            lstView.ContextMenuStrip = cmsServices
            lstView.Columns.Add("Service Name", 200, HorizontalAlignment.Left)
            lstView.Columns.Add("Status", 100, HorizontalAlignment.Left)
            lstView.Columns.Add("Port(s)", 150, HorizontalAlignment.Left)
            lstView.Columns.Add("Description", 260, HorizontalAlignment.Left)
            lstView.Sorting = SortOrder.Ascending
            ' UBound on the two-dimensional table returns the last index of its first dimension,
            ' so this loops once per service row.
            For x As Int32 = 0 To UBound(m_services)
                li = lstView.Items.Add(m_services(x, 1), "SERVICE")
                ' The list is sorted, so a row's position can differ from its table row; Tag keeps
                ' the table index that the start and stop handlers read back.
                li.Tag = x
                Try
                    svcController = New ServiceController(m_services(x, 0))
                    li.SubItems.Add(svcController.Status.ToString)
                    ' Any status other than Running, including StartPending or Paused, gets the
                    ' stopped icon, even though the status column still shows the real state.
                    If svcController.Status.ToString.ToUpperInvariant <> "RUNNING" Then
                        li.ImageKey = "SERVICE_S"
                    End If
                Catch ex As Exception
                    li.ImageKey = "SERVICE_S"
                    li.SubItems.Add("")
                End Try
                ' Subitems are added in column order (status, ports, description), so the status
                ' column is always SubItems(1).
                li.SubItems.Add(m_services(x, 3))
                li.SubItems.Add(m_services(x, 2))
                If Not svcController Is Nothing Then
                    svcController.Dispose()
                End If
                ' Clearing the variable means that if the next constructor throws, the controller
                ' disposed in this pass is not disposed again.
                svcController = Nothing
            Next
            ' Selecting the first sorted row raises ItemSelectionChanged, which sets Run and Stop
            ' from that row's status.
            lstView.Items(0).Selected = True
            DispCount()
        Catch ee As Exception
            MsgBox(ee.Message)
        End Try
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' The record count is shown only while the list is visible; otherwise the label is cleared.
    ''' </summary>
    Private Sub DispCount()
        Dim msg As String
        If lstView.Visible = True Then
            msg = lstView.Items.Count & " Records"
        Else
            msg = String.Empty
        End If
        ToolStripStatusLabel.Text = msg
    End Sub

    Private Sub ClearStatusText()
        ToolStripLSStatus.Text = ""
        ToolStripLSStatus.ForeColor = Color.Black
        ToolStripCSStatus.Text = ""
        ToolStripCSStatus.ForeColor = Color.Black
    End Sub

    Private Sub RefreshStatusText()
        Try
            ClearStatusText()
            ' STOPPED is the default text, and it stays unless UpdateStatus sets another.
            ToolStripLSStatus.Text = "Server Status: STOPPED!"
            ToolStripLSStatus.ForeColor = Color.Red
            ToolStripCSStatus.Text = ""
            ToolStripCSStatus.ForeColor = Color.Black
            UpdateStatus()
        Catch ex As Exception
            Func.AppendFile("RefreshStatusText", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Restarting reuses the toolbar handlers, so it acts on the selected service row: stop
    ''' uninstalls the service and run installs it again.
    ''' </summary>
    Private Sub RestartLSservice()
        tsbStop_Click(Nothing, Nothing)
        tsbRun_Click(Nothing, Nothing)
    End Sub

    Private Sub ResetTBButtons()
        tsbRun.Enabled = False
        tsbStop.Enabled = False
        tsbRun.Visible = False
        tsbStop.Visible = False
        ToolStripSeparator3.Visible = False
        ' Separator1 also divides the license label, so it stays visible while that label is
        ' shown.
        If ToolStripLSProStatus.Visible = False Then
            ToolStripSeparator1.Visible = False
        End If
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub lstView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstView.DoubleClick
        If lstView.SelectedItems.Count = 0 Then Exit Sub
        ' Only group, user, chat room and API views open an editor on double-click; the service
        ' and linked-server views ignore it.
        Select Case lstView.Tag
            Case "GROUP"
                mnuGroupEdit_Click(Nothing, Nothing)
            Case "USER"
                mnuUserEdit_Click(Nothing, Nothing)
            Case "CHATROOM"
                mnuEditChatRoom_Click(Nothing, Nothing)
            Case "API"
                mnuEditApi_Click(Nothing, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' The start and stop handlers call this with Nothing arguments, so it relies only on the
    ''' list's current state and never reads e.
    ''' </summary>
    Private Sub lstView_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lstView.ItemSelectionChanged
        Dim SelCount As Integer = lstView.SelectedItems.Count
        Dim IsActive As Boolean = (SelCount > 0)
        Select Case lstView.Tag
            Case "API"
                mnuAPIEdit.Enabled = IsActive
                mnuAPIDelete.Enabled = IsActive
                ' Editing works on one item, so selecting several leaves only Delete enabled.
                If SelCount > 1 Then
                    mnuAPIEdit.Enabled = False

                End If

            Case "CHATROOM"
                mnuChatRoomEdit.Enabled = IsActive
                mnuChatRoomDelete.Enabled = IsActive
                mnuChatRoomViewLog.Enabled = IsActive
                If SelCount > 1 Then
                    mnuChatRoomEdit.Enabled = False
                    mnuChatRoomViewLog.Enabled = False
                End If
            Case "GROUP"
                mnuGroupEdit.Enabled = IsActive
                mnuGroupDelete.Enabled = IsActive
            Case "USER"
                mnuUserEdit.Enabled = IsActive
                mnuUserDelete.Enabled = IsActive
                mnuUserLog.Enabled = IsActive
                If SelCount > 1 Then
                    mnuUserEdit.Enabled = False
                    mnuUserLog.Enabled = False
                End If
                ' With exactly one row selected that has the ADMIN icon, Delete is turned off so
                ' that account cannot be removed.
                If IsActive AndAlso SelCount = 1 AndAlso lstView.SelectedItems(0).ImageKey = "ADMIN" Then
                    mnuUserDelete.Enabled = False
                End If
            Case "LS"
                mnuLsEdit.Enabled = IsActive
                mnuLsDelete.Enabled = IsActive
            Case "SERVICE"
                If (IsActive) Then
                    ' Status text comes from the ServiceControllerStatus name, so "StartPending"
                    ' becomes "STARTPENDING". States not listed, such as StopPending, fall to Case
                    ' Else and turn off both buttons.
                    Select Case lstView.SelectedItems(0).SubItems(1).Text.ToUpperInvariant()
                        Case "RUNNING", "STARTPENDING"
                            tsbRun.Enabled = False
                            tsbStop.Enabled = True
                        Case "PAUSED"
                            tsbRun.Enabled = True
                            tsbStop.Enabled = True
                        Case "STOPPED", ""
                            tsbRun.Enabled = True
                            tsbStop.Enabled = False
                        Case Else
                            tsbRun.Enabled = False
                            tsbStop.Enabled = False
                    End Select
                Else
                    tsbRun.Enabled = False
                    tsbStop.Enabled = False
                    ' Properties is turned off here when nothing is selected, but no branch of
                    ' this handler turns it back on.
                    mnuServiceProperties.Enabled = False
                End If
                ' The context menu items copy the toolbar buttons, so both stay in step.
                mnuServiceStart.Enabled = tsbRun.Enabled
                mnuServiceStop.Enabled = tsbStop.Enabled
        End Select
    End Sub

    Private Sub btnLinkServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLinkServer.Click
        resetButtons()
        btnLinkServer.Image = My.Resources.configuration
        pnlServiceStatus.Visible = True
        lblBtnLinkServer.ForeColor = Color.White
        ResetTBButtons()
        LoadLS()

    End Sub

    ''' <summary>
    ''' Reloads the configuration and port numbers before the service list, so the Port(s) column
    ''' shows current values.
    ''' </summary>
    Private Sub btnServices_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnServices.Click
        Try
            resetButtons()
            ResetTBButtons()

            btnServices.Image = My.Resources.services
            lblBtnServices.ForeColor = Color.White()
            ConfigOpt.Reload()
            LoadServicePorNos()
            LoadServices()
            LoadUpdateNotification()
            ShowUpdatePurchaseLink()
            pnlServiceStatus.Visible = True
            pnlClientUpdate.Visible = True
            ' The manual client-update panel appears only when its Tag has been set to "cu".
            If Not String.IsNullOrEmpty(pnlClientManualUpdate.Tag) AndAlso pnlClientManualUpdate.Tag.Equals("cu") Then
                pnlClientManualUpdate.Visible = True
            End If

            tsbRun.Visible = True
            tsbStop.Visible = True
            ToolStripSeparator3.Visible = True
            If lstView.Visible = False Then
                lstView.Visible = True
            End If
            If pnlUsers.Visible = False Then
                pnlUsers.Visible = True
            End If
            If pnlServiceHeader.Visible = False Then
                pnlServiceHeader.Visible = True
                pnlServiceHeader.Dock = DockStyle.Top
            End If

            ' Separator3 is hidden again when no license label follows it, so the strip doesn't
            ' show two dividers next to each other.
            If ToolStripLSProStatus.Visible = False Then
                ToolStripSeparator3.Visible = False
                ToolStripSeparator1.Visible = True
            Else
                If ToolStripSeparator1.Visible = False Then
                    ToolStripSeparator1.Visible = True
                End If

            End If

        Catch ex As Exception
            ' Only the exception message is logged here, not the exception itself.
            Func.AppendFile("btnServices_Click", ex.Message)
        End Try
    End Sub

    Private Sub resetButtons()

        ' Controls.Add moves a control that another parent holds, so this brings the list and
        ' header back into pnlUsers before any view is built. The list goes back to its designer
        ' place (index 1), so it is docked after the header panels, not under them.
        pnlUsers.Controls.Add(lstView)
        pnlUsers.Controls.SetChildIndex(lstView, 1)
        pnlUsers.Controls.Add(pnlServiceHeader)

        ' Every navigation button goes back to its inactive image and light label colour, and the
        ' click handler that called this then highlights its own button.
        btnAPI.Image = My.Resources.API_B
        btnChatRoom.Image = My.Resources.hash
        btnUsers.Image = My.Resources.user_g
        btnGroups.Image = My.Resources.groups_g
        btnServices.Image = My.Resources.services_g
        btnLinkServer.Image = My.Resources.configuration_g1

        Dim lightColor As Color = ColorTranslator.FromHtml("#EEE9E9")
        lblBtnServices.ForeColor = lightColor
        lblbtnChatroom.ForeColor = lightColor
        lblBtnUsers.ForeColor = lightColor
        lblBtnGroups.ForeColor = lightColor
        lblbtnAPI.ForeColor = lightColor
        lblBtnLinkServer.ForeColor = lightColor


        TabAPI.Visible = False
        ' Single selection is the default for every view; the chat room view turns multi-select on
        ' again after this call.
        lstView.MultiSelect = False
        ToolStripStatusLabel.Text = String.Empty
        pnlRange.Visible = False

        If pnlLS.Visible Then
            pnlLS.Visible = False
        End If
        If pnlSearchUsers.Visible Then
            pnlSearchUsers.Visible = False
        End If
        If pnlServiceStatus.Visible Then
            pnlServiceStatus.Visible = False
        End If
        If pnlClientUpdate.Visible Then
            pnlClientUpdate.Visible = False
        End If
        If pnlClientManualUpdate.Visible Then
            pnlClientManualUpdate.Visible = False
        End If
        If pnlServiceHeader.Visible Then
            pnlServiceHeader.Visible = False
        End If
        ' Extension and plugin controls are disposed before their panels are hidden, so the next
        ' visit builds them again.
        If pnlExtension.Visible Then
            DisposeExtensionControls()
            pnlExtension.Visible = False
        End If
        If pnlPluginlist.Visible Then
            DisposePluginListControls()
            pnlPluginlist.Visible = False
        End If
        If pnlUsers.Visible Then
            pnlUsers.Visible = False
        End If
    End Sub

    Private Sub tsbRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbRefresh.Click
        ' Chat room and API views are not reloaded here, but the status text is refreshed for
        ' every view.
        Select Case lstView.Tag
            Case "SERVICE"
                LoadServices()
            Case "GROUP"
                LoadGroups()
            Case "USER"
                LoadUsers()
            Case "LS"
                LoadLS()
        End Select
        RefreshStatusText()
    End Sub

    Private Sub mnuServiceStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuServiceStart.Click
        ' From another view, the list is rebuilt without being shown, and LoadServices then
        ' selects its first sorted row, so that row's service is the one started.
        If lstView.Tag <> "SERVICE" Then LoadServices(False)
        If Not HaveSelectedItems() Then Exit Sub
        Dim IsInstalled As Boolean = False
        Me.Cursor = Cursors.WaitCursor
        Dim nRow As Integer = CType(lstView.SelectedItems(0).Tag, Integer)
        ' The executable is expected next to this program, for example the application folder plus
        ' "\" plus the file name in column 4.
        Dim svcApp As String = (System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\" & m_services(nRow, 4))
        Try
            If Not File.Exists(svcApp) Then
                Throw New Exception("This application is not properly installed!" & vbNewLine & vbNewLine & "The following file is missing:" & vbNewLine & svcApp & vbNewLine & vbNewLine & "Please reinstall!")
            End If
            ' If the license check fails, Exit Try skips the install and IsInstalled stays False,
            ' so the status text is not refreshed below.
            If Not CheckVersionLicense() Then Exit Try
            IsInstalled = True
            ' The path is wrapped in quotes so a folder with spaces is passed as a single
            ' argument.
            If Service.InstallService(m_services(nRow, 0), m_services(nRow, 1), m_services(nRow, 2), String.Format("""{0}""", svcApp)) Then
                lstView.SelectedItems(0).SubItems(1).Text = "Running"
                lstView.SelectedItems(0).ImageKey = "SERVICE"
            End If
        Catch ex As Exception
            ' Any failure, including a missing executable, uninstalls the service and blanks its
            ' row, so the list matches the removed service.
            Service.UninstallService(m_services(nRow, 0))
            lstView.SelectedItems(0).SubItems(1).Text = ""
            lstView.SelectedItems(0).ImageKey = "SERVICE_S"
            Dim errMsg As String = (ex.Message)
            If errMsg.Contains("Unable to start this service") Then
                errMsg &= vbNewLine & "For permission related issues, Try running ServerManager.exe by right click > Run as Administrator."
            End If
            MsgBox(errMsg, MsgBoxStyle.Critical)
        End Try
        ' Re-running the selection logic with the new status text updates Run and Stop.
        lstView_ItemSelectionChanged(Nothing, Nothing)
        Me.Cursor = Cursors.Default
        If IsInstalled Then
            RefreshStatusText()
        End If
        ' Sets the refresh timer's interval to 10,000 ms, which is 10 seconds.
        _refreshTimer.Interval = 10000
    End Sub

    Private Sub mnuServiceStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuServiceStop.Click
        If lstView.Tag <> "SERVICE" Then LoadServices(False)
        If Not HaveSelectedItems() Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim nRow As Integer = CType(lstView.SelectedItems(0).Tag, Integer)
            ' Stopping is done by uninstalling the service; the blank status then lets the
            ' selection handler enable Run.
            Service.UninstallService(m_services(nRow, 0))
            lstView.SelectedItems(0).SubItems(1).Text = ""
            lstView.SelectedItems(0).ImageKey = "SERVICE_S"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        lstView_ItemSelectionChanged(Nothing, Nothing)
        Me.Cursor = Cursors.Default
        RefreshStatusText()
        _refreshTimer.Interval = 10000
    End Sub

    Private Sub tsbRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbRun.Click
        mnuServiceStart_Click(Nothing, Nothing)
    End Sub

    Private Sub tsbStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbStop.Click
        mnuServiceStop_Click(Nothing, Nothing)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        frmAbout.ShowDialog()
    End Sub

    Private Sub optLSPro_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        Process.Start("http://www.chat-vendor.example/corporate-chat.aspx")
    End Sub

    ''' <summary>
    ''' The edit, delete and log items stay disabled until the selection handler turns them on for a
    ''' chosen room.
    ''' </summary>
    Private Sub LoadChatRoom()

        Try
            Cursor.Current = Cursors.WaitCursor
            mnuChaRoomNew.Enabled = True
            mnuChatRoomEdit.Enabled = False
            mnuChatRoomDelete.Enabled = False
            mnuChatRoomViewLog.Enabled = False
            ResetTBButtons()
            ' Layout is suspended while rows are added, and ResumeLayout sits after the Try, so it
            ' runs even if loading fails.
            lstView.SuspendLayout()
            lstView.Items.Clear()
            lstView.Columns.Clear()
            lstView.Sorting = SortOrder.None
            lstView.Tag = "CHATROOM"
            lstView.ContextMenuStrip = cmsChatRoom
            lstView.Columns.Add("Chat Room Name", 200, HorizontalAlignment.Left)
            lstView.Columns.Add("Owner", 200, HorizontalAlignment.Left)
            lstView.Columns.Add("Members", 200, HorizontalAlignment.Left)

            Dim chatRooms As DTO.ChatRoom() = gLS.GetChatRoomListWithUserCount(COMPANY_ID)

            For Each aChatRoom In chatRooms
                Dim li As ListViewItem
                li = lstView.Items.Add(aChatRoom.RoomName, "CHATROOM")
                ' The room ID in Tag is what the edit, delete and log handlers read back.
                li.Tag = aChatRoom.ChatRoomID
                li.SubItems.Add(aChatRoom.OwnerName)
                li.SubItems.Add(aChatRoom.UserCount)
            Next
            DispCount()
            Cursor.Current = Cursors.Default
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MsgBox(ex.Message)
        End Try
        lstView.ResumeLayout()
    End Sub

    Private Sub mnuChatRoomViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChatRoomViewLog.Click
        If Not HaveSelectedItems() Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        ' The log window opens with the selected room's ID as a Long and is shown without a modal
        ' loop, so several logs can be open at once.
        Dim cfrm = New CentralLog(CLng(lstView.SelectedItems(0).Tag), True)
        With cfrm
            .TopLevel = True
            .Dock = DockStyle.Fill
            .StartPosition = FormStartPosition.CenterScreen
            .FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            .Show()
        End With
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnChatRoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChatRoom.Click
        resetButtons()
        ' Multi-select is turned back on after resetButtons turned it off, so several rooms can be
        ' deleted in one pass.
        lstView.MultiSelect = True
        btnChatRoom.Image = My.Resources.hash_w
        lblbtnChatroom.ForeColor = Color.White()
        If lstView.Visible = False Then
            lstView.Visible = True
        End If
        If pnlUsers.Visible = False Then
            pnlUsers.Visible = True
        End If
        LoadChatRoom()
    End Sub

    Private Sub mnuNewChaRoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChaRoomNew.Click
        Dim frm = New frmChatRoom
        Try
            Me.Cursor = Cursors.WaitCursor
            With frm
                ' A Tag of 0 opens the dialog for a new room, where the edit handler passes an
                ' existing room ID.
                .Tag = 0
                .Text = "Add New Chat Room"
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    Dim li As ListViewItem
                    li = lstView.Items.Add(.txtCusGroup.Text, "CHATROOM")
                    ' After OK, the dialog's Tag becomes the new row's ID; the owner is the saved
                    ' room's.
                    li.Tag = .Tag
                    li.SubItems.Add(gLS.GetChatRoomByRoomID(.Tag).OwnerName)
                    li.SubItems.Add(.CHAT_ROOM_USER_COUNT)
                    DispCount()
                End If
            End With
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Me.Cursor = Cursors.Default
        ' The dialog is disposed after the Try block, so it is released whether it was cancelled,
        ' saved or failed.
        frm.Dispose()
        frm = Nothing
    End Sub

    Private Sub mnuEditChatRoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChatRoomEdit.Click
        If Not HaveSelectedItems() Then Exit Sub

        Dim frm As New frmChatRoom
        Try
            Me.Cursor = Cursors.WaitCursor
            With frm
                .Tag = (lstView.SelectedItems(0).Tag)
                .Text = "Edit Chat Room"
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    With lstView.SelectedItems(0)
                        .Text = frm.txtCusGroup.Text
                        ' The owner cell is cleared only when the dialog reports no owner;
                        ' otherwise the owner shown in the list is left as it was.
                        If Not frm.OWNER_AVAILABLE Then
                            .SubItems(1).Text = String.Empty
                        End If
                        .SubItems(2).Text = frm.CHAT_ROOM_USER_COUNT

                    End With
                End If
            End With
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Me.Cursor = Cursors.Default
        frm.Dispose()
        frm = Nothing
    End Sub

    Private Sub mnuChatRoomDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChatRoomDelete.Click
        If lstView.Items.Count = 0 Then Exit Sub
        If lstView.SelectedItems.Count = 0 Then Exit Sub
        Try
            If MsgBox("Are you sure to delete this item(s) ?", vbYesNo, "ChatRoom") = vbYes Then
                Dim firstObjectConversationID As Long
                For Each li As ListViewItem In lstView.SelectedItems
                    ' Each selected row's Tag holds its room ID; the room is fetched before
                    ' deletion so its key and member list are still available afterwards.
                    Int32.TryParse(li.Tag, firstObjectConversationID)
                    Dim chartRoom = gLS.GetChatRoomByRoomID(firstObjectConversationID)
                    Dim JsonUserStr As New StringBuilder
                    If Not chartRoom.ChatRoomUserList Is Nothing Then
                        For Each user In chartRoom.ChatRoomUserList
                            ' Members are joined as user keys with a trailing comma, and that last
                            ' comma is removed below; keys a, b and c give "a,b,c".
                            JsonUserStr.AppendFormat("{0},", user.UserKey)
                        Next
                        If JsonUserStr.Length > 1 Then
                            JsonUserStr.Remove(JsonUserStr.Length - 1, 1)
                        End If
                    End If
                    ' The web API is told only after the room is deleted here, and only when the
                    ' room had members.
                    If gLS.DeleteChatRoomByRoomId(firstObjectConversationID, COMPANY_ID) Then
                        li.Remove()
                        DispCount()
                        'send the deleted chat room and its members to the web api
                        If JsonUserStr.Length > 0 Then
                            Call WebAPIClient.DeleteChatRoom(chartRoom.RoomKey, JsonUserStr.ToString())
                        End If
                    End If

                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "Group")
        End Try
    End Sub

    ''' <summary>
    ''' Switching to the chat room view first makes sure the new room is added to that list, and
    ''' PerformClick then runs the new-room handler.
    ''' </summary>
    Private Sub mnuFileNewChatroom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewChatroom.Click
        btnChatRoom_Click(Nothing, Nothing)
        mnuChaRoomNew.PerformClick()
    End Sub


End Class
