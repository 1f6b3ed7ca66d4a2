' Implements part of a chat window: starring and tasking selected messages, building grouped image
' markup for chat history, a temporary search-status label, the inactive-chat close timer, in-page
' notifications, and draft and typing text shown in the recent-chats list. Most handlers first
' resolve the current chat's ExtendsChatArgs through GetExtendsArg and branch on whether it is a
' one-to-one chat, a group chat or a chat room. History rendering collects consecutive image logs
' into a list that FlushImageGroup turns into one history entry and then empties. The
' search-status label is shown by ToggleSearchStatus and hidden again five seconds later by a
' timer that marshals back to the UI thread. Every routine catches and logs its own exceptions
' instead of propagating them.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Web.HttpUtility
Imports OM
Imports OM.Common
Imports OM.Common.Mod_ExceptionHandler
Imports OM.Common.ModCommon
Imports OM.OMDB.DTO
Imports OM.OMDB.DTOsHelper
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports Newtonsoft
Imports OM.RD
Imports OM.RD.Helper

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Event Handler"

#End Region

    ''' <summary>
    ''' Stars or unstars a message and updates the context-menu item to offer the opposite action
    ''' next time. When deleteOnly is True, an unstarred message stays unstarred and the menu is not
    ''' changed.
    ''' </summary>
    Private Sub ToggleStarredMessage(messageID As String, _
                                     Optional tableName As String = "", _
                                     Optional displayName As String = "", _
                                     Optional deleteOnly As Boolean = False)
        Try

            Dim xArg = GetExtendsArg()
            Dim userid As Long
            Dim roomid As String
            ' Only one of the two ids is filled: one-to-one chats pass the peer's user id with
            ' roomid left Nothing, and group chats pass the chat key as roomid with userid left at
            ' 0.
            If xArg.MessageType <> MessageType.GroupChat Then
                userid = xArg.ToUser.UserId
            Else
                roomid = xArg.Key
            End If

            ' Whether the message is already starred decides the direction of the toggle, so a
            ' second click removes what the first one added.
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                StarredMessagesHelper.DeleteMessage(userid, roomid, messageID, False, Nothing)
                mnustarredmsg.Text = ChangeLanguageForText("Star this Message")
                mnustarredmsg.Image = My.Resources.Resources.stary
            Else
                If Not deleteOnly Then
                    StarredMessagesHelper.AddMessage(tableName, userid, roomid, messageID, displayName, False, Nothing)
                    mnustarredmsg.Text = ChangeLanguageForText("Unstar this Message")
                    mnustarredmsg.Image = My.Resources.Resources.grey_cross
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function ToFileUrl(ByVal path As String) As String
        Try
            If String.IsNullOrEmpty(path) Then
                Return ""
            End If
            Return "file:///" + path.Replace("\", "/")
        Catch ex As Exception
            Func.LogData("IsImageFile", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one grid block for two or more images, showing at most four tiles. With 6 images the
    ''' class is wa-4, tiles 0 to 3 are visible, the fourth tile also carries hidden images with
    ''' data-index 4 and 5, and an overlay reads +2. Fewer than two images give an empty string.
    ''' </summary>
    Private Function BuildImageGroupHtml(images As List(Of UserLog), xArg As ExtendsChatArgs) As String
        Try
            If images Is Nothing OrElse images.Count < 2 Then Return ""
            Dim sb As New Text.StringBuilder()
            Dim firstImage = images(0)

            Dim maxVisible As Integer = 4
            Dim totalCount As Integer = images.Count
            ' A new random key per call ties all images of this block together, so the viewer
            ' opened by openViewer can page through the whole group, hidden images included.
            Dim groupKey = "grp_" & Guid.NewGuid().ToString("N")
            ' Sender name and time come from the first image only; they are HTML-encoded because
            ' they go into attribute values.
            sb.AppendFormat("<div data-group='{0}' class='filegroup-container' un='{1}' tm='{2}'>", groupKey, System.Web.HttpUtility.HtmlEncode(firstImage.FromName), System.Web.HttpUtility.HtmlEncode(firstImage.CreatedTime.ToString()))
            ' The class suffix is the number of visible tiles, capped at 4, so the page's styles
            ' can pick a layout for 2, 3 or 4 tiles.
            Dim waCls = "wa-" & Math.Min(totalCount, maxVisible)
            sb.AppendFormat("<div class='image-group {0}'>", waCls)
            Dim i As Integer = 0
            For Each img In images
                If i >= maxVisible Then Exit For
                sb.AppendFormat("<div class='img-box'  id=""{0}"" >", System.Web.HttpUtility.HtmlEncode(img.MessageID))
                sb.AppendFormat("<img src=""{0}"" data-src=""{0}"" data-group=""{1}"" data-index=""{2}"" onerror=""errorimage(this,'png.png')"" onclick=""openViewer(this)"" />", System.Web.HttpUtility.HtmlEncode(ToFileUrl(img.FilePath)), groupKey, i)
                ' Only the last visible tile gets the overflow: the remaining images are added as
                ' hidden img elements with their real indexes, followed by the clickable count.
                If i = (maxVisible - 1) AndAlso totalCount > maxVisible Then
                    For j = maxVisible To totalCount - 1
                        sb.AppendFormat("<img src=""{0}"" data-src=""{0}"" data-group=""{1}"" data-index=""{2}"" style=""display:none"" onerror=""errorimage(this,'png.png')"" onclick=""openViewer(this)"" />", System.Web.HttpUtility.HtmlEncode(ToFileUrl(images(j).FilePath)), groupKey, j)
                    Next
                    sb.AppendFormat("<div class='more-count' data-group=""{0}"" data-index=""{1}"" onclick=""openViewer(this)"">+{2}</div>", groupKey, i, totalCount - maxVisible)

                End If
                sb.Append("</div>")


                i += 1
            Next
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString()
        Catch ex As Exception
            Func.LogData("BuildImageGroupHtml", ex)
        End Try

    End Function

    ''' <summary>
    ''' Decides by extension alone, case-insensitively, so a file is an image if it ends in jpg,
    ''' jpeg, png, gif or bmp; no file content is read.
    ''' </summary>
    Private Function IsImageFile(ByVal filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) Then Return False
            Dim ext As String = Path.GetExtension(filePath).ToLower()
            If ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png" OrElse ext = ".gif" OrElse ext = ".bmp" Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Func.LogData("BuildImageGroupHtml", ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the collected images out as one history entry and empties the list so the caller can
    ''' start a new group. Several images use the grid markup; a single image uses the normal
    ''' file-log markup. Both paths take the date, sender, ids and flags from the first entry.
    ''' </summary>
    Private Sub FlushImageGroup(ByRef imageGroup As List(Of UserLog), ByRef sbLogs As StringBuilder, xArg As ExtendsChatArgs)
        Try
            ' An empty group writes nothing, so callers can flush at any boundary without checking
            ' first.
            If imageGroup.Count = 0 Then Exit Sub
            Dim isFileMode As Boolean = False
            Dim img As String
            If imageGroup.Count > 1 Then
                img = BuildImageGroupHtml(imageGroup, xArg)
                Dim _fileLog As UserLog = imageGroup(0)
                sbLogs.Append(ShowHistoryinChat(xArg, ToDateTime(_fileLog.CreatedTime), _
                       _fileLog.UserID.Value, _
                       _fileLog.Type, _fileLog.ToName, _fileLog.FromName, "", _
                       _fileLog.MessageID, img, _
                       _fileLog.IsUnread.Value, _fileLog.IsEdit, False, "", "", _fileLog.IsDelivered, _
                       _fileLog.IsServerDelivered, False, False, "", False, _fileLog.MsgFormat, _
                       _fileLog.ReplyMessageID, "", False, _fileLog.AcknowledgedUsers, _fileLog.IsAcknowledged, Nothing, False, _fileLog.FileDescription, False, _
                       _fileLog.FileMode, _fileLog.RemoteServerID, _fileLog.ReactedUsers, _fileLog.VotedUsers))
            Else
                Dim _fileLog As UserLog = imageGroup(0)
                img = GetFileLogHtml(xArg, ToDateTime(_fileLog.CreatedTime), _fileLog.FileName, _
                                             _fileLog.FilePath, _fileLog.FileMode, _
                                             _fileLog.FromName, _fileLog.MessageID, _fileLog.ImageWidth, _fileLog.ImageHeight, _fileLog.UserID, _fileLog.Type, "", "", "", False, _fileLog.Subject)

                sbLogs.Append(ShowHistoryinChat(xArg, ToDateTime(_fileLog.CreatedTime), _
                         _fileLog.UserID.Value, _
                         _fileLog.Type, _fileLog.ToName, _fileLog.FromName, "", _
                         _fileLog.MessageID, img, _
                         _fileLog.IsUnread.Value, _fileLog.IsEdit, False, "", "", _fileLog.IsDelivered, _
                         _fileLog.IsServerDelivered, False, False, "", False, _fileLog.MsgFormat, _
                         _fileLog.ReplyMessageID, "", False, _fileLog.AcknowledgedUsers, _fileLog.IsAcknowledged, Nothing, False, _fileLog.FileDescription, False, _
                         _fileLog.FileMode, _fileLog.RemoteServerID, _fileLog.ReactedUsers, _fileLog.VotedUsers))
            End If
            ' Clearing happens only after a successful append; if an exception is thrown, the
            ' group keeps its items.
            imageGroup.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stars the selected message. For a forwarded message the parent id, date and name replace the
    ''' shown ones where present, so the star points at the original message.
    ''' </summary>
    Private Sub mnustarredmsg_Click(sender As Object, e As EventArgs) Handles mnustarredmsg.Click
        Try
            Dim G = GetSelectMessageDetails(False)
            If Not G.IsValid Then
                Exit Sub
            End If

            Dim orgMessageID = G.OrgMessageID
            Dim orgmsgdate = G.MessageDate
            Dim orgDisplayName = G.DisplayName
            If G.IsForward Then
                If Not String.IsNullOrEmpty(G.ParentID) Then orgMessageID = G.ParentID
                If Not String.IsNullOrEmpty(G.ParentDate) Then orgmsgdate = G.ParentDate
                If Not String.IsNullOrEmpty(G.ParentName) Then orgDisplayName = G.ParentName
            End If

            ' The log table is derived from the message date, so the star record can locate the
            ' message in the log store.
            Dim tableName As String = OMLogDB.CTableName(ToDateTime(orgmsgdate))
            ToggleStarredMessage(orgMessageID, tableName, orgDisplayName, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the selected message into a task. Both ends default to the user's own jid; in
    ''' one-to-one chats the direction depends on whether the selected message's display name is the
    ''' user's own. Chat rooms pass the room key instead, and group chats that are not rooms keep
    ''' both ends as the user.
    ''' </summary>
    Private Sub mnuCreateAsTask_Click(sender As Object, e As EventArgs)
        Try
            Dim G = GetSelectMessageDetails(False)
            If Not G.IsValid Then
                Exit Sub
            End If
            Dim xArg = GetExtendsArg()
            Dim fromJid As Jid = ExClient.Client().MyJid
            Dim toJid As Jid = ExClient.Client().MyJid
            Dim roomkey As String = String.Empty
            If xArg.IsChatRoom Then
                roomkey = xArg.Key
            ElseIf xArg.IsGroupChat = False Then
                If G.DisplayName = ExClient.Client().Displayname Then
                    fromJid = ExClient.Client().MyJid
                    toJid = xArg.SendKey
                Else
                    fromJid = xArg.SendKey
                    toJid = ExClient.Client().MyJid
                End If
            End If
            ' The content is passed through FullReplaceMessage before it is handed to
            ' CreateMessageAsTask.
            G.Content = StringHelper.FullReplaceMessage(G.Content)
            Actions.CreateMessageAsTask(fromJid, toJid, G.Content, roomkey, xArg.Key, xArg.IsChatRoom)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the log viewer for this chat with the current search text. The boolean arguments and
    ''' the two 1/1/1900 date values are passed as shown.
    ''' </summary>
    Private Sub lblStarredMsg_Click(sender As Object, e As EventArgs) Handles lblStarredMsg.Click
        Try
            Actions.OpenViewLogForm(GetExtendsArg(), "", txtSearchLog.Text, True, True, False, False, #1/1/1900#, #1/1/1900#, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the search-status label and starts a single five-second timer. If a timer already
    ''' exists, the call returns at once, so repeated calls neither restart the countdown nor repeat
    ''' the search.
    ''' </summary>
    Private Sub StartSearchStatusTimer()
        Try
            If _notificationTimer IsNot Nothing Then Exit Sub
            ToggleSearchStatus(True)
            _notificationTimer = New System.Timers.Timer()
            _notificationTimer.Enabled = True
            _notificationTimer.Interval = 5000
            ' A parameterless method can handle Elapsed because Visual Basic allows relaxed
            ' delegate conversion.
            AddHandler _notificationTimer.Elapsed, AddressOf ThreadSearchStatusTimerElapsed
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Stops and detaches the timer and sets the field to Nothing, which lets
    ''' StartSearchStatusTimer create a new one later.
    ''' </summary>
    Private Sub StopSearchStatusTimer()
        Try
            If _notificationTimer Is Nothing Then Exit Sub
            _notificationTimer.Stop()
            _notificationTimer.Enabled = False
            RemoveHandler _notificationTimer.Elapsed, AddressOf ThreadSearchStatusTimerElapsed
            _notificationTimer = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the work is posted to the UI
    ''' thread with BeginInvoke. A disposed form is skipped because BeginInvoke would fail on it.
    ''' </summary>
    Private Sub ThreadSearchStatusTimerElapsed()
        Try
            If Me.IsDisposed Then Exit Sub
            BeginInvoke(New MethodInvoker(Sub() SearchStatusTimerElapsed()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Runs on the UI thread on the first tick. It stops the timer before hiding the label, so the
    ''' repeating timer fires its handler only once.
    ''' </summary>
    Private Sub SearchStatusTimerElapsed()
        Try
            StopSearchStatusTimer()
            ToggleSearchStatus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Pins the label to the bottom-right corner. With a tool panel 600 wide, a label 150 by 20 and
    ''' a browser 400 high, it goes to (450, 380). A hidden label is not moved.
    ''' </summary>
    Private Sub SetSearchStatusLocation()
        Try
            If Not lblSearchStatus.Visible Then Exit Sub
            lblSearchStatus.BringToFront()
            lblSearchStatus.Location = New Point(pnlChatTool.Width - lblSearchStatus.Width, webChat.Height - lblSearchStatus.Height)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Shows or hides the status label. When shown, it also starts a global search that is narrowed
    ''' to this chat. Calling it with the current visibility does nothing, which avoids repeating
    ''' the search.
    ''' </summary>
    Private Sub ToggleSearchStatus(val As Boolean)
        Try
            If lblSearchStatus.Visible = val Then Exit Sub
            lblSearchStatus.Visible = val
            SetSearchStatusLocation()
            If val Then
                Dim x = GetExtendsArg()
                ' Group chats that are not chat rooms show the label but start no search, because
                ' no single name is available to narrow it.
                If x.IsGroupChat AndAlso Not x.IsChatRoom Then Exit Sub
                Dim searchtext As String = String.Empty
                Dim displayName As String = String.Empty
                If x.IsChatRoom Then
                    Dim room = OMDB.GetChatRoom(x.Key)
                    If room IsNot Nothing Then
                        displayName = room.GetRoomName
                    End If
                Else
                    Dim user = UserCollection.GetUser(UserID(x.Key))
                    If user IsNot Nothing Then
                        displayName = user.Name
                    End If
                End If
                ' Names with a space are wrapped in parentheses. With search text "hello", room
                ' "Team A" gives "hello @(Team A)", and user "Bob" gives "hello @Bob". An unknown
                ' name leaves just the typed text.
                If Not String.IsNullOrEmpty(displayName) Then
                    If displayName.Contains(" ") Then
                        searchtext = String.Format(" @({0})", displayName)
                    Else
                        searchtext = String.Format(" @{0}", displayName)
                    End If
                End If
                searchtext = txtSearchLog.Text & searchtext
                frmMain.AssignAndDoSearch(searchtext)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Draws the label itself: a rounded rectangle filled with a translucent light grey (alpha 75)
    ''' and radius 10, then the text in opaque grey, offset 6 pixels right and 1 down.
    ''' </summary>
    Private Sub lblSearchStatus_Paint(sender As Object, e As PaintEventArgs) Handles lblSearchStatus.Paint
        Try
            lblSearchStatus.BackColor = Color.Transparent
            lblSearchStatus.ForeColor = Template.BACKGROUND_COLOR
            Dim stringRect = New RectangleF(6, 1, lblSearchStatus.Width, lblSearchStatus.Height)
            Dim sbrushWhite = New SolidBrush(Color.FromArgb(75, 215, 215, 215))
            Dim sbrushGrey = New SolidBrush(Color.FromArgb(255, 170, 170, 170))
            Dim sf As New StringFormat()
            sf.Alignment = StringAlignment.Near
            Dim newFont = New Font(lblSearchStatus.Font.Name, lblSearchStatus.Font.Size, FontStyle.Regular)
            Using pen As New Pen(Color.LightYellow, 1)
                GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(lblSearchStatus.ClientRectangle.X, lblSearchStatus.ClientRectangle.Y, lblSearchStatus.Width, lblSearchStatus.ClientRectangle.Height), sbrushWhite, 10)
                e.Graphics.DrawString(lblSearchStatus.Text, lblSearchStatus.Font, sbrushGrey, stringRect, sf)
            End Using
            sbrushWhite.Dispose()
            sbrushGrey.Dispose()
            sf.Dispose()
            newFont.Dispose()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the status label anchored to the corner after the splitter changes the browser's size.
    ''' </summary>
    Private Sub SplitterEX1_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitterEX1.SplitterMoved
        SetSearchStatusLocation()
    End Sub

    ''' <summary>
    ''' Registers this chat with the auto-close helper every time, but enables the tick timer only
    ''' when closing inactive chats is switched on.
    ''' </summary>
    Public Sub StartAutoCloseTimer(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            Call AutoCloseChatHelper.AddChat(xArg.Key)
            If CLOSE_INACTIVE_CHAT Then
                TmrChatclose.Enabled = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears every chat registered with the helper, not only this one. The timer and the chat's
    ''' interval are reset only if the timer was running; a null xArg still stops the timer.
    ''' </summary>
    Public Sub StopAutoCloseTimer(xArg As ExtendsChatArgs)
        Try
            If TmrChatclose.Enabled Then
                Call AutoCloseChatHelper.ClearAll()
                TmrChatclose.Enabled = False
                If xArg Is Nothing Then Exit Sub
                xArg.ChatCloseInterval = 0
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each tick hands the current chat to the tab manager, which decides whether to close it.
    ''' </summary>
    Private Sub TmrChatclose_Tick(sender As System.Object, e As System.EventArgs) Handles TmrChatclose.Tick
        Try
            Dim xArg = GetExtendsArg()
            ICHAT_TABS.AutoCloseTimerElapsed(Me, xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the chat browser is gone. By default it also clears the form, so callers can
    ''' return early on True.
    ''' </summary>
    Public Function IsWebBrowserDisposed(Optional closeForm As Boolean = True) As Boolean
        Try
            If webChat.IsDisposed Then
                If closeForm Then ClearForm()
                Return True
            End If
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Hands the pending forwarded-file list to the page script only when files are saved on the
    ''' server. The pending value is cleared either way, so each list is processed at most once.
    ''' </summary>
    Private Sub DownloadForwardAutoFiles()
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing OrElse String.IsNullOrEmpty(xArg.AutoDownloadForwardFiles) Then Exit Sub
            If SAVE_FILE_ON_SERVER Then
                webChat.Document.InvokeScript("autodownloadfile", New String() {xArg.AutoDownloadForwardFiles})
            End If
            xArg.AutoDownloadForwardFiles = String.Empty
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Announces the off-the-record state with a closed or open lock icon placed in front of the
    ''' localized text. The message goes out through the NotificationMessage event rather than being
    ''' drawn directly.
    ''' </summary>
    Public Sub OTRNotification(xArg As ExtendsChatArgs)
        Try
            Dim Message As String
            Dim img As String
            If xArg.IsSeal Then
                img = HtmlHelper.EmbedImageToSourcePath(My.Resources.lock_20, "lock_20.png")
                Message = ChangeLanguageForText("Off-the-Record mode is ON")
            Else
                img = HtmlHelper.EmbedImageToSourcePath(My.Resources.lock_open_20, "lock_open_20_new.png")
                Message = ChangeLanguageForText("Off-the-Record mode is OFF")
            End If
            Message = HtmlHelper.EmbedImageToHtmlImage(img, "", "", "", 0, 0) & Message
            RaiseNotificationMessage(xArg, Message)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RaiseNotificationMessage(ByVal xArg As ExtendsChatArgs, ByVal message As String)
        RaiseEvent NotificationMessage(xArg, message)
    End Sub

    ''' <summary>
    ''' Renders a notification into the page: a date header for the current time if needed, the
    ''' message inside alert-status markup, then a scroll to the bottom. The message is inserted as
    ''' HTML, which lets it carry the embedded lock image.
    ''' </summary>
    Private Sub OnNotificationMessage(ByVal xArg As ExtendsChatArgs, ByVal message As String)
        Try
            If webChat.IsDisposed Then Exit Sub
            DisplayDateHeader(xArg.Key, Now, False, False)
            AppendHtml(xArg.Key, String.Format("<div class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div></div><br />", message), "")
            ScrollToBottom(xArg, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Finds this window's chat arguments by the bare jid first, then by the user part. It returns
    ''' Nothing when no send key is set or neither lookup matches.
    ''' </summary>
    Public Function GetExtendsArg() As ExtendsChatArgs
        If _sendKey Is Nothing Then Return Nothing
        Dim xTemp As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, _sendKey.Bare)
        If xTemp Is Nothing Then
            xTemp = ICHAT_TABS.GetExtendsArg(Me, _sendKey.User)
        End If
        Return xTemp
    End Function

    ''' <summary>
    ''' Acts only on admin-only chats: it sets the tool container and reminder label to val. When
    ''' searchchat is set, the chat tool panel gets the opposite visibility.
    ''' </summary>
    Private Sub HideSearchForAdminOnlyChat(prevKey As String, Optional searchchat As Boolean = False, Optional val As Boolean = True)
        Try
            If String.IsNullOrEmpty(prevKey) Then Exit Sub
            Dim xArg = ICHAT_TABS.GetExtendsArg(prevKey)
            If xArg Is Nothing Then Exit Sub
            If ChatRoom.ValidateAdminOnlyChat(xArg) Then
                pnlChatToolContainer.Visible = val
                lblnotifyRemind.Visible = val
                If searchchat Then
                    pnlChatTool.Visible = Not val
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the send box of the chat being left as its draft. Watermark text and chat commands
    ''' count as empty, and plugin chats take the draft from their plugin details instead. An empty
    ''' draft restores the last recent message in the list; otherwise the draft is recorded.
    ''' </summary>
    Private Sub BackupPrevChatValues(prevKey As String)
        Try
            If String.IsNullOrEmpty(prevKey) Then Exit Sub
            Dim xArg = ICHAT_TABS.GetExtendsArg(prevKey)
            If xArg Is Nothing Then xArg = ICHAT_TABS.GetExtendsArg(PluginKey(prevKey))
            If xArg Is Nothing Then Exit Sub
            Dim prevMsg As String = txtSend.Text
            If prevMsg = _waterMarkText OrElse IsValidChatCommand() Then
                prevMsg = String.Empty
            End If
            If xArg.IsPlugin Then
                Dim pD = BrowserHelper.GetPluginDetail(xArg)
                If pD IsNot Nothing Then
                    prevMsg = pD.DraftText
                End If
            End If

            ' SendBox is set before the recent list is updated, so switching back to this chat can
            ' restore the text.
            xArg.SendBox = prevMsg
            If String.IsNullOrEmpty(prevMsg) Then
                ChangeDraftMsgToLastRecentMessage(xArg)
            Else
                ChangeDraftmsginRecentTab(xArg, prevKey, prevMsg, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records a non-empty draft and shows it in the recent list only when the key is not the
    ''' current chat, the default view is off, or the chat is closing. PREVIOUSCHAT_KEY is updated
    ''' in that same case only.
    ''' </summary>
    Private Sub ChangeDraftmsginRecentTab(xArg As ExtendsChatArgs, prevKey As String, msg As String, Optional closechat As Boolean = False)
        Try
            If Not String.IsNullOrEmpty(msg) Then
                If CHAT_KEY <> prevKey OrElse ModCommon.DEFAULTVIEW = False OrElse closechat Then
                    CollectionHelper.AddDraftMsg(prevKey, msg)
                    PREVIOUSCHAT_KEY = prevKey
                    frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, msg, xArg.IsGroupChat, xArg.IsChatRoom, _
                                                     False, False, "", False, "", False, "", False, isHtml, Nothing, xArg.Name, xArg.IsRSSingleChat, _
                                                     True, False, False, True, False, False)
                    frmUsers.UpdateCellValue(xArg.Key)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the chat as typing in the recent list. One-to-one chats show only the localized Typing
    ''' text. Group chats and rooms build a comma-separated list of typing names from the row's
    ''' current text.
    ''' </summary>
    Private Sub ShowTypingmsginRecentTab(xArg As ExtendsChatArgs, displayName As String, mType As protocol.client.MessageType, Optional isTypingFromMobile As Boolean = False, Optional isTimer As Boolean = True)
        Try

            Dim msg As String = ""
            CollectionHelper.AddTypingMsg(xArg.Key)
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Dim r = RecentCollection.GetRecent(xArg.Key)
                If r IsNot Nothing AndAlso r.istyping Then
                    msg = r.lastmsg
                End If
                ' The Typing suffix is removed and the list is wrapped in commas so that whole
                ' names are compared. If the row shows "Ann Typing..." and Bob types, ", Ann,"
                ' does not contain ", Bob,", so the row becomes "Ann, Bob Typing...". If Ann types
                ' again, the text stays the same.
                Dim m = msg.Replace(" " & ChangeLanguageForText("Typing..."), "")
                If Not String.Format(", {0},", m).Contains(String.Format(", {0},", displayName)) AndAlso Not String.Format(", {0},", m).Contains(String.Format(", {0},", displayName)) Then
                    If Not String.IsNullOrEmpty(m) AndAlso m.Split(CChar(",")).Count > 0 Then
                        m = String.Format("{0}, {1} {2}", m, displayName, ChangeLanguageForText("Typing..."))
                    Else
                        m = String.Format("{0} {1}", displayName, ChangeLanguageForText("Typing..."))
                    End If
                    msg = m
                End If
            Else
                msg = ChangeLanguageForText("Typing...")
            End If
            frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, msg, xArg.IsGroupChat, xArg.IsChatRoom, _
                                             False, False, "", False, "", False, "", False, isHtml, Nothing, xArg.Name, xArg.IsRSSingleChat, _
                                             True, False, False, False, True, False)
            frmUsers.UpdateCellValue(xArg.Key)
            ' The typing timer starts only when isTimer is True; by default it is.
            If isTimer Then
                frmUsers.StartTypingMessageTimer()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
