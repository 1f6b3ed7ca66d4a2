' Hosts plugin forms in the chat window's plugin panel, turns drops on the send box into text or
' pending attachments, runs the send box's grey placeholder text, and shows or hides the
' scroll-to-bottom and reply arrows over the chat body. Plugin display goes through ShowPlugin,
' which ReactivatePlugin wraps with a redraw lock and RelayoutActivePlugin re-sizes without
' replacing. Dropped files reach WaitFileWithCaptionAndSend, which opens the reply control and
' then restores the placeholder; SetWaterMarkText, ClearWaterText and ClearWaterMarkText share the
' "W" value of txtSend.Tag as the sign that the placeholder is showing. The arrow routines keep
' the visibility of picScrollBottomArrow and picReplyMsgArrow in step with the IsScrollBottomArrow
' and IsReplyMsgArrow flags stored on each chat's ExtendsChatArgs.
Imports System.IO
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Collections.Generic
Imports System.Security.Permissions
Imports OM.User
Imports OM.Common
Imports OM.Common.Gui
Imports OM.ChatCommands
Imports OM.Client
Imports OM.DragDrop
Imports OM.Packet
Imports OM.Plugin
Imports OM.Snip
Imports OM.RD
Imports OM.RD.Helper
Imports OM.OMDB
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Microsoft.Win32.SafeHandles
Imports Newtonsoft.Json.Linq
Imports OM.File

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Variables"

#End Region

    ''' <summary>
    ''' Win32 import used by txtSend_DragDrop to post a left button down and up pair right after a
    ''' single file has been taken as an attachment.
    ''' </summary>
    Declare Sub mouse_event Lib "user32.dll" (ByVal dwFlags As UInt32, _
    ByVal dx As UInt32, ByVal dy As UInt32, ByVal cButtons As UInt32, _
    ByVal dwExtraInfo As UInt32)

    ''' <summary>
    ''' Fills pnlPluginContainer for the chat in xArg: merged announcements are stacked in one
    ''' scrolling panel, and any other plugin form fills the panel on its own. When isBlink is True
    ''' the panel is updated, but the title bar count and the plugin's activation event are left
    ''' alone.
    ''' </summary>
    Public Sub ShowPlugin(xArg As ExtendsChatArgs, Optional isBlink As Boolean = False)
        Try
            ' A hidden panel is shown and added to this form's controls again, so the later
            ' BringToFront and resize act on a control that is on the form.
            If Not pnlPluginContainer.Visible Then
                ShowPluginContainer(True)
                Controls.Add(pnlPluginContainer)
            End If
            pnlPluginContainer.BringToFront()
            ResizePluginContainer(True)

            Dim p As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
            If p IsNot Nothing Then
                ' A plugin form must not be top-level, or it cannot be added as a child control of
                ' the panel.
                If p.TopLevel Then p.TopLevel = False

                ' Announcement mode clears the panel and adds every announcement form that
                ' IsNewAnnouncement rejects, so the shown set is rebuilt from
                ' Util.AnnouncementForms on each call.
                If IsMergeAnnouncement(xArg) Then
                    ClearPluginContainer()
                    Dim announcementList As New List(Of AnnouncementSortOrderDetails)
                    For Each key As String In Util.AnnouncementForms.Keys
                        Dim form As OM.Plugin.Details = Util.AnnouncementForms(key)
                        If Not IsNewAnnouncement(form) Then
                            announcementList.Add(New AnnouncementSortOrderDetails With {.Key = key, .CreatedDate = form.CreatedDate})
                        End If
                    Next
                    ' Sorting by CreatedDate ascending means that forms created on the 3rd, 1st
                    ' and 2nd are added in the order 1st, 2nd, 3rd.
                    announcementList = announcementList.OrderBy(Function(a) a.CreatedDate).ToList
                    For Each keyValue As AnnouncementSortOrderDetails In announcementList
                        Dim form As OM.Plugin.Details = Util.AnnouncementForms(keyValue.Key)
                        ' Checked again because the form is fetched a second time by key, and only
                        ' forms that pass the same test are docked.
                        If Not IsNewAnnouncement(form) Then
                            form.Dock = DockStyle.Top
                            ' Each form is given its own BodyHeight before it is top-docked, so
                            ' the stack grows taller than the panel and AutoScroll below lets the
                            ' user scroll through it.
                            form.Height = form.BodyHeight
                            pnlPluginContainer.Controls.Add(form)
                            If Not form.Visible Then form.Visible = True
                            form.BringToFront()
                        End If
                    Next
                    pnlPluginContainer.AutoScroll = True
                Else
                    ' If p is already the only child, only its dock is corrected, which avoids
                    ' clearing the panel and drawing the border again.
                    If pnlPluginContainer.Controls.Count = 1 AndAlso pnlPluginContainer.Controls(0) Is p Then
                        If p.Dock <> DockStyle.Fill Then p.Dock = DockStyle.Fill
                    Else
                        ClearPluginContainer()
                        ' The cast throws if p is not a frmBorder, and the Catch below logs that
                        ' case, leaving the panel already cleared.
                        CType(p, OM.Plugin.frmBorder).ShowBorder(Modcommon.DEFAULTVIEW, p.Text)
                        p.Dock = DockStyle.Fill
                        pnlPluginContainer.Controls.Add(p)
                    End If
                    If Not p.Visible Then p.Visible = True
                    pnlPluginContainer.AutoScroll = False
                End If

                If Not isBlink Then
                    ' If the title bar counter holds this chat, it is replaced and the taskbar
                    ' title refreshed before the plugin is told it became active.
                    If TitlebarChatCount.CheckUserExists(xArg.Key) Then
                        TitlebarChatCount.ReplaceUser(xArg.Key)
                        frmMain.ChangeTitleInTaskBar(True)
                    End If
                    p.RaiseActivePluginForm(xArg.Key)
                End If
            Else
                ' When no plugin is found for xArg, the panel is emptied and nothing is shown.
                ClearPluginContainer()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the panel first so that ShowPlugin takes its not-visible path and adds the panel
    ''' again. Message 11 is sent with 0 before and with 1 after the work, and the Finally clause
    ''' makes sure the second send and the Refresh happen even if showing fails.
    ''' </summary>
    Public Sub ReactivatePlugin(xArg As ExtendsChatArgs)
        Dim lockWindow As Boolean = False
        Try
            If Me.IsHandleCreated Then
                Win32.SendMessage(Me.Handle, 11, IntPtr.Zero, IntPtr.Zero)
                ' Set only after the first send, so the second send is never made for a handle
                ' that did not get the first.
                lockWindow = True
            End If
            ShowPluginContainer(False)
            ShowPlugin(xArg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        Finally
            If lockWindow Then
                Try
                    Win32.SendMessage(Me.Handle, 11, New IntPtr(1), IntPtr.Zero)
                    Me.Refresh()
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Re-sizes the visible panel and makes its filled children lay out again without replacing
    ''' them; it does nothing while the panel is hidden.
    ''' </summary>
    Public Sub RelayoutActivePlugin()
        Try
            If Not pnlPluginContainer.Visible Then Exit Sub
            pnlPluginContainer.SuspendLayout()
            ResizePluginContainer(True)
            For Each ctrl As Control In pnlPluginContainer.Controls
                ' inform the child control by reset and set dock style again
                If ctrl.Dock = DockStyle.Fill Then
                    ' Setting Dock to the value it already has changes nothing, so the value is
                    ' switched to None and back to Fill to make the child recompute its bounds for
                    ' the new panel size.
                    ctrl.Dock = DockStyle.None
                    ctrl.Dock = DockStyle.Fill
                End If
            Next
            pnlPluginContainer.ResumeLayout(True)
            pnlPluginContainer.BringToFront()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the plugin through CanCloseTab(True); it answers True when no plugin is found or when
    ''' the lookup or the query throws, so closing is blocked only by an explicit False from the
    ''' plugin.
    ''' </summary>
    Private Function CanClosePlugin(xArg As ExtendsChatArgs) As Boolean
        Try
            Dim plugin As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
            If plugin IsNot Nothing Then
                Return plugin.CanCloseTab(True)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Closes and then disposes the plugin form for xArg; if no plugin is found, nothing happens.
    ''' </summary>
    Public Sub ClosePlugin(xArg As ExtendsChatArgs)
        Try
            Dim plugin As OM.Plugin.Details = BrowserHelper.GetPluginDetail(xArg)
            If plugin IsNot Nothing Then
                plugin.Close()
                plugin.Dispose()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Bound to MouseDown rather than Click, so the smiley picker opens as soon as the button is
    ''' pressed.
    ''' </summary>
    Private Sub picSmiley_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picSmiley.MouseDown
        ShowSmiley(False, "", "", 0, 0, False)
    End Sub
    Private Sub mnuViewPhoto_Click(sender As Object, e As EventArgs)
        Try
            ' The menu item's Tag holds the path to open; an empty Tag does nothing.
            If Not String.IsNullOrEmpty(mnuViewPhoto.Tag) Then
                HtmlHelper.OpenFile(mnuViewPhoto.Tag)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuCloseTab_Click(sender As Object, e As EventArgs) Handles mnuCloseTab.Click
        Try
            ' CLOSECHAT_KEY names the tab the menu acted on; it is reset afterwards so a later
            ' menu use cannot close the same key again.
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
            CloseChat(xArg, False)
            CLOSECHAT_KEY = String.Empty
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuCloseOtherTab_Click(sender As Object, e As EventArgs) Handles mnuCloseOtherTab.Click
        Try
            For Each chatDetails As BrowserChat In BrowserChatCollection.GetChats
                ' Closes every chat in BrowserChatCollection except the one whose key is
                ' CLOSECHAT_KEY.
                If chatDetails.Key <> CLOSECHAT_KEY Then
                    Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatDetails.Key)
                    CloseChat(xArg, False)
                End If
            Next
            CLOSECHAT_KEY = String.Empty
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a drop of several paths. Folders, and files too when FILE_BLOCK is set, are written
    ''' into txtSend as paths, one per line, while other files are sent at once through
    ''' SendDropFile.
    ''' </summary>
    Private Sub SendDropFiles(theFiles() As String)
        Try
            Dim sb As New Text.StringBuilder
            Dim s As New Text.StringBuilder
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' In a chat room where ValidateAdminOnlyChat returns True, the whole drop is ignored.
            If xArg.IsChatRoom AndAlso ChatRoom.ValidateAdminOnlyChat(xArg) Then
                Exit Sub
            End If
            If Modcommon.FILE_BLOCK Then
                DisableDragControls(xArg, True)
            End If
            For Each theFile In theFiles
                If Directory.Exists(theFile) Then
                    sb.Append(Pathing.CopyLocalPath(theFile)).Append(ControlChars.NewLine)
                ElseIf Modcommon.FILE_BLOCK Then
                    s.Append(Pathing.CopyLocalPath(theFile)).Append(ControlChars.NewLine)
                Else
                    SendDropFile(theFile, "", Nothing)
                End If
            Next
            If sb.Length > 0 Then
                ' Removes the last line break (two characters). For example, folders A and B give
                ' "A", newline, "B", newline, which becomes "A", newline, "B".
                sb.Remove(sb.Length - 2, 2)
                txtSend.Text = txtSend.Text + sb.ToString
            End If
            If s.Length > 0 Then
                s.Remove(s.Length - 2, 2)
                ' The folder list and the blocked-file list are separated by a line break only
                ' when both are present.
                If sb.Length > 0 Then txtSend.Text = txtSend.Text + ControlChars.NewLine
                txtSend.Text = txtSend.Text + s.ToString
            End If
            ' The caret goes to the end only if some text was added.
            If sb.Length > 0 OrElse s.Length > 0 Then txtSend.SelectionStart = txtSend.TextLength
        Catch ex As Exception
            Func.LogData("SendDropFiles", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Last fallback for drops that match no format txtSend_DragDrop tests for. The file names come
    ''' from FileGroupDescriptorW and the data from FileContents, both read through
    ''' OutlookDataObject; each item is written to TEMP_PATH and then sent.
    ''' </summary>
    Private Sub SendOutlookFile(e As DragEventArgs)
        Try
            Dim outlook As New OutlookDataObject(e.Data)
            If outlook Is Nothing Then
                Exit Sub
            End If
            Dim fileNames As String()
            Dim fileContents As IO.MemoryStream()

            Dim iStream As IO.Stream
            iStream = e.Data.GetData("FileGroupDescriptor")
            If iStream Is Nothing Then
                Exit Sub
            End If
            ' The first 512 bytes of the FileGroupDescriptor stream are read, and the stream is
            ' closed before the wide-character names are read.
            Dim fileGroupDescriptor(511) As Byte
            iStream.Read(fileGroupDescriptor, 0, 512)
            Dim fileName As New System.Text.StringBuilder("")
            Dim i As Integer = 76
            While (fileGroupDescriptor(i) <> 0)
                fileName.Append(Convert.ToChar(fileGroupDescriptor(i)))
                i += 1
            End While
            iStream.Close()
            fileNames = outlook.GetData("FileGroupDescriptorW")
            fileContents = outlook.GetData("FileContents")
            ' Names and contents are matched by index, so item n of fileNames is written with
            ' stream n of fileContents.
            For fileIndex As Integer = 0 To fileNames.Length - 1
                Dim fileContent As IO.MemoryStream = fileContents(fileIndex)
                Dim outputStream As IO.FileStream = IO.File.Create(TEMP_PATH & "\" & fileNames(fileIndex).ToString)
                fileContent.WriteTo(outputStream)
                outputStream.Close()
                ' Only items with a non-empty name are passed to SendDropFile.
                If Not (fileNames(fileIndex).ToString.Equals("")) Then
                    SendDropFile(TEMP_PATH & "\" & fileNames(fileIndex).ToString, "", Nothing)
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The formats are tested in a fixed order: file paths, HTML, virtual file descriptors, plain
    ''' text, and then the SendOutlookFile fallback, so data offering several formats is handled by
    ''' the first match.
    ''' </summary>
    Private Sub txtSend_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles txtSend.DragDrop

        Try
            ActiveChatHelper.ClearActiveKey()
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim theFiles As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
                DisableDragControls(GetExtendsArg, True)
                ' Several paths take the batch route. A single folder, or any file when FILE_BLOCK
                ' is set, becomes path text; a single plain file opens as a pending attachment
                ' waiting for a caption.
                If theFiles.Count > 1 Then
                    SendDropFiles(theFiles)
                Else
                    Dim theFile = theFiles(0)
                    If Directory.Exists(theFile) OrElse Modcommon.FILE_BLOCK Then
                        txtSend.Text = txtSend.Text + Pathing.CopyLocalPath(theFile)
                        txtSend.SelectionStart = txtSend.TextLength
                    Else
                        WaitFileWithCaptionAndSend(theFile)
                        mouse_event(MOUSEEVENTF_LEFTDOWN Or MOUSEEVENTF_LEFTUP, e.X, e.Y, 0, 0)
                    End If
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                Dim htmlDoc As String = e.Data.GetData(DataFormats.Html, True)
                ' The HTML clipboard format puts a header before the markup, so only a match after
                ' position 0 is used; a match at 0 or no match (-1) leaves the drop unhandled.
                Dim startIndex As Integer = htmlDoc.ToString.IndexOf("<html>", StringComparison.InvariantCultureIgnoreCase)
                If startIndex > 0 Then
                    ' DD_GetHtmlImages returns a file path for the dropped markup; an empty result
                    ' refuses the drop.
                    FILEDRAG_PATH = DD_GetHtmlImages(htmlDoc.ToString.Substring(startIndex))
                    If Not FILEDRAG_PATH.Equals("") Then
                        WaitFileWithCaptionAndSend(FILEDRAG_PATH)
                    Else
                        e.Effect = DragDropEffects.None
                    End If
                End If
            ElseIf e.Data.GetDataPresent("FileGroupDescriptor") Then
                ' This branch uses the narrow FileGroupDescriptor names, and each saved item is
                ' offered as an attachment waiting for a caption rather than sent at once.
                Dim outlook As New OutlookDataObject(e.Data)
                Dim fileNames As String() = outlook.GetData("FileGroupDescriptor")
                Dim fileContents As IO.MemoryStream() = outlook.GetData("FileContents")
                For fileIndex As Integer = 0 To fileNames.Length - 1
                    Dim fileName As String = fileNames(fileIndex)
                    Dim fileContent As IO.MemoryStream = fileContents(fileIndex)
                    Dim outputStream As IO.FileStream = IO.File.Create(TEMP_PATH & "\" & fileName)
                    fileContent.WriteTo(outputStream)
                    outputStream.Close()
                    If Not (fileNames(fileIndex).ToString.Equals("")) Then
                        WaitFileWithCaptionAndSend(TEMP_PATH & "\" & fileName)
                    End If
                Next
            ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) Then
                DropStringMessage(GetExtendsArg(), e.Data.GetData(DataFormats.StringFormat))
            Else
                SendOutlookFile(e)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches an image over HTTP and returns Nothing if anything fails, with the error logged. The
    ''' response is copied into a MemoryStream that stays open, because Image.FromStream needs its
    ''' stream for as long as the image is used; the web streams can then be closed by the Using
    ''' blocks.
    ''' </summary>
    Public Function DownloadImage(imageUrl As String) As Image
        Dim img As Image = Nothing
        Try
            Dim imageReq As Net.HttpWebRequest = CType(Net.WebRequest.Create(imageUrl), Net.HttpWebRequest)
            imageReq.AllowWriteStreamBuffering = True
            ' The request waits up to 30000 ms, and pooled connections are leased and kept idle
            ' for at most 5000 ms.
            imageReq.Timeout = 30000
            imageReq.ServicePoint.ConnectionLeaseTimeout = 5000
            imageReq.ServicePoint.MaxIdleTime = 5000
            Using imageResp As Net.WebResponse = imageReq.GetResponse
                Using respStream As Stream = imageResp.GetResponseStream
                    Dim ms As New MemoryStream
                    respStream.CopyTo(ms)
                    ms.Position = 0
                    img = System.Drawing.Image.FromStream(ms)
                End Using
            End Using
            ' Closes this request's connection group so the connection is not kept for reuse.
            imageReq.ServicePoint.CloseConnectionGroup(imageReq.ConnectionGroupName)
            imageReq = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return img
    End Function

    ''' <summary>
    ''' Shows fullName in the reply control as a pending attachment so a caption can be typed, then
    ''' restores the placeholder and marks the active chat as having a dropped file.
    ''' </summary>
    Private Sub WaitFileWithCaptionAndSend(fullName As String, Optional replyMessageID As String = "101", Optional displayName As String = "", Optional messageDate As Date = #1/1/1900#)

        Try
            ' Defaults are filled at run time. If only fullName is given, the display name becomes
            ' the client's Displayname, the 1/1/1900 date (year 1900, so at most 1900) becomes
            ' Now, and the reply ID stays "101".
            If String.IsNullOrEmpty(displayName) Then
                displayName = ExClient.Client.Displayname
            End If
            If messageDate.Year <= 1900 Then messageDate = Now
            ' An explicitly empty reply ID is replaced with "101" as well.
            If String.IsNullOrEmpty(replyMessageID) Then replyMessageID = "101"
            ShowReplyMessage(replyMessageID, displayName, fullName, StringHelper.UTCFormatDate5(messageDate), True, False, "", "", False, False, False, "")
            _replyControl.Focus()
            SetWaterMarkText()
            GetExtendsArg.isFiledrop = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the cursor effect while dragging over txtSend. Virtual files and file paths show Copy;
    ''' HTML shows Move only while isfiledrop is set and is refused otherwise; every other format
    ''' shows Move.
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
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the grey placeholder into an empty send box and sets Tag to "W". Text that is already
    ''' there is left alone.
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
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the text colour, removes the text only if it is exactly the placeholder, and always
    ''' clears Tag.
    ''' </summary>
    Private Sub ClearWaterText()
        Try
            SetSendBoxForeColor()
            If txtSend.TextLength > 0 AndAlso txtSend.Text = _waterMarkText Then
                txtSend.Text = String.Empty
            End If
            txtSend.Tag = String.Empty
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles typing that started while the placeholder was shown: the text then holds both, so
    ''' the placeholder part is removed. For example, if placeholder P is in the box and the user
    ''' types "hi", the text becomes "hi" followed by P, and the Replace leaves "hi" with the caret
    ''' at the end.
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
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtSend_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles txtSend.MouseMove
        ' While the left button is held over the placeholder, the selection is kept at 0 so the
        ' placeholder cannot be selected by dragging.
        If sendmousedown AndAlso txtSend.Tag = "W" AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            txtSend.Select(0, 0) : Exit Sub
        End If
    End Sub

    Private Sub txtSend_MouseUp(ByVal sender As Object, _
        ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles txtSend.MouseUp
        ' Clears the press flag that txtSend_MouseMove reads.
        sendmousedown = False
    End Sub

    ''' <summary>
    ''' Shows the scroll-to-bottom arrow when the chat body is far enough above its end, and hides
    ''' it when the view is at the end. It does nothing while picArrowBlink is visible.
    ''' </summary>
    Public Sub ShowScrollBottomArrow(xarg As ExtendsChatArgs)
        Try
            If xarg Is Nothing Then Exit Sub
            If picArrowBlink.Visible Then Exit Sub
            Dim bodyScroll As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xarg)
            Dim bodyClient As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xarg)
            Dim scrollTop As Integer = bodyScroll.Top
            Dim scrollHeight As Integer = bodyScroll.Height
            Dim clientHeight As Integer = bodyClient.Height
            Dim scrollBottom As Long = ICHAT_TABS.GetBodyScrollBottom(Me, xarg)
            ' A scroll bottom of 0 from the live body is replaced by the last value stored on
            ' xArg.
            If scrollBottom = 0 Then
                scrollBottom = xarg.LastScrollBottom
            End If
            If Not webChat.Document Is Nothing Then
                ' With a scroll height of 1000 and a client height of 400, a top of 600 counts as
                ' the end, so the arrow is hidden. A top of 200 goes on to the distance check, as
                ' do a top equal to the height minus the browser height and content shorter than
                ' the client.
                If scrollTop <> scrollHeight - clientHeight OrElse scrollTop = scrollHeight - webChat.Height OrElse scrollHeight - clientHeight < 0 Then
                    ' The arrow needs more than 100 units of distance: a scroll bottom of 850
                    ' against a ScrollBot of 1000 gives 950, which shows it, while 920 gives 1020,
                    ' which leaves it as it was.
                    If scrollBottom + 100 < xarg.ScrollBot Then
                        xarg.IsScrollBottomArrow = True
                        picScrollBottomArrow.Visible = True
                        SetScrollPosition(xarg)
                    End If
                Else
                    xarg.IsScrollBottomArrow = False
                    picScrollBottomArrow.Visible = False
                    SetScrollPosition(xarg)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Runs the same geometry tests and sets the same arrow and flag as ShowScrollBottomArrow.
    ''' </summary>
    Public Sub ShowScrollBottomChatIcon(xarg As ExtendsChatArgs)
        Try
            If xarg Is Nothing Then Exit Sub
            If picArrowBlink.Visible Then Exit Sub
            Dim bodyScroll As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xarg)
            Dim bodyClient As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xarg)
            Dim scrollTop As Integer = bodyScroll.Top
            Dim scrollHeight As Integer = bodyScroll.Height
            Dim clientHeight As Integer = bodyClient.Height
            Dim scrollBottom As Long = ICHAT_TABS.GetBodyScrollBottom(Me, xarg)
            If scrollBottom = 0 Then
                scrollBottom = xarg.LastScrollBottom
            End If
            If Not webChat.Document Is Nothing Then
                If scrollTop <> scrollHeight - clientHeight OrElse scrollTop = scrollHeight - webChat.Height OrElse scrollHeight - clientHeight < 0 Then
                    If scrollBottom + 100 < xarg.ScrollBot Then
                        xarg.IsScrollBottomArrow = True
                        picScrollBottomArrow.Visible = True
                        SetScrollPosition(xarg)
                    End If
                Else
                    xarg.IsScrollBottomArrow = False
                    picScrollBottomArrow.Visible = False
                    SetScrollPosition(xarg)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the reply arrow for a message when earlier messages are displayed or the body is not
    ''' at its end, and hides the scroll-to-bottom arrow so the two are not shown together.
    ''' </summary>
    Public Sub ShowReplyArrow(messageID As String, chatKey As String, messageDate As String)
        Try
            Dim xarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xarg Is Nothing Then Exit Sub
            Dim bodyScroll As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xarg)
            Dim bodyClient As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xarg)
            Dim scrollTop As Integer = bodyScroll.Top
            Dim scrollHeight As Integer = bodyScroll.Height
            Dim clientHeight As Integer = bodyClient.Height
            If Not webChat.Document Is Nothing Then
                If CheckEarlierMessageDisplay(xarg) OrElse scrollTop <> scrollHeight - clientHeight OrElse scrollTop = scrollHeight - webChat.Height OrElse scrollHeight - clientHeight < 0 Then
                    If xarg.IsScrollBottomArrow Then
                        picScrollBottomArrow.Visible = False
                        xarg.IsScrollBottomArrow = False
                    End If
                    xarg.IsReplyMsgArrow = True
                    picReplyMsgArrow.Visible = True
                    ' The message ID, chat key and date are stored together in the Tag, joined by
                    ' "|".
                    picReplyMsgArrow.Tag = String.Format("{0}|{1}|{2}", messageID, chatKey, messageDate)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
