' Adds starring of chat messages, grouped display of images in history, a timed search-status
' label, the inactive-chat auto-close timer, auto-download of forwarded and workflow files,
' off-the-record notices and saving of draft text when leaving a chat. Most handlers start from
' GetExtendsArg, which finds the current chat's ExtendsChatArgs from _sendKey. Image history goes
' from FlushImageGroup into BuildImageGroupHtml and ToFileUrl, then into ShowHistoryinChat.
' FlushImageGroup then empties the shared list so the caller can collect the next run. The
' search-status label is shown by StartSearchStatusTimer and hidden when its timer fires, with the
' timer callback sent back to the UI thread through BeginInvoke. Most methods catch and log their
' own exceptions, so failures show up only in the log.
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports Newtonsoft.Json
Imports OM.ChatCommands
Imports OM.Common
Imports OM.Common.Packets
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.Plugin
Imports OM.RD

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Stars or unstars a message. If the helper already holds the message ID, it is removed.
    ''' Otherwise it is added, unless deleteOnly is set. In each case the context-menu item changes
    ''' to offer the opposite action. tableName and displayName are used only when adding.
    ''' </summary>
    Private Sub ToggleStarredMessage(messageID As String, Optional tableName As String = "",
                                     Optional displayName As String = "", Optional deleteOnly As Boolean = False)
        Try
            Dim xArg = GetExtendsArg()


            Dim nUser As Long
            Dim nKey As String
            ' A self chat is identified by its key and any other chat by the recipient's user ID.
            ' Only one of nUser and nKey is assigned, and the other goes to the helper with its
            ' default value (0 or Nothing).
            If xArg.MessageType <> MessageType.Self Then
                nUser = xArg.ToUser.UserId
            Else
                nKey = xArg.Key
            End If

            ' Existence is checked by message ID alone, so the same ID starred from another chat
            ' counts as already starred.
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                StarredMessagesHelper.DeleteMessage(nUser, nKey, messageID, False, Nothing)

                mnustarredmsg.Text = ChangeLanguageForText("Star this Message")
                mnustarredmsg.Image = My.Resources.stary
            ElseIf Not deleteOnly Then

                StarredMessagesHelper.AddMessage(tableName, nUser, nKey, messageID, displayName, False, Nothing)
                mnustarredmsg.Text = ChangeLanguageForText("Unstar this Message")
                mnustarredmsg.Image = My.Resources.grey_cross
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The star link under a received file: the message is starred as the menu would.</summary>
    Public Sub StarMessage(messageID As String)
        Try
            Dim selectMessageDetails As SelectMessageArg = GetSelectMessageDetailsByMessageID(messageID)
            ' The log table name comes from the message date through OMLOGDB.CTableName.
            ' deleteOnly keeps its default of False, so clicking the link on a message that is
            ' already starred unstars it.
            ToggleStarredMessage(messageID, OMLOGDB.CTableName(Modcommon.ToDateTime(selectMessageDetails.MessageDate)), selectMessageDetails.DisplayName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function ToFileUrl(path As String) As String
        Try
            If String.IsNullOrEmpty(path) Then

                Return ""
            End If

            Return "file:///" & path.Replace("\", "/")

        Catch ex As Exception
            LogData("IsImageFile", ex)

        End Try
    End Function
    ''' <summary>
    ''' Builds the HTML for a run of two or more images. The outer container carries the first
    ''' image's sender name and time, an inner grid holds at most four tiles, and all images share
    ''' one group id. Every image, visible or hidden, gets data-index equal to its position in the
    ''' list, so openViewer can page through the whole set. For fewer than two images it returns an
    ''' empty string, and FlushImageGroup renders those through the single-file path instead.
    ''' </summary>
    Private Function BuildImageGroupHtml(images As List(Of UserLog), xArg As ExtendsChatArgs) As String
        Try

            If images Is Nothing OrElse images.Count < 2 Then
                'handle single file like before
                Return ""
            End If

            Dim sb As New StringBuilder()
            Dim firstImage = images(0)
            Dim maxDisplay As Integer = 4
            Dim total As Integer = images.Count

            ' The group id comes from a new GUID, so every group gets its own id.
            Dim galleryId As String = "grp_" & Guid.NewGuid().ToString("N")

            sb.AppendFormat("<div data-group='{0}' class='filegroup-container' un='{1}' tm='{2}'>", galleryId, HttpUtility.HtmlEncode(firstImage.FromName), HttpUtility.HtmlEncode(firstImage.CreatedTime.ToString()))

            ' The grid class tracks the image count but stops at 4. With 3 images it is wa-3, and
            ' with 7 images it is wa-4.
            Dim waClass As String = "wa-" & Math.Min(total, 4)
            sb.AppendFormat("<div class='image-group {0}'>", waClass)

            Dim index As Integer = 0
            For Each img In images
                ' Only the first four images get their own tile.
                If index >= maxDisplay Then Exit For
                sb.AppendFormat("<div class='img-box'  id=""{0}"" >", HttpUtility.HtmlEncode(img.MessageID))

                ' File URLs and message IDs are HTML-encoded because they are placed inside
                ' attribute values.
                sb.AppendFormat("<img src=""{0}"" data-src=""{0}"" data-group=""{1}"" data-index=""{2}"" onerror=""errorimage(this,'png.png')"" onclick=""openViewer(this)"" />", HttpUtility.HtmlEncode(ToFileUrl(img.FilePath)), galleryId, index)


                ' On the fourth tile, when there are more images than tiles, the remaining images
                ' are written hidden inside that tile, followed by a +N overlay. With 7 images,
                ' indexes 4 to 6 are hidden, the overlay reads +3, and it carries data-index 3, so
                ' clicking it opens the viewer at the fourth image.
                If index = (maxDisplay - 1) AndAlso total > maxDisplay Then


                    For i = maxDisplay To total - 1

                        sb.AppendFormat("<img src=""{0}"" data-src=""{0}"" data-group=""{1}"" data-index=""{2}"" style=""display:none"" onerror=""errorimage(this,'png.png')"" onclick=""openViewer(this)"" />", HttpUtility.HtmlEncode(ToFileUrl(images(i).FilePath)), galleryId, i)
                    Next

                    sb.AppendFormat("<div class='more-count' data-group=""{0}"" data-index=""{1}"" onclick=""openViewer(this)"">+{2}</div>", galleryId, index, total - maxDisplay)
                End If

                sb.Append("</div>")
                index += 1
            Next

            ' Closes the image grid first, then the outer container.
            sb.Append("</div>")

            sb.Append("</div>")
            Return sb.ToString()
        Catch ex As Exception
            LogData("BuildImageGroupHtml", ex)
        End Try
    End Function
    ''' <summary>
    ''' Judges by extension only, in lower case, so a.PNG counts. Only .jpg, .jpeg, .png, .gif and
    ''' .bmp return True. A Nothing or empty path, or a path with no extension, returns False.
    ''' </summary>
    Private Function IsImageFile(filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) Then Return False

            Dim ext As String = Path.GetExtension(filePath).ToLower()

            Return (ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png" OrElse ext = ".gif" OrElse ext = ".bmp")

        Catch ex As Exception
            LogData("BuildImageGroupHtml", ex)
        End Try
    End Function

    ''' <summary>
    ''' Renders the collected run of images into sbLogs and then empties the list. Two or more
    ''' images become one history entry whose body is the grid from BuildImageGroupHtml, and the
    ''' entry uses the first image's metadata. A single image goes through GetFileLogHtml as an
    ''' ordinary file message. An empty list does nothing.
    ''' </summary>
    Private Sub FlushImageGroup(ByRef imageGroup As List(Of UserLog), ByRef sbLogs As StringBuilder, ByVal xArg As ExtendsChatArgs)
        Try

            If imageGroup.Count = 0 Then Exit Sub

            If imageGroup.Count > 1 Then
                Dim stbToAppend As String = BuildImageGroupHtml(imageGroup, xArg)
                Dim dtTemp As UserLog = imageGroup(0)

                ' UserID, IsUnread and RemoteServerID are read with .Value. If any of them is
                ' empty, the exception is logged and Clear is not reached, so the list keeps its
                ' items.
                sbLogs.Append(ShowHistoryinChat(xArg, Modcommon.ToDateTime(dtTemp.CreatedTime), dtTemp.UserID.Value,
                                               dtTemp.Type, dtTemp.ToName,
                                               dtTemp.FromName, "",
                                               dtTemp.MessageID, stbToAppend, dtTemp.IsUnread.Value,
                                                dtTemp.IsEdit, False,
                                              "", "", dtTemp.IsDelivered, dtTemp.IsServerDelivered, False,
                                               False, "", False, dtTemp.MsgFormat, dtTemp.ReplyMessageID, "",
                                               False, dtTemp.AcknowledgedUsers, dtTemp.IsAcknowledged, Nothing, False, dtTemp.FileDescription, False, dtTemp.FileMode, dtTemp.RemoteServerID.Value, dtTemp.ReactedUsers, dtTemp.VotedUsers))
            Else


                Dim dtTemp As UserLog = imageGroup(0)

                ' A single image also needs ImageWidth and ImageHeight to hold values, because
                ' they are read with .Value.
                Dim str As String = GetFileLogHtml(xArg, Modcommon.ToDateTime(dtTemp.CreatedTime),
                                                 dtTemp.FileName, dtTemp.FilePath, dtTemp.FileMode,
                                                 dtTemp.FromName, dtTemp.MessageID, dtTemp.ImageWidth.Value, dtTemp.ImageHeight.Value,
                                                 dtTemp.UserID.Value, dtTemp.Type, "", "", "", False, dtTemp.Subject)
                sbLogs.Append(ShowHistoryinChat(xArg, Modcommon.ToDateTime(dtTemp.CreatedTime), dtTemp.UserID.Value,
                                          dtTemp.Type, dtTemp.ToName,
                                          dtTemp.FromName, "",
                                          dtTemp.MessageID, str, dtTemp.IsUnread.Value,
                                           dtTemp.IsEdit, False,
                                          "", "", dtTemp.IsDelivered, dtTemp.IsServerDelivered, False,
                                          False, "", False, dtTemp.MsgFormat, dtTemp.ReplyMessageID, "",
                                          False, dtTemp.AcknowledgedUsers, dtTemp.IsAcknowledged, Nothing, False, dtTemp.FileDescription, False, dtTemp.FileMode, dtTemp.RemoteServerID.Value, dtTemp.ReactedUsers, dtTemp.VotedUsers))
            End If
            ' Clearing here is what lets the caller keep reusing the same list for the next run of
            ' images.
            imageGroup.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For a forwarded message, the original is starred instead. The parent's ID, date and sender
    ''' name each replace the forwarded copy's value only when that parent value is non-empty, so
    ''' the star and its log table refer to the original message.
    ''' </summary>
    Private Sub mnustarredmsg_Click(sender As Object, e As EventArgs) Handles mnustarredmsg.Click
        Try
            Dim selectMessageDetails = GetSelectMessageDetails(False)
            If Not selectMessageDetails.IsValid Then Exit Sub
            Dim orgmsgid = selectMessageDetails.OrgMessageID
            Dim sDate = selectMessageDetails.MessageDate
            Dim displayName = selectMessageDetails.DisplayName
            If selectMessageDetails.IsForward Then
                If Not String.IsNullOrEmpty(selectMessageDetails.ParentID) Then
                    orgmsgid = selectMessageDetails.ParentID
                End If
                If Not String.IsNullOrEmpty(selectMessageDetails.ParentDate) Then
                    sDate = selectMessageDetails.ParentDate
                End If
                If Not String.IsNullOrEmpty(selectMessageDetails.ParentName) Then
                    displayName = selectMessageDetails.ParentName
                End If
            End If
            ' The log table is chosen from the date picked above, which is the parent's date for a
            ' forward that has one.
            Dim tableName = OMLOGDB.CTableName(Modcommon.ToDateTime(sDate))
            ' With deleteOnly False, the same menu item both adds and removes a star.
            Dim deleteOnly As Boolean = False
            ToggleStarredMessage(orgmsgid, tableName, displayName, deleteOnly)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the selected message into a task. In a chat room, the room key is passed and both JIDs
    ''' stay as the current user. In a one-to-one chat, the direction follows the author: if the
    ''' display name matches the current user, the message goes from me to the peer, otherwise the
    ''' reverse. A group chat that is not a chat room keeps both JIDs as the current user and passes
    ''' no room.
    ''' </summary>
    Private Sub mnuCreateAsTask_Click(sender As Object, e As EventArgs) Handles mnuCreateAsTask.Click
        Try
            Dim selectMessageDetails = GetSelectMessageDetails(False)
            If Not selectMessageDetails.IsValid Then Exit Sub
            Dim xArg = GetExtendsArg()
            Dim fromjid As Jid = ExClient.Client.MyJid
            Dim tojid As Jid = ExClient.Client.MyJid
            Dim roomjid As String = String.Empty
            If xArg.IsChatRoom Then
                roomjid = xArg.Key
            ElseIf Not xArg.IsGroupChat Then
                If selectMessageDetails.DisplayName = ExClient.Client.Displayname Then
                    fromjid = ExClient.Client.MyJid
                    tojid = xArg.SendKey
                Else
                    fromjid = xArg.SendKey
                    tojid = ExClient.Client.MyJid
                End If
            End If
            ' The content goes through StringHelper.FullReplaceMessage, and the result is written
            ' back onto the selection details before being passed on.
            selectMessageDetails.Content = StringHelper.FullReplaceMessage(selectMessageDetails.Content)

            Actions.CreateMessageAsTask(fromjid, tojid, selectMessageDetails.Content, roomjid, xArg.Key, xArg.IsChatRoom)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblStarredMsg_Click(sender As Object, e As EventArgs) Handles lblStarredMsg.Click
        Try
            ' Opens the log view for the current chat, using the text currently in the search box.
            Actions.OpenViewLogForm(GetExtendsArg(), "", txtSearchLog.Text, True, True, False, False, #1/1/1900#, #1/1/1900#, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the search-status label and creates a 5-second timer. If a timer already exists, the
    ''' call does nothing, so repeated searches neither stack timers nor extend the delay.
    ''' System.Timers.Timer raises Elapsed on a worker thread, which is why the handler below sends
    ''' its work back to the UI thread.
    ''' </summary>
    Private Sub StartSearchStatusTimer()
        Try
            If _notificationTimer IsNot Nothing Then
                Exit Sub
            End If
            ToggleSearchStatus(True)
            _notificationTimer = New System.Timers.Timer
            _notificationTimer.Enabled = True
            _notificationTimer.Interval = 5000
            AddHandler _notificationTimer.Elapsed, AddressOf ThreadSearchStatusTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stops and unhooks the timer, then drops it. Setting the field to Nothing is what allows
    ''' StartSearchStatusTimer to create a new timer later. With no timer, the call does nothing.
    ''' </summary>
    Private Sub StopSearchStatusTimer()
        Try
            If _notificationTimer Is Nothing Then
                Exit Sub
            End If
            _notificationTimer.Stop()
            _notificationTimer.Enabled = False
            RemoveHandler _notificationTimer.Elapsed, AddressOf ThreadSearchStatusTimerElapsed
            _notificationTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the timer's worker thread. BeginInvoke queues the real work onto the form's UI
    ''' thread, where the label must be changed. A disposed form is skipped, because BeginInvoke on
    ''' a disposed control throws.
    ''' </summary>
    Private Sub ThreadSearchStatusTimerElapsed()
        Try
            If IsDisposed Then
                Exit Sub
            End If

            BeginInvoke(New MethodInvoker(Sub() SearchStatusTimerElapsed()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SearchStatusTimerElapsed()
        Try
            ' Stopping the timer first means it fires only once for each StartSearchStatusTimer
            ' call, even though a System.Timers.Timer repeats by default.
            StopSearchStatusTimer()
            ToggleSearchStatus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pins the label to the bottom-right corner. x is the tool panel width minus the label width,
    ''' and y is the browser height minus the label height. For example, a 600-wide panel and a
    ''' 150-wide label give x = 450. A hidden label is left where it is.
    ''' </summary>
    Private Sub SetSearchStatusLocation()
        Try
            If Not lblSearchStatus.Visible Then Exit Sub
            lblSearchStatus.BringToFront()
            lblSearchStatus.Location = New Drawing.Point(pnlChatTool.Width - lblSearchStatus.Width, webChat.Height - lblSearchStatus.Height)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows or hides the label, and when showing it, starts a search in the main form limited to
    ''' this chat. Nothing happens if the label is already in the requested state. Only one-to-one
    ''' chats and chat rooms start a search. A group chat that is not a chat room just toggles the
    ''' label.
    ''' </summary>
    Private Sub ToggleSearchStatus(val As Boolean)
        Try
            If lblSearchStatus.Visible = val Then
                Exit Sub
            End If
            lblSearchStatus.Visible = val
            SetSearchStatusLocation()
            If val Then
                Dim xArg = GetExtendsArg()
                If Not xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    Dim searchstring As String = String.Empty
                    Dim displayname As String = String.Empty
                    If xArg.IsChatRoom Then
                        Dim objChatroom = OMDB.GetChatRoom(xArg.Key)
                        If objChatroom IsNot Nothing Then
                            displayname = objChatroom.GetRoomName
                        End If
                    Else
                        Dim User = UserCollection.GetUser(UserID(xArg.Key))
                        If User IsNot Nothing Then
                            displayname = User.Name
                        End If
                    End If
                    ' A name containing a space is wrapped in parentheses. Searching "hello" in a
                    ' chat room named Sales Team gives "hello @(Sales Team)", and in a chat with a
                    ' user named Admins it gives "hello @Admins". If no name is found, the search
                    ' text is sent alone.
                    If Not String.IsNullOrEmpty(displayname) Then
                        If displayname.Contains(" ") Then
                            searchstring = String.Format(" @({0})", displayname)
                        Else
                            searchstring = String.Format(" @{0}", displayname)
                        End If
                    End If
                    searchstring = txtSearchLog.Text & searchstring
                    frmMain.AssignAndDoSearch(searchstring)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Paints the label by hand. It fills a rounded rectangle over the client area with a light
    ''' grey at alpha 75, then draws the text in a mid grey starting 6 pixels in from the left.
    ''' </summary>
    Private Sub lblSearchStatus_Paint(sender As Object, e As PaintEventArgs) Handles lblSearchStatus.Paint
        Try
            lblSearchStatus.BackColor = Color.Transparent
            lblSearchStatus.ForeColor = Template.BACKGROUND_COLOR

            Dim rect As New RectangleF(6, 1, lblSearchStatus.Width, lblSearchStatus.Height)
            Dim rect1 As New Rectangle(lblSearchStatus.ClientRectangle.X, lblSearchStatus.ClientRectangle.Y, lblSearchStatus.Width, lblSearchStatus.ClientRectangle.Height)
            Using brush As New SolidBrush(Color.FromArgb(75, 215, 215, 215)), brush1 As New SolidBrush(Color.FromArgb(255, 170, 170, 170)), strFormat As New StringFormat()

            strFormat.Alignment = StringAlignment.Near
            Using fnt As New Font(lblSearchStatus.Font.Name, lblSearchStatus.Font.Size, FontStyle.Regular), borderPen As New Pen(Color.LightYellow, 1.0F)
                GraphicsHelper.FillRoundedRectangle(e.Graphics, rect1, brush, 10)
                e.Graphics.DrawString(lblSearchStatus.Text, lblSearchStatus.Font, brush1, rect, strFormat)
            End Using
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SplitterEX1_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitterEX1.SplitterMoved
        ' Keeps the search-status label in its corner after the splitter changes the panel sizes.
        SetSearchStatusLocation()
    End Sub
    ''' <summary>
    ''' Registers this chat's key with AutoCloseChatHelper on every call. The close timer only runs
    ''' when CLOSE_INACTIVE_CHAT is set. A Nothing argument is ignored.
    ''' </summary>
    Public Sub StartAutoCloseTimer(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then
                Exit Sub
            End If
            AutoCloseChatHelper.AddChat(xArg.Key)
            If CLOSE_INACTIVE_CHAT Then
                TmrChatclose.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while the timer is running. It then clears every chat registered with
    ''' AutoCloseChatHelper, not just this one, stops the timer and resets the given chat's close
    ''' interval to 0. If the timer is already off, nothing is cleared.
    ''' </summary>
    Public Sub StopAutoCloseTimer(xArg As ExtendsChatArgs)
        Try
            If TmrChatclose.Enabled Then
                AutoCloseChatHelper.ClearAll()
                TmrChatclose.Enabled = False
                If xArg IsNot Nothing Then
                    xArg.ChatCloseInterval = 0
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each tick passes this form and the current chat's args to ICHAT_TABS.AutoCloseTimerElapsed.
    ''' The tick handler itself closes nothing.
    ''' </summary>
    Private Sub TmrChatclose_Tick(sender As Object, e As EventArgs) Handles TmrChatclose.Tick
        Try
            Dim xArg = GetExtendsArg()
            ICHAT_TABS.AutoCloseTimerElapsed(Me, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the chat browser has been disposed, and first clears the form unless
    ''' closeForm is False. It returns False while the browser is alive.
    ''' </summary>
    Public Function IsWebBrowserDisposed(Optional closeForm As Boolean = True) As Boolean
        Try
            If webChat.IsDisposed Then
                If closeForm Then
                    ClearForm()
                End If

                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Starts the browser-side download of the files listed on the chat args for a forward, but
    ''' only when SAVE_FILE_ON_SERVER is set. The list is emptied afterwards in either case, so each
    ''' request is used once, even when the setting stops the download.
    ''' </summary>
    Private Sub DownloadForwardAutoFiles()
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing OrElse String.IsNullOrEmpty(xArg.AutoDownloadForwardFiles) Then
                Exit Sub
            End If
            If SAVE_FILE_ON_SERVER Then
                webChat.Document.InvokeScript("autodownloadfile", New String() {xArg.AutoDownloadForwardFiles})
            End If
            xArg.AutoDownloadForwardFiles = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub QueueWorkflowAutoDownload(fileHashes As String)
        Try
            ' Defers the download to the UI thread, so this can be called from a background
            ' thread. The hashes string is passed to the script unchanged.
            BeginInvoke(New MethodInvoker(Sub() DownloadWorkflowAutoFiles(fileHashes)))
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub DownloadWorkflowAutoFiles(fileHashes As String)
        Try
            ' Disposal is checked again because the form may close between queuing this call and
            ' running it.
            If IsDisposed OrElse Not SAVE_FILE_ON_SERVER Then
                Exit Sub
            End If

            webChat.Document.InvokeScript("autodownloadfile", New String() {fileHashes})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the off-the-record notice. When IsSeal is set it uses a locked padlock with an "ON"
    ''' message, otherwise an open padlock with an "OFF" message. The image is placed before the
    ''' translated text. The notice is raised through the NotificationMessage event rather than
    ''' written into the chat here.
    ''' </summary>
    Public Sub OTRNotification(xArg As ExtendsChatArgs)
        Try

            Dim img As String
            Dim message As String

            If xArg.IsSeal Then
                img = HtmlHelper.EmbedImageToSourcePath(My.Resources.lock_20, "lock_20.png")
                message = ChangeLanguageForText("Off-the-Record mode is ON")
            Else
                img = HtmlHelper.EmbedImageToSourcePath(My.Resources.lock_open_20, "lock_open_20_new.png")
                message = ChangeLanguageForText("Off-the-Record mode is OFF")
            End If
            message = HtmlHelper.EmbedImageToHtmlImage(img, "", "", "", 0, 0) & message
            RaiseNotificationMessage(xArg, message)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RaiseNotificationMessage(xArg As ExtendsChatArgs, message As String)
        RaiseEvent NotificationMessage(xArg, message)
    End Sub
    ''' <summary>
    ''' Writes a notice into the chat. It first calls DisplayDateHeader for the current time, then
    ''' appends the message inside a status box and scrolls to the bottom. Nothing is written once
    ''' the browser is disposed.
    ''' </summary>
    Private Sub OnNotificationMessage(xArg As ExtendsChatArgs, message As String)
        Try
            If webChat.IsDisposed Then
                Exit Sub
            End If
            DisplayDateHeader(xArg.Key, Now, False, False)
            AppendHtml(xArg.Key, String.Format("<div class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div></div><br />", message), "")
            ScrollToBottom(xArg, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' this method retrieve extend arg according to _sendkey Bare value
    ' if the key is not found then check with _sendKey.User value.
    Public Function GetExtendsArg() As ExtendsChatArgs
        ' With no _sendKey set, the function reaches its end and returns Nothing, so callers can
        ' receive Nothing.
        If _sendKey IsNot Nothing Then
            Dim xarg = ICHAT_TABS.GetExtendsArg(Me, _sendKey.Bare)
            If xarg Is Nothing Then
                xarg = ICHAT_TABS.GetExtendsArg(Me, _sendKey.User)
            End If

            Return xarg
        End If
    End Function

    ''' <summary>
    ''' Applies only to chats that pass ChatRoom.ValidateAdminOnlyChat. It sets the tool container
    ''' and the reminder label to val, and when searchchat is set, sets the search panel to the
    ''' opposite. An empty key or an unknown chat does nothing.
    ''' </summary>
    Private Sub HideSearchForAdminOnlyChat(prevKey As String, Optional searchchat As Boolean = False, Optional val As Boolean = True)
        Try
            If String.IsNullOrEmpty(prevKey) Then
                Exit Sub
            End If
            Dim xarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(prevKey)
            If xarg Is Nothing Then
                Exit Sub
            End If
            If ChatRoom.ValidateAdminOnlyChat(xarg) Then
                pnlChatToolContainer.Visible = val
                lblnotifyRemind.Visible = val
                If searchchat Then
                    pnlChatTool.Visible = Not val
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the unsent text of the chat being left onto its args as SendBox and updates the recent
    ''' list. The key is tried as given, then through PluginKey. Watermark text or a valid chat
    ''' command counts as no draft. An empty draft goes to ChangeDraftMsgToLastRecentMessage, and a
    ''' non-empty one goes to ChangeDraftmsginRecentTab.
    ''' </summary>
    Private Sub BackupPrevChatValues(prevKey As String)

        Try

            If String.IsNullOrEmpty(prevKey) Then
                Exit Sub
            End If
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(prevKey)
            If xArg Is Nothing Then
                xArg = ICHAT_TABS.GetExtendsArg(PluginKey(prevKey))
            End If
            If xArg Is Nothing Then
                Exit Sub
            End If


            Dim msgToSend = txtSend.Text
            If msgToSend = _waterMarkText OrElse IsValidChatCommand() Then
                msgToSend = String.Empty
            End If
            ' For a plugin chat, the plugin's own draft text replaces whatever is in the text box,
            ' when the plugin detail is found.
            If xArg.IsPlugin Then
                Dim pDetail = BrowserHelper.GetPluginDetail(xArg)
                If pDetail IsNot Nothing Then
                    msgToSend = pDetail.DraftText
                End If
            End If
            xArg.SendBox = msgToSend
            If String.IsNullOrEmpty(msgToSend) Then
                ChangeDraftMsgToLastRecentMessage(xArg)
            Else
                ChangeDraftmsginRecentTab(xArg, prevKey, msgToSend)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Records a draft for prevKey and refreshes that chat's row in the recent tab. Nothing happens
    ''' when msg is empty. It is also skipped when prevKey is still the active chat in the default
    ''' view, unless closechat is set.
    ''' </summary>
    Private Sub ChangeDraftmsginRecentTab(xArg As ExtendsChatArgs, prevKey As String, msg As String, Optional closechat As Boolean = False)
        Try
            If Not String.IsNullOrEmpty(msg) Then
                'If we close all chat then no recent tab will be shown
                'closechat is used for the condition to change the draft message when closing the chat
                If CHAT_KEY <> prevKey OrElse Not DEFAULTVIEW OrElse closechat Then
                    CollectionHelper.AddDraftMsg(prevKey, msg)
                    PREVIOUSCHAT_KEY = prevKey
                    'isurgent is always false here because the wait icon shd be displayed after unread icon
                    frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, msg, xArg.IsGroupChat, xArg.IsChatRoom, False, False, "", False, "", False, "", False, isHtml, Nothing, xArg.Name, xArg.IsRSSingleChat, True, False, False, True, False, False)

                    frmUsers.UpdateCellValue(xArg.Key)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
