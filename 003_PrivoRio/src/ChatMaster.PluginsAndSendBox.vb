' Hosts plugin forms in a panel laid over the chat view, manages the slim scroll bars for the send
' box and that panel, routes content dropped on the send box, and maintains the send box
' watermark. ShowPlugin makes the panel visible and sizes it, then shows either a stacked,
' scrollable list of announcement forms or a single form docked to fill with no scroll bar. Hiding
' the panel through ShowPluginContainer(False) empties it and detaches its bar, so the next
' ShowPlugin rebuilds it from scratch. Dropped data is sorted by format into path text appended to
' txtSend, immediate sends, or a reply preview built by WaitFileWithCaptionAndSend. The watermark
' state is shared through txtSend.Tag = "W", and the close-tab menu handlers read CLOSECHAT_KEY,
' which is set outside these methods.
Imports OM
Imports OM.Common
Imports OM.User
Imports OM.Client
Imports OM.Packet
Imports OM.DragDrop
Imports OM.ChatCommands

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web.Script
Imports System.Linq

Imports OM.Plugin

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details



    ''' <summary>
    ''' The early return makes repeated calls no-ops, so the bar is created and the Disposed handler
    ''' is added once per instance.
    ''' </summary>
    Private Sub InitSendBoxSlimScrollBar()
        Try
            If _slimScrollSend IsNot Nothing Then Return
            _slimScrollSend = New OM.Common.SlimGridScrollBar
            _slimScrollSend.UseTheme = True
            _slimScrollSend.AutoHide = True
            _slimScrollSend.ThumbWidth = 8
            _slimScrollSend.AttachTextBox(txtSend)

            ' Detaching on Disposed stops the bar from tracking txtSend once this control is gone.
            AddHandler Me.Disposed, AddressOf DetachSendBoxSlimScrollBar

        Catch ex As Exception
            LogData("InitSendBoxSlimScrollBar", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs during disposal, so failures are logged rather than thrown; it does nothing if the bar
    ''' was never created.
    ''' </summary>
    Private Sub DetachSendBoxSlimScrollBar(sender As Object, e As EventArgs)
        Try
            If _slimScrollSend IsNot Nothing Then _slimScrollSend.Detach()
        Catch ex As Exception
            LogData("DetachSendBoxSlimScrollBar", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the send-box bar, this bar object is created once and reused. It is attached, themed
    ''' and synced on every call because DetachPluginContainerSlimBar detaches and hides it each
    ''' time a single plugin is shown.
    ''' </summary>
    Private Sub AttachPluginContainerSlimBar()
        Try
            If _slimScrollPlugin Is Nothing Then
                _slimScrollPlugin = New OM.Common.SlimGridScrollBar
                _slimScrollPlugin.UseTheme = True
                _slimScrollPlugin.AutoHide = True
                _slimScrollPlugin.ThumbWidth = 8

            End If

            _slimScrollPlugin.AttachPanel(pnlPluginContainer)
            _slimScrollPlugin.ApplyTheme()
            _slimScrollPlugin.SyncBar()
        Catch ex As Exception
            LogData("AttachPluginContainerSlimBar", ex)
        End Try
    End Sub

#Region "Private Sub shared declarations"

    ''' <summary>
    ''' Keeps the bar object after detaching and hiding it, so AttachPluginContainerSlimBar can
    ''' reattach it later; does nothing when the bar was never created.
    ''' </summary>
    Private Sub DetachPluginContainerSlimBar()
        Try
            If _slimScrollPlugin Is Nothing Then Return

            _slimScrollPlugin.Detach()
            _slimScrollPlugin.Visible = False

        Catch ex As Exception
            LogData("DetachPluginContainerSlimBar", ex)
        End Try
    End Sub

    ''' <summary>
    ''' With the default False, the panel is hidden, emptied and its bar detached. Visible is
    ''' written only when it actually changes.
    ''' </summary>
    Private Sub ShowPluginContainer(Optional val As Boolean = False)
        Try
            If pnlPluginContainer.Visible <> val Then
                pnlPluginContainer.Visible = val
            End If
            If Not val Then
                ClearPluginContainer()
                DetachPluginContainerSlimBar()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Controls.Clear removes the children without disposing them, so the same plugin and
    ''' announcement forms can be added again by ShowPlugin.
    ''' </summary>
    Private Sub ClearPluginContainer()
        Try
            pnlPluginContainer.Controls.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early while the panel is hidden unless alwaysSet is passed. Example: a control 500
    ''' px high in the default view gives Location (0,60) and Height 440, and in single-window view
    ''' (0,0) and Height 500. Width always matches this control.
    ''' </summary>
    Private Sub ResizePluginContainer(Optional alwaysSet As Boolean = False)
        Try
            If Not pnlPluginContainer.Visible AndAlso Not alwaysSet Then Return

            Dim y As Int16 = 60
            If IS_SINGLE_WINDOW_VIEW Then y = 0

            If _slimScrollPlugin IsNot Nothing Then
                _slimScrollPlugin.SyncBar()
            End If
            pnlPluginContainer.Location = New Point(0, y)
            pnlPluginContainer.Height = Height - y
            pnlPluginContainer.Width = Width
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shows the panel, puts it in front and forces its size, then resolves the plugin form for
    ''' xArg. A null form leaves the panel empty. isBlink suppresses the title-count update and the
    ''' activation call at the end.
    ''' </summary>
    Sub ShowPlugin(xArg As ExtendsChatArgs, Optional isBlink As Boolean = False)
        Try
            If Not pnlPluginContainer.Visible Then
                ShowPluginContainer(True)
                ' The panel is added to this control's Controls each time it goes from hidden to
                ' visible.
                Me.Controls.Add(pnlPluginContainer)
            End If

            pnlPluginContainer.BringToFront()

            ResizePluginContainer(True)

            ' CType throws if the returned object is not an OM.Plugin.Details; the Catch below
            ' logs it and the panel stays shown.
            Dim pluginform As OM.Plugin.Details = CType(BrowserHelper.GetPluginDetail(xArg), OM.Plugin.Details)
            If pluginform Is Nothing Then
                ClearPluginContainer()
                Return
            End If

            ' WinForms refuses to add a top-level form as a child control, so TopLevel must be
            ' cleared before the form goes into the panel.
            If pluginform.TopLevel Then pluginform.TopLevel = False

            ' In merged-announcement mode, the panel shows every announcement form that
            ' IsNewAnnouncement rejects, stacked in one scrolling list, instead of the requested
            ' form.
            If IsMergeAnnouncement(xArg) Then
                ClearPluginContainer()

                Dim myForms As New List(Of AnnouncementSortOrderDetails)
                Dim announcementForm As OM.Plugin.Details
                For Each key As String In AnnouncementForms.Keys
                    announcementForm = AnnouncementForms(key)
                    If Not IsNewAnnouncement(announcementForm) Then
                        myForms.Add(New AnnouncementSortOrderDetails With {.Key = key, .CreatedDate = announcementForm.CreatedDate})
                    End If
                Next
                ' Sorts the collected keys by CreatedDate, oldest first.
                myForms = (From c In myForms Order By c.CreatedDate Select c).ToList()
                For Each sortDetail In myForms
                    announcementForm = AnnouncementForms(sortDetail.Key)
                    If Not IsNewAnnouncement(announcementForm) Then
                        ' Docked controls are laid out from the back of the z-order. Because each
                        ' form is brought to the front as it is added, the oldest ends up docked
                        ' first at the top and the newest at the bottom. Each form is sized to its
                        ' BodyHeight.
                        announcementForm.Dock = DockStyle.Top
                        announcementForm.Height = announcementForm.BodyHeight
                        pnlPluginContainer.Controls.Add(announcementForm)
                        If Not announcementForm.Visible Then announcementForm.Visible = True
                        announcementForm.BringToFront()
                    End If
                Next
                ' The stacked heights can exceed the panel, so AutoScroll is turned on and the
                ' slim bar is attached to drive it.
                pnlPluginContainer.AutoScroll = True
                AttachPluginContainerSlimBar()
            Else

                ' If the panel already holds exactly this form, only Fill docking is restored; the
                ' clear, re-add and ShowBorder steps are skipped.
                If pnlPluginContainer.Controls.Count = 1 AndAlso pnlPluginContainer.Controls(0) Is pluginform Then
                    If pluginform.Dock <> DockStyle.Fill Then pluginform.Dock = DockStyle.Fill
                Else
                    ClearPluginContainer()

                    ' The cast requires the form to be a frmBorder; otherwise the exception is
                    ' logged and the panel remains cleared.
                    CType(pluginform, frmBorder).ShowBorder(DEFAULTVIEW, pluginform.Text)
                    pluginform.Dock = DockStyle.Fill
                    pnlPluginContainer.Controls.Add(pluginform)

                End If

                If Not pluginform.Visible Then pluginform.Visible = True

                ' A single Fill-docked form never overflows the panel, so scrolling is turned off
                ' and the slim bar is detached and hidden.
                pnlPluginContainer.AutoScroll = False

                DetachPluginContainerSlimBar()
            End If

            If Not isBlink Then
                ' When TitlebarChatCount has an entry for this key, ReplaceUser is called and the
                ' taskbar title is refreshed.
                If TitlebarChatCount.CheckUserExists(xArg.Key) Then
                    TitlebarChatCount.ReplaceUser(xArg.Key)
                    frmMain.ChangeTitleInTaskBar(True)
                End If

                pluginform.RaiseActivePluginForm(xArg.Key)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hides and re-shows the plugin with window redraw disabled. WM_SETREDRAW with wParam 0 stops
    ''' painting and 1 resumes it. Refresh is then needed because painting does not catch up by
    ''' itself. Redraw is only re-enabled if it was disabled, and errors there are swallowed so the
    ''' Finally block cannot throw.
    ''' </summary>
    Public Sub ReactivatePlugin(xArg As ExtendsChatArgs)
        Dim isEndRedraw As Boolean = False
        Try
            If IsHandleCreated Then
                SendMessage(Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
                isEndRedraw = True
            End If

            ' Hiding first empties the panel, so ShowPlugin always takes its rebuild path,
            ' including ShowBorder for a single form.
            ShowPluginContainer(False)
            ShowPlugin(xArg)
        Catch ex As Exception
            LogData(ex)
        Finally
            If isEndRedraw Then
                Try
                    SendMessage(Handle, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
                    Refresh()
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reapplies the panel size and re-docks Fill children after the host changes size. Layout is
    ''' suspended so all changes are applied in one pass by ResumeLayout(True).
    ''' </summary>
    Public Sub RelayoutActivePlugin()
        Try
            If Not pnlPluginContainer.Visible Then Return
            pnlPluginContainer.SuspendLayout()
            ResizePluginContainer(True)

            Dim c As Control
            For Each c In pnlPluginContainer.Controls
                If c.Dock = DockStyle.Fill Then
                    ' Setting Dock to None and back to Fill forces the control to recompute its
                    ' bounds against the resized panel.
                    c.Dock = DockStyle.None
                    c.Dock = DockStyle.Fill
                End If
            Next

            pnlPluginContainer.ResumeLayout(True)
            pnlPluginContainer.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the plugin form whether its tab may close. If no form is found or the lookup fails, it
    ''' returns True, so closing is never blocked by an error.
    ''' </summary>
    Private Function CanClosePlugin(xArg As ExtendsChatArgs) As Boolean
        Try
            Dim pluginform As OM.Plugin.Details = CType(BrowserHelper.GetPluginDetail(xArg), OM.Plugin.Details)
            If pluginform IsNot Nothing Then Return pluginform.CanCloseTab(True)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    Public Sub ClosePlugin(xArg As ExtendsChatArgs)
        Try
            Dim pluginform As OM.Plugin.Details = CType(BrowserHelper.GetPluginDetail(xArg), OM.Plugin.Details)
            If pluginform IsNot Nothing Then
                pluginform.Close()
                pluginform.Dispose()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Bound to MouseDown despite the handler's name, so the smiley picker opens on press rather
    ''' than on click.
    ''' </summary>
    Private Sub picSmiley_MouseClick(sender As Object, e As MouseEventArgs) Handles picSmiley.MouseDown
        ShowSmiley(False, "", "", 0, 0, False)
    End Sub


    Private Sub mnuViewPhoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewPhoto.Click

        Try
            ' The file path is kept in the menu item's Tag; an empty or unset Tag does nothing.
            If Not String.IsNullOrEmpty(CStr(mnuViewPhoto.Tag)) Then
                Call HtmlHelper.OpenFile(mnuViewPhoto.Tag)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuCloseTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseTab.Click
        Try
            Dim xArg As ExtendsChatArgs
            ' CLOSECHAT_KEY names the tab chosen elsewhere; it is cleared afterwards so a later
            ' menu action cannot reuse it.
            xArg = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
            Call CloseChat(xArg, False)
            CLOSECHAT_KEY = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuCloseOtherTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseOtherTab.Click
        Dim xArg As ExtendsChatArgs
        Try
            ' Closes every chat whose key differs from CLOSECHAT_KEY, leaving only the chosen tab
            ' open.
            For Each c As BrowserChat In BrowserChatCollection.GetChats()
                If CLOSECHAT_KEY <> c.Key Then
                    xArg = ICHAT_TABS.GetExtendsArg(c.Key)
                    Call CloseChat(xArg, False)
                End If
            Next
            CLOSECHAT_KEY = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles multi-file drops and is posted through BeginInvoke. Admin-only chat rooms reject the
    ''' drop. Folders, and files when FILE_BLOCK is set, are appended to txtSend as CRLF-separated
    ''' paths; other files are sent one by one.
    ''' </summary>
    Private Sub SendDropFiles(theFiles As String())
        Try
            Dim dirText As New StringBuilder()
            Dim fileText As New StringBuilder()
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg.IsChatRoom AndAlso ChatRoom.ValidateAdminOnlyChat(xArg) Then Return

            If FILE_BLOCK Then DisableDragControls(xArg, True)
            For Each f As String In theFiles
                If IO.Directory.Exists(f) Then
                    dirText.Append(CopyLocalPath(f)).Append(vbCrLf)
                ElseIf FILE_BLOCK Then
                    fileText.Append(CopyLocalPath(f)).Append(vbCrLf)
                Else
                    SendDropFile(f, "", Nothing)

                End If
            Next

            If dirText.Length > 0 Then
                ' Each entry was followed by vbCrLf, so the last two characters are removed.
                ' Example: "C:\A\r\nC:\B\r\n" becomes "C:\A\r\nC:\B".
                dirText.Remove(dirText.Length - 2, 2)
                txtSend.Text += dirText.ToString()
            End If
            If fileText.Length > 0 Then
                ' Adds a line break between the folder block and the file block only when both
                ' exist.
                If dirText.Length > 0 Then txtSend.Text += vbCrLf
                fileText.Remove(fileText.Length - 2, 2)
                txtSend.Text += fileText.ToString()
            End If

            If dirText.Length > 0 OrElse fileText.Length > 0 Then txtSend.SelectionStart = txtSend.TextLength

        Catch ex As Exception
            LogData("SendDropFiles", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fallback for drops that match none of the known formats. It reads up to 512 bytes of the
    ''' FileGroupDescriptor stream and collects characters from offset 76 up to the first zero byte.
    ''' It then writes each FileContents stream to TEMP_PATH under the matching name from
    ''' FileGroupDescriptorW and sends it.
    ''' </summary>
    Private Sub SendOutlookFile(e As DragEventArgs)
        Try
            Dim dragDropData As New OM.DragDrop.OutlookDataObject(e.Data)
            If dragDropData Is Nothing Then Return

            Dim fileList As String()
            Dim theStream As IO.Stream = CType(e.Data.GetData("FileGroupDescriptor"), IO.Stream)
            If theStream Is Nothing Then Return

            Dim fileGroupDescriptor(511) As Byte
            theStream.Read(fileGroupDescriptor, 0, 512)
            Dim fileName As New StringBuilder("")
            Dim i As Integer = 76
            Do While fileGroupDescriptor(i) <> 0
                fileName.Append(Convert.ToChar(fileGroupDescriptor(i)))
                i += 1
            Loop
            theStream.Close()

            fileList = CType(dragDropData.GetData("FileGroupDescriptorW"), String())
            Dim dataStreams As IO.MemoryStream() = CType(dragDropData.GetData("FileContents"), IO.MemoryStream())
            ' Names and content streams are paired by index, so name i is written from stream i.
            For fileIndex As Integer = 0 To fileList.Length - 1
                Dim outputStream As IO.MemoryStream = dataStreams(fileIndex)
                Dim outputName As String = IO.Path.GetFileName(fileList(fileIndex).ToString())
                Dim fs As IO.FileStream = IO.File.Create(TEMP_PATH & "\" & outputName)
                outputStream.WriteTo(fs)
                fs.Close()
                If Not outputName.Equals("") Then SendDropFile(TEMP_PATH & "\" & outputName, "", Nothing)
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Formats are checked in a fixed order and the first match wins: file list, HTML, virtual
    ''' files, plain text, then the fallback. A drop carrying several formats is handled only by the
    ''' earliest one.
    ''' </summary>
    Private Sub txtSend_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtSend.DragDrop
        Try
            ActiveChatHelper.ClearActiveKey()

            LogData("DROP-DIAG drop on message box key=" & _sendKey.Bare & " " & DescribeDrag(e.Data))

            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim filelist As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
                DisableDragControls(GetExtendsArg(), True)
                ' Several files are handed to SendDropFiles through BeginInvoke so the drop event
                ' returns first. The array is wrapped in an Object array so it arrives as one
                ' argument instead of being spread over the parameter list.
                If filelist.Count > 1 Then
                    BeginInvoke(New Action(Of String())(AddressOf SendDropFiles), New Object() {filelist})
                Else
                    Dim s As String = filelist(0)
                    ' A single folder, or any single file while FILE_BLOCK is set, is inserted as
                    ' path text with the caret moved to the end; otherwise the file becomes a
                    ' reply preview.
                    If IO.Directory.Exists(s) OrElse FILE_BLOCK Then
                        txtSend.Text += CopyLocalPath(s)
                        txtSend.SelectionStart = txtSend.TextLength
                    Else

                        WaitFileWithCaptionAndSend(s)
                        ' Injects a left button down and up through mouse_event right after the
                        ' preview is shown.
                        mouse_event(CUInt(MOUSEEVENTF_LEFTDOWN Or MOUSEEVENTF_LEFTUP), CUInt(e.X), CUInt(e.Y), 0, 0)
                    End If
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                Dim HTML_Content As String = CType(e.Data.GetData(DataFormats.Html, True), String)
                ' The HTML clipboard format carries a text header before the markup, so the
                ' content is cut from the "<html>" tag. Nothing happens unless the tag is found
                ' past the start (index greater than 0).
                Dim iStartContent As Integer = HTML_Content.ToString().IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)

                If iStartContent > 0 Then
                    FILEDRAG_PATH = DD_GetHtmlImages(HTML_Content.ToString().Substring(iStartContent))

                    ' When DD_GetHtmlImages yields no path, the drop effect is set to None;
                    ' otherwise the path is shown as a reply preview.
                    If Not FILEDRAG_PATH.Equals("") Then
                        WaitFileWithCaptionAndSend(FILEDRAG_PATH)
                    Else
                        e.Effect = DragDropEffects.None
                    End If
                End If
            ElseIf e.Data.GetDataPresent("FileGroupDescriptor") Then
                ' Each virtual file is written to TEMP_PATH under its own file name, paired by
                ' index with its content stream, and then previewed.
                Dim f As New OutlookDataObject(e.Data)
                Dim filenames As String() = CType(f.GetData("FileGroupDescriptor"), String())
                Dim filestream As System.IO.MemoryStream() = CType(f.GetData("FileContents"), System.IO.MemoryStream())

                For fileindex As Integer = 0 To filenames.Length - 1
                    Dim filename As String = IO.Path.GetFileName(filenames(fileindex))
                    Dim md As System.IO.MemoryStream = filestream(fileindex)

                    Dim fs As System.IO.FileStream = System.IO.File.Create(TEMP_PATH & "\" & filename)
                    md.WriteTo(fs)
                    fs.Close()
                    If Not filename.Equals("") Then WaitFileWithCaptionAndSend(TEMP_PATH & "\" & filename)
                Next
            ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) Then
                ' Plain text is passed to DropStringMessage together with the active chat's
                ' arguments.
                DropStringMessage(GetExtendsArg(), CStr(e.Data.GetData(DataFormats.StringFormat)))

            Else
                SendOutlookFile(e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the whole response into memory, with a 30-second timeout, and decodes it as an
    ''' image. On any failure it logs the error and returns Nothing. The MemoryStream is left open
    ''' because Image.FromStream needs its stream for the image's lifetime.
    ''' </summary>
    Public Function DownloadImage(imageUrl As String) As Image
        Dim wc As Net.HttpWebRequest
        Dim img As Image = Nothing
        Try

            wc = CType(Net.WebRequest.Create(imageUrl), Net.HttpWebRequest)
            wc.AllowWriteStreamBuffering = True
            wc.Timeout = 30000
            wc.ServicePoint.ConnectionLeaseTimeout = 5000
            wc.ServicePoint.MaxIdleTime = 5000
            Using resp As Net.WebResponse = wc.GetResponse()
                Using respStream As IO.Stream = resp.GetResponseStream()
                    Dim ms As New IO.MemoryStream()
                    respStream.CopyTo(ms)
                    ms.Position = 0
                    img = Image.FromStream(ms)
                End Using
            End Using
            ' Closes the connection group so the pooled connection is not kept; this step is
            ' skipped if an exception occurs earlier.
            wc.ServicePoint.CloseConnectionGroup(wc.ConnectionGroupName)
            wc = Nothing

        Catch ex As Exception
            LogData(ex)
        End Try
        Return img
    End Function

    ''' <summary>
    ''' Shows the file as a reply preview in the send area, focuses the reply control, restores the
    ''' watermark if the box is empty, and marks the active chat with isFiledrop.
    ''' </summary>
    Private Sub WaitFileWithCaptionAndSend(fullName As String, Optional replyMessageID As String = "101", Optional displayName As String = "", Optional messageDate As Date = #1/1/1900#)
        Try
            ' An empty display name defaults to the current client's name, and an empty reply id
            ' defaults to "101".
            If String.IsNullOrEmpty(displayName) Then displayName = ExClient.Client().Displayname

            ' The #1/1/1900# default marks "no date", so any year up to 1900 is replaced with the
            ' current time.
            If messageDate.Year <= 1900 Then messageDate = Now()
            If String.IsNullOrEmpty(replyMessageID) Then replyMessageID = "101"
            ShowReplyMessage(replyMessageID, displayName, fullName, UTCFormatDate5(messageDate), True, False, "", "", False, False, False, "")

            _replyControl.Focus()

            SetWaterMarkText()
            GetExtendsArg().isFiledrop = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Virtual files and file lists are offered as Copy. HTML is accepted as Move only while
    ''' isfiledrop is set and is otherwise refused; any other data is offered as Move.
    ''' </summary>
    Private Sub txtSend_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtSend.DragOver
        Try
            ActiveChatHelper.ClearActiveKey()

            If e.Data.GetDataPresent("FileGroupDescriptor") Then
                e.Effect = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                If Not isfiledrop Then
                    e.Effect = DragDropEffects.None
                Else
                    e.Effect = DragDropEffects.Move
                End If
            Else
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Watermark Code Text and Emoticon"

    ''' <summary>
    ''' Shows the placeholder only when the box is empty. Tag "W" records the watermark state, which
    ''' ClearWaterMarkText and the mouse-move handler check.
    ''' </summary>
    Private Sub SetWaterMarkText()
        Try
            If String.IsNullOrEmpty(txtSend.Text) Then
                txtSend.Text = _waterMarkText
                txtSend.ForeColor = Color.Gray
                txtSend.Tag = "W"
                SetSendFocus(False)
                txtSend.SelectionLength = 0
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always restores the normal text colour and clears the Tag, but empties the text only when it
    ''' is exactly the watermark.
    ''' </summary>
    Private Sub ClearWaterText()
        Try
            SetSendBoxForeColor()
            If txtSend.TextLength > 0 AndAlso txtSend.Text = _waterMarkText Then
                txtSend.Text = String.Empty
            End If
            txtSend.Tag = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles typing that has started on top of the watermark. Example: with the watermark still
    ''' present and "Hi" typed after it, the watermark is removed, leaving "Hi" with the caret at
    ''' the end.
    ''' </summary>
    Private Sub ClearWaterMarkText()
        Try
            If txtSend.Tag = "W" AndAlso txtSend.TextLength > 0 AndAlso txtSend.Text <> _waterMarkText Then

                txtSend.Text = txtSend.Text.Replace(_waterMarkText, "")
                txtSend.SelectionStart = txtSend.Text.Length
                SetSendBoxForeColor()
                txtSend.Tag = String.Empty
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' While the mouse is held down over the watermark, a left-button drag keeps collapsing the
    ''' selection to 0,0, so the placeholder cannot be selected.
    ''' </summary>
    Private Sub txtSend_MouseMove(sender As Object, e As MouseEventArgs) Handles txtSend.MouseMove
        If sendmousedown Then
            If txtSend.Tag = "W" Then
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    txtSend.Select(0, 0)
                    Exit Sub
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Clears the press flag so the watermark selection guard stops once the button is released.
    ''' </summary>
    Private Sub txtSend_MouseUp(sender As Object, e As MouseEventArgs) Handles txtSend.MouseUp
        sendmousedown = False
    End Sub
End Class
