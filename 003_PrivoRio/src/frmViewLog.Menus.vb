' Handles the log viewer's context-menu and toolbar actions: replying to or quoting a logged
' message, replying privately, opening or moving an attached file, reacting with an emoji,
' switching gallery filters and log tabs, swapping hover icons, and pushing theme classes into the
' embedded web view. Most message actions start from GetSelectMessageDetails(False), which
' describes the message under the current selection, and stop quietly when that result is not
' valid. Both reply paths look up the original row in the log database, build a room or one-to-one
' address, highlight the message through a page script, show a modal reply dialog and then remove
' the highlight. Page script functions such as selectelement and setbodyclassname are called by
' name, so the loaded page must define them. Most handlers catch exceptions and pass them to
' LogData instead of letting them reach the UI.
Imports System.IO
Imports mshtml
Imports OM.Common.Modcommon
Imports OM.Common.Func
Imports OM.Common.Template
Imports OM.Common
Imports OM.File
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Plugin
Imports OM.RD
Imports OM.User

Imports System.Web.HttpUtility

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Opens the reply dialog for the selected message; with isQuoteSelection True the quoted text
    ''' is only the part highlighted in the page, otherwise the whole message content. It returns
    ''' without a dialog when no element is active, the selection is invalid, a local attachment is
    ''' missing on disk, the log row is not found, the form is disposed or no address can be built.
    ''' </summary>
    Private Sub ReplyMessage(Optional isQuoteSelection As Boolean = False)
        Try
            ' Nothing happens unless an element in the page is currently active.
            If _activeElement Is Nothing Then Return

            Dim content As String = String.Empty
            Dim msgID As String = String.Empty
            Dim sender As String = String.Empty
            Dim msgDate As String = String.Empty
            Dim isFile As Boolean
            Dim filePath As String
            Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)
            If Not selectDt.IsValid Then Return

            If isQuoteSelection Then
                content = GetSelectedContent()
            Else
                content = selectDt.Content
            End If

            sender = selectDt.DisplayName
            msgID = selectDt.MessageID
            msgDate = selectDt.MessageDate
            isFile = selectDt.IsFile

            ' Content is normalised for saving before it is converted to a path or handed to the
            ' dialog.
            content = StringHelper.ReplaceMessageForSave(content)

            ' For files that are not drive files the content holds a file URI; it is turned into a
            ' local path and the reply is dropped if that file no longer exists, so the dialog
            ' receives a real path. Drive files keep their content unchanged.
            If isFile AndAlso Not selectDt.IsDriveFile Then
                Try
                    filePath = ConvertFileUriToLocalPath(content)

                Catch ex As Exception
                End Try
                If Not File.Exists(filePath) Then Return
                content = filePath
            End If

            ' The log row is looked up by ParentID when one exists, otherwise by OrgMessageID.
            Dim lMsgID = selectDt.OrgMessageID

            If Not String.IsNullOrEmpty(selectDt.ParentID) Then
                lMsgID = selectDt.ParentID
            End If

            ' The table is chosen from a date: drive files use the original message date, all
            ' other messages use the displayed message date, and CTableName maps that date to the
            ' table that is queried.
            Dim lDT As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(IIf(selectDt.IsDriveFile, ToDateTime(selectDt.OrgMessageDate), ToDateTime(msgDate))), 0, lMsgID, "", False, False, False, 0)

            If lDT Is Nothing Then Return

            ' Fills in OrgMessageID from the lookup key, so the highlight check below has an ID to
            ' test.
            If String.IsNullOrEmpty(selectDt.OrgMessageID) Then
                selectDt.OrgMessageID = lMsgID
            End If

            Dim lFilterList = frmMain.GetFilterUsersList
            If String.IsNullOrEmpty(lFilterList) Then
                lFilterList = lDT.UserID.Value
            Else
                lFilterList = String.Format("{0};{1}", lFilterList, lDT.UserID)
            End If

            ' Stops before the web view is touched if the form has been disposed.
            If IsDisposed Then Return

            ' The message element is highlighted by its msgID while the dialog is open; the
            ' matching unselectelement call runs after the dialog closes.
            If Not String.IsNullOrEmpty(selectDt.OrgMessageID) Then
                webViewLog.Document.InvokeScript("selectelement", New String(0) {msgID})
            End If

            Dim lIsSingle As Boolean = (lDT.IsChatRoom <> True AndAlso Not lDT.IsGroupChat = True AndAlso lDT.UserID IsNot Nothing)

            ' Single-quote escaping is removed so the dialog shows the plain sender name.
            sender = StringHelper.DecodeEscapeSingleQuotes(sender)

            Dim cID As Jid
            ' Room and group chats are addressed by the group key plus the current client's
            ' display name; other chats look up the user by numeric UserID and use its JKey. If
            ' that user is unknown, cID stays Nothing and the reply is abandoned.
            If lDT.IsChatRoom = True OrElse lDT.IsGroupChat = True Then
                cID = CreateJID(lDT.GroupChatKey, ExClient.Client.Displayname)
            Else
                Dim cUser As LUser = UserCollection.GetUser(CInt(lDT.UserID.Value))
                If cUser IsNot Nothing Then
                    cID = cUser.JKey
                End If
            End If

            If cID Is Nothing Then Return

            ' ShowDialog blocks until the dialog is closed, so Dispose and the unhighlight run
            ' only after the user has finished.
            Dim lFrmReply As New frmReplyMessage
            Dim lOID = selectDt.OrgMessageID
            ' A forwarded message that has a ParentID passes the ParentID to the dialog instead of
            ' OrgMessageID.
            If selectDt.IsForward AndAlso Not String.IsNullOrEmpty(selectDt.ParentID) Then lOID = selectDt.ParentID
            ' The False and Nothing arguments mark this as a normal reply; the private reply
            ' passes True and the original sender's address in those places. isQuoteSelection is
            ' passed through unchanged.
            lFrmReply.Init(cID, lOID, sender, content, msgDate, isFile, lDT.IsChatRoom.Value, lDT.IsGroupChat.Value, False, Nothing, selectDt.IsDriveFile, isQuoteSelection, selectDt.CreatedName)
            lFrmReply.ShowDialog()
            lFrmReply.Dispose()

            ' The web view may be gone once the modal dialog returns, so the highlight is only
            ' removed if it still exists.
            If Not webViewLog.IsDisposed Then
                webViewLog.Document.InvokeScript("unselectelement", New String(0) {msgID})
            End If

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Asks the page to show the reaction picker for the selected message, keyed by its original
    ''' message ID; the first script argument is passed empty.
    ''' </summary>
    Private Sub mnuReactMessage_Click(sender As Object, e As EventArgs) Handles mnuReactMessage.Click
        Try
            Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)

            If Not selectDt.IsValid Then Return

            webViewLog.Document.InvokeScript("autoshowreactemoji", New String(1) {"", selectDt.OrgMessageID})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current selection from the MSHTML document as a text range and formats both its
    ''' HTML and its trimmed text with FormatCopyMessage. When the range has no text, as when
    ''' nothing is selected, the result is an empty string.
    ''' </summary>
    Public Function GetSelectedContent() As String
        Try
            Dim range As IHTMLTxtRange = CType(CType(webViewLog.Document.DomDocument, IHTMLDocument2).selection.createRange(), IHTMLTxtRange)
            If range.text IsNot Nothing Then
                Return ICHAT_DESIGN.FormatCopyMessage(range.htmlText, range.text.Trim())
            End If

            Return ""

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Quoting is ReplyMessage limited to the text highlighted in the page.
    ''' </summary>
    Private Sub mnuQuoteSelection_Click(sender As Object, e As EventArgs) Handles mnuQuoteSelection.Click
        Try
            ReplyMessage(True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Private reply follows the same lookup steps as ReplyMessage but always quotes the whole
    ''' content, flags the dialog as private and passes the original sender's address. Unlike
    ''' ReplyMessage it does not swap in ParentID for forwarded messages and has no quote-selection
    ''' mode.
    ''' </summary>
    Private Sub mnuReplyPrivateMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyPrivateMessage.Click
        Try
            Try
                If _activeElement Is Nothing Then Return
                Dim content As String = String.Empty
                Dim msgID As String = String.Empty
                Dim senderName As String = String.Empty
                Dim msgDate As String = String.Empty
                Dim isFile As Boolean
                Dim filePath As String

                Dim selectDt As SelectMessageArg = GetSelectMessageDetails(False)
                If Not selectDt.IsValid Then Return

                content = selectDt.Content
                senderName = selectDt.DisplayName
                msgID = selectDt.MessageID
                msgDate = selectDt.MessageDate
                isFile = selectDt.IsFile
                content = StringHelper.ReplaceMessageForSave(content)

                ' As in ReplyMessage, a missing local attachment cancels the reply, while drive
                ' files skip the disk check.
                If isFile AndAlso Not selectDt.IsDriveFile Then
                    Try
                        filePath = ConvertFileUriToLocalPath(content)

                    Catch ex As Exception
                    End Try
                    If Not File.Exists(filePath) Then Exit Sub
                    content = filePath
                End If

                Dim lMsgID = selectDt.OrgMessageID

                If Not String.IsNullOrEmpty(selectDt.ParentID) Then
                    lMsgID = selectDt.ParentID
                End If

                ' The table date rule matches ReplyMessage: original date for drive files,
                ' displayed date otherwise.
                Dim lDT As UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(IIf(selectDt.IsDriveFile, ToDateTime(selectDt.OrgMessageDate), ToDateTime(msgDate))), 0, lMsgID, "", False, False, False, 0)

                If lDT Is Nothing Then Exit Sub
                If String.IsNullOrEmpty(selectDt.OrgMessageID) Then
                    selectDt.OrgMessageID = lMsgID
                End If

                Dim lFilterList = frmMain.GetFilterUsersList
                If String.IsNullOrEmpty(lFilterList) Then
                    lFilterList = lDT.UserID.Value
                Else
                    lFilterList = String.Format("{0};{1}", lFilterList, lDT.UserID)
                End If

                If IsDisposed Then Exit Sub

                If Not String.IsNullOrEmpty(selectDt.OrgMessageID) Then
                    webViewLog.Document.InvokeScript("selectelement", New String(0) {msgID})
                End If


                Dim lIsSingle As Boolean = (lDT.IsChatRoom <> True AndAlso Not lDT.IsGroupChat = True AndAlso lDT.UserID IsNot Nothing)

                senderName = StringHelper.DecodeEscapeSingleQuotes(senderName)
                ' The sender is found by name: for drive files the SharedFileSender name,
                ' otherwise the unescaped display name. If no user matches, cResender stays
                ' Nothing and is passed to the dialog as is.
                Dim sendUser As LUser = UserCollection.GetUserByName(IIf(selectDt.IsDriveFile, selectDt.SharedFileSender, senderName))
                Dim cResender As Jid
                If sendUser IsNot Nothing Then
                    cResender = sendUser.JKey
                End If

                ' Room and group chats use the group key address, other chats the user's JKey;
                ' with no address the private reply is abandoned.
                Dim cID As Jid
                If lDT.IsChatRoom = True OrElse lDT.IsGroupChat = True Then
                    cID = CreateJID(lDT.GroupChatKey, ExClient.Client.Displayname)
                Else
                    Dim cUser As LUser = UserCollection.GetUser(CInt(lDT.UserID.Value))
                    If cUser IsNot Nothing Then
                        cID = cUser.JKey
                    End If
                End If

                If cID Is Nothing Then Exit Sub

                Dim lFrmReply As New frmReplyMessage
                ' Differs from the normal reply by passing True, the sender's address and False
                ' for quote selection, and by always using OrgMessageID.
                lFrmReply.Init(cID, selectDt.OrgMessageID, senderName, content, msgDate, isFile, lDT.IsChatRoom.Value, lDT.IsGroupChat.Value, True, cResender, selectDt.IsDriveFile, False, selectDt.CreatedName)
                lFrmReply.ShowDialog()
                lFrmReply.Dispose()

                If Not webViewLog.IsDisposed Then
                    webViewLog.Document.InvokeScript("unselectelement", New String(0) {msgID})
                End If

            Catch ex As Exception
                LogData(ex)
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only valid file messages go on; the message content is handed unchanged to
    ''' HtmlHelper.OpenFile.
    ''' </summary>
    Private Sub mnuOpenFileFolder_Click(sender As Object, e As EventArgs) Handles mnuOpenFileFolder.Click
        Try
            Dim OrgMsg As SelectMessageArg = GetSelectMessageDetails(False)

            If OrgMsg Is Nothing OrElse Not OrgMsg.IsValid OrElse Not OrgMsg.IsFile Then Return

            HtmlHelper.OpenFile(OrgMsg.Content, True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same guard as the open action; the file message content is passed to HtmlHelper.MoveFile.
    ''' </summary>
    Private Sub mnuMoveFile_Click(sender As Object, e As EventArgs) Handles mnuMoveFile.Click
        Try
            Dim OrgMsg As SelectMessageArg = GetSelectMessageDetails(False)
            If OrgMsg Is Nothing OrElse Not OrgMsg.IsValid OrElse Not OrgMsg.IsFile Then Return
            HtmlHelper.MoveFile(OrgMsg.Content)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the check mark on all eight gallery items and the five type flags set here, then
    ''' resyncs the filter button. The search box is cleared unless clearSearchValue is False.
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

            If clearSearchValue Then
                txtFilterSearch.TBox.Text = String.Empty
            End If

            SyncFilterButton()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The gallery label only opens the filter menu; the filter is applied when an item in it is
    ''' clicked.
    ''' </summary>
    Private Sub lblGallery_Click(sender As Object, e As EventArgs) Handles lblGallery.Click
        Try

            ShowGalleryMenu()

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Each gallery item ignores a click when it is already checked; otherwise it applies its
    ''' filter as a search keyword, here "days:all is:AllFile". Every item passes False as the
    ''' second argument.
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
    ''' The video item searches for "is:AudioVideo", so one filter covers both audio and video
    ''' files.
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
    ''' Hover handlers swap in a highlighted resource image and leave handlers restore the normal
    ''' icon through GetGlyph, except the delete icon, which restores a fixed resource.
    ''' </summary>
    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.Resources.closegc1
    End Sub

    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = GetGlyph("closegc")
    End Sub

    Private Sub lblSearchDown_MouseHover(sender As Object, e As EventArgs) Handles lblSearchDown.MouseHover
        lblSearchDown.Image = My.Resources.Resources.downarrow2_blue
    End Sub

    Private Sub lblSearchDown_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchDown.MouseLeave
        lblSearchDown.Image = GetGlyph("downarrow2")
    End Sub

    Private Sub lblSearchUp_MouseHover(sender As Object, e As EventArgs) Handles lblSearchUp.MouseHover
        lblSearchUp.Image = My.Resources.Resources.uparrow2_blue
    End Sub

    Private Sub lblSearchUp_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchUp.MouseLeave
        lblSearchUp.Image = GetGlyph("uparrow2")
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
        lblGallery.Image = GetGlyph("gallery3")
    End Sub

    Private Sub lblPrintLog_MouseHover(sender As Object, e As EventArgs) Handles lblPrintLog.MouseHover
        lblPrintLog.Image = My.Resources.Resources.print_blue
    End Sub

    Private Sub lblPrintLog_MouseLeave(sender As Object, e As EventArgs) Handles lblPrintLog.MouseLeave
        lblPrintLog.Image = GetGlyph("print_grey")
    End Sub

    Private Sub lblSearchIcon_MouseHover(sender As Object, e As EventArgs) Handles lblSearchIcon.MouseHover
        lblSearchIcon.Image = My.Resources.Resources.search_icon_3_blue
    End Sub

    Private Sub lblSearchIcon_MouseLeave(sender As Object, e As EventArgs) Handles lblSearchIcon.MouseLeave
        lblSearchIcon.Image = GetGlyph("search_icon_3")
    End Sub

    ''' <summary>
    ''' Clears both tab flags so the caller can then set exactly one of them.
    ''' </summary>
    Private Sub ResetTabSelected()
        Try
            _isCentralLogTabSelected = False
            _isMyLogTabSelected = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the tab that is already selected does nothing unless a type filter is active, in
    ''' which case the search runs again. Users with role "M" and IS_MANAGER_FOR_ALL off are limited
    ''' to PrivateLogOnly in the user dropdown; every other user gets All.
    ''' </summary>
    Private Sub lblCentralLog_Click(sender As Object, e As EventArgs) Handles lblCentralLog.Click
        Try
            If _isCentralLogTabSelected AndAlso Not HaveFilterSearch() Then Return

            ResetTabSelected()
            _isCentralLogTabSelected = True


            lblMyLog.ForeColor = CommonCardStyle.TabColor
            lblMyLog.Refresh()
            lblCentralLog.Refresh()

            SearchFilter()


            If ExClient.Client.Role = "M" AndAlso IS_MANAGER_FOR_ALL = False Then
                cboSearchUser.SearchType = UserSearchListDropdown.UserSearchTypeFilter.PrivateLogOnly

            Else
                cboSearchUser.SearchType = UserSearchListDropdown.UserSearchTypeFilter.All
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors the central log tab, except that the user dropdown is always set to All.
    ''' </summary>
    Private Sub lblMyLog_Click(sender As Object, e As EventArgs) Handles lblMyLog.Click
        Try
            If _isMyLogTabSelected AndAlso Not HaveFilterSearch() Then Return

            ResetTabSelected()
            _isMyLogTabSelected = True

            lblCentralLog.ForeColor = CommonCardStyle.TabColor
            lblMyLog.Refresh()
            lblCentralLog.Refresh()
            SearchFilter()
            cboSearchUser.SearchType = UserSearchListDropdown.UserSearchTypeFilter.All
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when any of the seven type filters is on, including starred and polls.
    ''' </summary>
    Private Function HaveFilterSearch() As Boolean
        Return IsLinkOnly OrElse IsImagesOnly OrElse IsWordExcelPDFOnly OrElse IsVideoOnly OrElse IsStarSearch OrElse IsPollOnly OrElse IsOthersOnly
    End Function
    ''' <summary>
    ''' Auto-loading is allowed only when there is no search text and no type filter; for example,
    ''' an active image filter makes this False even with an empty search box.
    ''' </summary>
    Private Function CanAutoLoad() As Boolean
        Try
            Return Not IsSearchTextAvailable() AndAlso
               Not HaveFilterSearch()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' When either class name is non-empty the page swaps oldClass for newClass; only when both are
    ''' empty is the font style applied again instead. For example, ("", "bubble") swaps classes and
    ''' leaves the font style alone.
    ''' </summary>
    Private Sub OnChatBubbleChange(oldClass As String, newClass As String)
        Try
            If Not String.IsNullOrEmpty(oldClass) OrElse Not String.IsNullOrEmpty(newClass) Then
                AppendBodyClassName(oldClass, newClass)
            End If
            If String.IsNullOrEmpty(oldClass) AndAlso String.IsNullOrEmpty(newClass) Then
                AppendFontStyle()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AppendBodyClassName(oldClass As String, newClass As String)
        Try
            webViewLog.Document.InvokeScript("appendbodyclassname", New String(1) {oldClass, newClass})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a space-separated class list with dark-theme first when the dark theme is on, then
    ''' bubble style, send colour, receive colour and shadow. With the light theme the leading empty
    ''' slot gives a leading space that Trim removes, so "a b c d" is sent rather than " a b c d".
    ''' The list replaces the page body's classes.
    ''' </summary>
    Private Sub SetBubbleTheme()
        Try
            Dim lTheme As String = If(IS_DARK_THEME, "dark-theme", String.Empty)
            Dim sTheme As String = String.Format("{0} {1} {2} {3} {4}", lTheme, CHAT_BUBBLE_STYLE, CHAT_BUBBLE_SEND_COLOR, CHAT_BUBBLE_RECEIVE_COLOR, CHAT_BUBBLE_SHADOW).Trim()
            webViewLog.Document.InvokeScript("setbodyclassname", New String(0) {sTheme})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
