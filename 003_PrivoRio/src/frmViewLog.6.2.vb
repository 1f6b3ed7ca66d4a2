' Handles the log viewer's menu, toolbar and tab actions, and pushes theme, reaction and poll
' updates into the embedded web page. Most message actions start from GetSelectMessageDetails to
' read the message under the cursor, then act on its content or open a reply dialog. Page changes
' go through webViewLog.Document.InvokeScript with named script functions such as selectelement,
' appendbodyclassname or updatepollvote. The seven gallery filter flags are shared state: the
' gallery menu sets them through search keywords, UnCheckGalleryMenu clears them, and
' HaveFilterSearch and CanAutoLoad read them. Each handler catches and logs its own exceptions so
' no failure leaves the UI event.
Imports System.IO
Imports System.Web
Imports OM.OMDB.DTO
Imports OM.OMDB.Modcommon
Imports OM.Common
Imports OM.Common.Client
Imports OM.Common.Crypt
Imports OM.Common.File
Imports OM.Common.Utilities.Compress
Imports OM.File.Helper
Imports OM.Common.Languages
Imports OM.Common.Modcommon
Imports OM.Common.Packet
Imports OM.Common.Packet.PacketDefinition.Enumeration
Imports OM.Common.Utilities.Path
Imports OM.Controls
Imports OM.File
Imports OM.Helpers
Imports OM.Packet
Imports OM.Plugin
Imports OM.StringHelper
Imports OM.User.UserInfo
Imports PrivoRio.File
Imports PrivoRio.Packet
Imports mshtml
Imports OM.Common.Utilities
Imports Newtonsoft.Json
Imports OM.Common.Text.Utilities
Imports OM.OMDB

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Resolves the selected message and loads its original log record to learn the conversation.
    ''' It then builds the sender and recipient Jids and shows frmReplyMessage modally, with the
    ''' message highlighted in the page while the dialog is open.
    ''' </summary>
    Private Sub mnuReplyPrivateMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyPrivateMessage.Click
        Try
            Try
                ' Nothing is replied to unless an element is active in the page.
                If _activeElement Is Nothing Then Return

                Dim message As String = String.Empty
                Dim messageID As String = String.Empty
                Dim senderName As String = String.Empty
                Dim messageDate As String = String.Empty
                Dim isFileEx As Boolean
                ' An invalid selection ends the handler without any message to the user.
                Dim selectedMessage = GetSelectMessageDetails(False)
                If Not selectedMessage.IsValid Then Return

                message = selectedMessage.Content
                senderName = selectedMessage.DisplayName
                messageID = selectedMessage.MessageID
                messageDate = selectedMessage.MessageDate
                isFileEx = selectedMessage.IsFile

                message = StringHelper.ReplaceMessageForSave(message)

                ' For a file message that is not a drive file, the content is a file URI and is
                ' swapped for its local path. If the conversion throws, localPath stays Nothing
                ' and File.Exists returns False, so a missing or unconvertible file also ends the
                ' handler.
                If isFileEx AndAlso (Not selectedMessage.IsDriveFile) Then
                    Dim localPath As String
                    Try
                        localPath = Func.ConvertFileUriToLocalPath(message)
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                    If Not System.IO.File.Exists(localPath) Then Return
                    message = localPath
                End If

                Dim orgMessageId = selectedMessage.OrgMessageID

                'Parent Message id is avaiable means reply to the reply message
                If Not String.IsNullOrEmpty(selectedMessage.ParentID) Then orgMessageId = selectedMessage.ParentID

                ' The log table is chosen by date: drive files use the original message date,
                ' other messages use the shown message date. The record is then found by
                ' orgMessageId, and no record means no reply.
                Dim logMsg = Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(CDate(IIf(selectedMessage.IsDriveFile, selectedMessage.OrgMessageDate.ToDateTime, messageDate.ToDateTime))), 0, orgMessageId, String.Empty, False, False, False, 0)
                If logMsg Is Nothing Then Return

                ' Fills in the resolved id when the selection had none, so the selectelement call
                ' and frmReplyMessage.Init below receive the same id used for the lookup.
                If String.IsNullOrEmpty(selectedMessage.OrgMessageID) Then selectedMessage.OrgMessageID = orgMessageId

                Dim sb As String = frmMain.GetFilterUsersList()
                If String.IsNullOrEmpty(sb) Then
                    Dim mID = logMsg.UserID.Value
                    sb = mID.ToString()
                Else
                    sb = String.Format("{0};{1}", sb, logMsg.UserID)
                End If

                ' The form can be closed while the log lookup runs, so the handler stops before
                ' touching webViewLog.
                If IsDisposed = True Then Return

                'To get the original message above the selected message we need to pass the orgmessageid. to get the right one
                If Not String.IsNullOrEmpty(selectedMessage.OrgMessageID) Then webViewLog.Document.InvokeScript("selectelement", New String() {messageID})
                Dim user As LUser
                Dim senderJid As Jid
                If Not logMsg.IsChatRoom = True AndAlso (Not logMsg.IsGroupChat = True) Then
                    Dim mID = logMsg.UserID.Value
                End If
                senderName = StringHelper.DecodeEscapeSingleQuotes(senderName)
                ' For drive files the name looked up is the shared file's sender. If no user
                ' matches the name, senderJid stays Nothing and is passed to the dialog as such.
                Dim sSenderName = IIf(selectedMessage.IsDriveFile, selectedMessage.SharedFileSender, senderName)
                user = UserCollection.GetUserByName(CStr(sSenderName))
                If user IsNot Nothing Then
                    senderJid = user.JKey
                End If
                Dim recipientJid As Jid
                ' Chat rooms and group chats are addressed by the group key together with this
                ' client's display name. One-to-one logs are addressed by the log's user id, and
                ' without a resolved recipient no dialog is shown.
                If logMsg.IsChatRoom OrElse logMsg.IsGroupChat Then
                    recipientJid = CreateJID(logMsg.GroupChatKey, ExClient.Client().Displayname)
                Else
                    Dim recipient = UserCollection.GetUser(CInt(logMsg.UserID.Value))
                    If recipient IsNot Nothing Then
                        recipientJid = recipient.JKey
                    End If
                End If

                If recipientJid Is Nothing Then Return

                Dim frmReply = New frmReplyMessage
                frmReply.Init(recipientJid, selectedMessage.OrgMessageID, senderName, message, messageDate, isFileEx, logMsg.IsChatRoom.Value, logMsg.IsGroupChat.Value, True, senderJid, selectedMessage.IsDriveFile, False, selectedMessage.CreatedName)
                frmReply.ShowDialog()
                ' A form shown with ShowDialog is not disposed when it closes, so it is disposed
                ' here explicitly.
                frmReply.Dispose()

                ' Removes the highlight added before the dialog. The disposal check is needed
                ' because the viewer may have closed while the modal dialog was open.
                If Not webViewLog.IsDisposed Then webViewLog.Document.InvokeScript("unselectelement", New String() {messageID})
            Catch ex As Exception
                LogData(ex)
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the file named by the selected message's content. Selections that are missing, invalid
    ''' or not file messages are ignored.
    ''' </summary>
    Private Sub mnuOpenFileFolder_Click(sender As Object, e As EventArgs) Handles mnuOpenFileFolder.Click
        Try
            Dim selectedMessage = GetSelectMessageDetails(False)
            If selectedMessage Is Nothing OrElse Not selectedMessage.IsValid OrElse (Not selectedMessage.IsFile) Then Return
            HtmlHelper.OpenFile(selectedMessage.Content, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hands the selected file message's content to HelperHtml's move routine. The same selection
    ''' checks as opening a file apply.
    ''' </summary>
    Private Sub mnuMoveFile_Click(sender As Object, e As EventArgs) Handles mnuMoveFile.Click
        Try
            Dim selectedMessage = GetSelectMessageDetails(False)
            If selectedMessage Is Nothing OrElse Not selectedMessage.IsValid OrElse (Not selectedMessage.IsFile) Then Return
            HtmlHelper.MoveFile(selectedMessage.Content)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the checks on all eight gallery menu items and the seven filter flags that
    ''' HaveFilterSearch reads; mnuAll has no flag of its own. The search box is emptied unless the
    ''' caller passes False.
    ''' </summary>
    Private Sub UnCheckGalleryMenu(Optional clearSearchValue As Boolean = True)
        Try
            mnuAll.Checked = False
            mnuImage.Checked = False
            mnuVideo.Checked = False
            mnuWordEXCELPDF.Checked = False
            mnuLinks.Checked = False
            mnuStarred.Checked = False
            mnuPolls.Checked = False
            mnuOthers.Checked = False
            IsImagesOnly = False
            IsVideoOnly = False
            IsWordExcelPDFOnly = False
            IsOthersOnly = False
            IsLinkOnly = False
            IsPollOnly = False
            IsStarSearch = False
            If clearSearchValue Then txtFilterSearch.TBox.Text = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblGallery_Click(sender As Object, e As EventArgs) Handles lblGallery.Click
        Try
            ' Drops the gallery menu 30 pixels below the label's top-left corner.
            mnuGallery.Show(lblGallery, New Point(0, 30))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each gallery item returns early when it is already checked, so picking it again does not
    ''' re-run the search. Otherwise it writes a "days:all is:&lt;kind&gt;" keyword; for example,
    ''' this item writes "days:all is:AllFile".
    ''' </summary>
    Private Sub mnuAll_Click(sender As Object, e As EventArgs) Handles mnuAll.Click
        Try
            If mnuAll.Checked Then Return

            AssignSearchKeyword("days:all is:AllFile", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuWordEXCELPDF_Click(sender As Object, e As EventArgs) Handles mnuWordEXCELPDF.Click
        Try
            If mnuWordEXCELPDF.Checked Then Return

            AssignSearchKeyword("days:all is:wordexcelpdf", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuOthers_Click(sender As Object, e As EventArgs) Handles mnuOthers.Click
        Try
            If mnuOthers.Checked Then Return

            AssignSearchKeyword("days:all is:others", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuLinks_Click(sender As Object, e As EventArgs) Handles mnuLinks.Click
        Try
            If mnuLinks.Checked Then Return

            AssignSearchKeyword("days:all is:Link", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuPolls_Click(sender As Object, e As EventArgs) Handles mnuPolls.Click
        Try
            If mnuPolls.Checked Then Return

            AssignSearchKeyword("days:all is:Poll", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuImage_Click(sender As Object, e As EventArgs) Handles mnuImage.Click
        Try
            If mnuImage.Checked Then Return

            AssignSearchKeyword("days:all is:Image", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuStarred_Click(sender As Object, e As EventArgs) Handles mnuStarred.Click
        Try
            If mnuStarred.Checked Then Return

            AssignSearchKeyword("days:all is:Starred", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The video item's keyword kind is AudioVideo.
    ''' </summary>
    Private Sub mnuVideo_Click(sender As Object, e As EventArgs) Handles mnuVideo.Click
        Try
            If mnuVideo.Checked Then Return

            AssignSearchKeyword("days:all is:AudioVideo", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each hover and leave pair swaps a label between its highlighted and normal icon.
    ''' </summary>
    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.Resources.closegc1
    End Sub
    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.Resources.closegc
    End Sub


    Private Sub lblSearchDown_MouseHover(sender As Object, e As EventArgs) Handles lblSearchDown.MouseHover
        lblSearchDown.Image = My.Resources.Resources.downarrow2_blue
    End Sub
    Private Sub lblSearchDown_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchDown.MouseLeave
        lblSearchDown.Image = My.Resources.Resources.downarrow2
    End Sub

    Private Sub lblSearchUp_MouseHover(sender As Object, e As EventArgs) Handles lblSearchUp.MouseHover
        lblSearchUp.Image = My.Resources.Resources.uparrow2_blue
    End Sub
    Private Sub lblSearchUp_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchUp.MouseLeave
        lblSearchUp.Image = My.Resources.Resources.uparrow2
    End Sub

    Private Sub lblDeleteLog_MouseHover(sender As Object, e As EventArgs) Handles lblDeleteLog.MouseHover
        lblDeleteLog.Image = My.Resources.Resources.delete2_blue
    End Sub
    Private Sub lblDeleteLog_MouseLeave(sender As Object, e As EventArgs) Handles lblDeleteLog.MouseLeave
        lblDeleteLog.Image = My.Resources.Resources.delete2
    End Sub

    Private Sub lblGallery_MouseHover(sender As Object, e As EventArgs) Handles lblGallery.MouseHover
        lblGallery.Image = My.Resources.Resources.gallery3_b
    End Sub
    Private Sub lblGallery_MouseLeave(sender As Object, e As EventArgs) Handles lblGallery.MouseLeave
        lblGallery.Image = My.Resources.Resources.gallery3
    End Sub
    Private Sub lblPrintLog_MouseHover(sender As Object, e As EventArgs) Handles lblPrintLog.MouseHover
        lblPrintLog.Image = My.Resources.Resources.print_blue
    End Sub
    Private Sub lblPrintLog_MouseLeave(sender As Object, e As EventArgs) Handles lblPrintLog.MouseLeave
        lblPrintLog.Image = My.Resources.Resources.print_grey
    End Sub

    Private Sub lblSearchIcon_MouseHover(sender As Object, e As EventArgs) Handles lblSearchIcon.MouseHover
        lblSearchIcon.Image = My.Resources.Resources.search_icon_3_blue
    End Sub
    Private Sub lblSearchIcon_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchIcon.MouseLeave
        lblSearchIcon.Image = My.Resources.Resources.search_icon_3
    End Sub

    ''' <summary>
    ''' Both tab flags are cleared before a tab click sets its own, so at most one tab is marked
    ''' selected.
    ''' </summary>
    Private Sub ResetTabSelected()
        Try
            _isCentralLogTabSelected = False
            _isMyLogTabSelected = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblCentralLog_Click(sender As Object, e As EventArgs) Handles lblCentralLog.Click
        Try
            ' Clicking the tab that is already selected does nothing, unless a gallery filter is
            ' active; in that case the search is run again.
            If _isCentralLogTabSelected AndAlso Not HaveFilterSearch() Then Return
            ResetTabSelected()
            _isCentralLogTabSelected = True
            ' Grays the other tab's label, then repaints both labels before the search runs.
            lblMyLog.ForeColor = Color.Gray
            lblMyLog.Refresh()
            lblCentralLog.Refresh()
            SearchFilter()
            ' A manager role ("M") without IS_MANAGER_FOR_ALL can only pick single users in the
            ' central log. Everyone else, and every user in My Log, can pick from all entries.
            If ExClient.Client().Role = "M" AndAlso Not IS_MANAGER_FOR_ALL Then
                cboSearchUser.SearchType = UserSearchListDropdown.UserSearchType.UserOnly
            Else
                cboSearchUser.SearchType = UserSearchListDropdown.UserSearchType.All
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblMyLog_Click(sender As Object, e As EventArgs) Handles lblMyLog.Click
        Try
            If _isMyLogTabSelected AndAlso Not HaveFilterSearch() Then Return
            ResetTabSelected()
            _isMyLogTabSelected = True
            lblCentralLog.ForeColor = Color.Gray
            lblMyLog.Refresh()
            lblCentralLog.Refresh()
            SearchFilter()
            cboSearchUser.SearchType = UserSearchListDropdown.UserSearchType.All
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when any one of the seven gallery filter flags is set.
    ''' </summary>
    Private Function HaveFilterSearch() As Boolean
        Return IsLinkOnly OrElse IsImagesOnly OrElse IsWordExcelPDFOnly OrElse IsVideoOnly OrElse IsStarSearch OrElse IsPollOnly OrElse IsOthersOnly
    End Function

    ''' <summary>
    ''' Auto-loading is allowed only with an empty search and no gallery filter. If the check
    ''' throws, ret keeps its default of False.
    ''' </summary>
    Private Function CanAutoLoad() As Boolean
        Dim ret As Boolean
        Try
            ret = Not IsSearchTextAvailable() AndAlso Not HaveFilterSearch()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' If either class name is non-empty, the body classes are swapped in the page. When both are
    ''' empty, the font style is reapplied instead; for example, ("", "x") swaps classes, while ("",
    ''' "") only restyles fonts.
    ''' </summary>
    Private Sub OnChatBubbleChange(ByVal oldClass As String, ByVal newClass As String)
        Try
            If Not String.IsNullOrEmpty(oldClass) OrElse Not String.IsNullOrEmpty(newClass) Then AppendBodyClassName(oldClass, newClass)
            If String.IsNullOrEmpty(oldClass) AndAlso String.IsNullOrEmpty(newClass) Then AppendFontStyle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AppendBodyClassName(ByVal oldClass As String, ByVal newClass As String)
        Try
            webViewLog.Document.InvokeScript("appendbodyclassname", New String() {oldClass, newClass})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetBubbleTheme()
        Try
            ' Joins the four theme values with spaces and trims only the ends. For example, style
            ' "a" with the other three values empty gives "a   ", which trims to "a"; empty middle
            ' values still leave double spaces inside the string.
            Dim fullClass As String = String.Format("{0} {1} {2} {3}", CHAT_BUBBLE_STYLE, CHAT_BUBBLE_SEND_COLOR, CHAT_BUBBLE_RECEIVE_COLOR, CHAT_BUBBLE_SHADOW).Trim()
            webViewLog.Document.InvokeScript("setbodyclassname", New String() {fullClass})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub UpdateReactMessage(ByVal messageID As String, ByVal reactedUsers As String)
        Try
            ' The reaction markup is built for this message id and sent to the page, which updates
            ' the element for that message.
            webViewLog.Document.InvokeScript("updatereactmessage", New String() {messageID, BrowserHelper.GetReactedEmojiHtml(messageID, False, reactedUsers, True)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub UpdateVoteMessage(ByVal messageID As String, ByVal votedUsers As String)
        Try
            Dim x = String.Empty
            Dim y = String.Empty
            ' With no voters, the count call is skipped and both values sent to updatepollvote
            ' stay empty.
            If Not String.IsNullOrEmpty(votedUsers) Then y = BrowserHelper.GetVotedPollCount(votedUsers, x)
            webViewLog.Document.InvokeScript("updatepollvote", New String() {messageID, y, x})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowSmiley(Optional isReact As Boolean = False, Optional messageID As String = "", Optional dt As String = "", Optional posX As Integer = 0, Optional posY As Integer = 0, Optional isMyMsg As Boolean = False)
        Try
            ' Every call creates a new Emoji window and replaces the one held in _emoji.
            ' HideEmojiWindow can therefore only close the most recent one.
            _emoji = New Emoji(Nothing, isReact, messageID, dt, posX, posY, isMyMsg, Me, Nothing)
            _emoji.Show()
            _emoji.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Always returns True, even when closing the window throws, because that exception is
    ''' swallowed.
    ''' </summary>
    Public Function HideEmojiWindow() As Boolean
        Try
            If _emoji IsNot Nothing Then _emoji.CloseEmoji()
        Catch ex As Exception

        End Try
        Return True
    End Function
End Class
