' Drives message selection, search and message actions for a chat log shown in web browser
' controls. Keyword search, keyboard shortcuts and the arrow label feed SearchFilter and the
' advanced search panel held in _ads, and cboSearchUser's text-change handling stays paused while
' that panel is open. GetSelectMessageDetails reads the HTML element in _activeElement, and may
' move that field to a parent or nested div, to build the SelectMessageArg that the star and
' forward handlers use. Other helpers write content back into webViewLog elements and map status
' icon classes to names. Most members catch exceptions and log them with Func.LogData instead of
' letting them propagate.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports OM
Imports OM.ChatCommands
Imports OM.Common
Imports OM.DragDrop
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.OMDB.MsgTemplate
Imports OM.Packet
Imports OM.Packet.JsonPacket
Imports OM.RD
Imports BELREDOR.RDPro
Imports OM.Snip
Imports OM.User
Imports OM.User.UserTypes
Imports PrivoRio.MyFileRequest

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder



    ''' <summary>
    ''' Finds the message by id in WebFilterText and reads dt, uid and rowid from its first div
    ''' whose class is "userphoto". It then opens the message panel and loads the log for that one
    ''' day, passing the same date as both bounds. If uid contains "conference" the day is loaded by
    ''' room key. Otherwise it is loaded by user id.
    ''' </summary>
    Public Sub OpenMessage(ByVal msgid As String)
        Try
            Dim ele As HtmlElement = WebFilterText.Document.GetElementById(msgid)

            Dim suid As String
            Dim dt As String
            ' The loop stops at the first userphoto div, so any later userphoto divs inside the
            ' same message are ignored.
            For Each e As HtmlElement In ele.GetElementsByTagName("div")
                If e.GetAttribute("classname") = "userphoto" Then
                    dt = e.GetAttribute("dt")
                    suid = e.GetAttribute("uid")
                    _rowindex = e.GetAttribute("rowid")
                    Exit For
                End If
            Next

            ' When no userphoto div was found, suid is never assigned, so the method leaves before
            ' touching _svalue or the panel.
            If suid Is Nothing Then
                Exit Sub
            End If

            ' The message id is stored before the panel opens and is also passed on to
            ' ShowLogforSearchDays.
            _svalue = msgid
            ToggltOpenMessagePanel(True)
            If Not String.IsNullOrEmpty(suid) Then

                ' For example, a uid of "conference_12" is stored in _roomkey and loaded with 0 in
                ' the user slot. A plain uid goes to _suid with an empty room key.
                If suid.ToString().Contains("conference") Then
                    _roomkey = suid
                    ShowLogforSearchDays(ToDateTime(dt), ToDateTime(dt), 0, _roomkey, msgid)
                Else
                    _suid = suid
                    ShowLogforSearchDays(ToDateTime(dt), ToDateTime(dt), _suid, "", msgid)
                End If
            End If
            ' Runs after the log is loaded.
            EllipsizeText()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With no search text, every search setting returns to its default: one day, no user, no
    ''' message type and all flags False. The unfiltered log is then reloaded. With search text, the
    ''' keyword is handed to AssignSearchKeyword and the caret is put back at the end of the box.
    ''' </summary>
    Friend Sub SearchFilter()
        Try
            If Not IsSearchTextAvailable() Then

                UnCheckGalleryMenu()
                SearchMsg = String.Empty
                LogDays = "1"
                IsFileSearch = False
                IsGroupChatSearch = False
                IsStarSearch = False
                IsPollOnly = False
                UserKey = String.Empty
                IsAnnouncementSearch = False
                MsgType = String.Empty
                ' The empty positional arguments leave those optional parameters of ShowSearchLog
                ' at their defaults. IsPollOnly is passed in a later slot.
                ShowSearchLog(UserKey, LogDays, IsFileSearch, IsAnnouncementSearch, SearchMsg, IsGroupChatSearch, MsgType, IsStarSearch, , , , , IsPollOnly)
                Return
            End If

            AssignSearchKeyword(txtFilterSearch.TBox.Text)
            FocusSearchBox()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enter searches only while the user combo is hidden, so Enter does nothing here while
    ''' cboSearchUser is shown. Escape is marked handled before ProcessEscKey runs, so the textbox
    ''' does not process the key as well.
    ''' </summary>
    Private Sub txtFilterSearch_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e.KeyCode = Keys.Enter AndAlso cboSearchUser.Visible = False Then
                SearchFilter()
            End If

            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                ProcessEscKey()
            End If

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        ' A Nothing image means the advanced panel was already opened through this
                        ' path or VisibleAdvancedSearch, so a repeated Alt+A is ignored until
                        ' txtFilterSearch_GotFocus restores the glyph.
                        If lblarrow.Image Is Nothing Then Exit Sub
                        lblarrow.Image = Nothing
                        SyncAdvancedChevron()
                        ShowAdvancedSearch()

                        Return
                End Select
            End If


            ' Requiring that Alt is not held keeps Ctrl+Alt combinations from firing the Ctrl+L,
            ' Ctrl+H and Ctrl+P shortcuts.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.L
                        ShowGalleryMenu()

                    Case Keys.H
                        DeleteLog()

                    Case Keys.P
                        PrintLog()

                End Select
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places the caret after the last character with nothing selected, then gives the box focus.
    ''' It is called after a keyword search and each time the form is activated.
    ''' </summary>
    Private Sub FocusSearchBox()
        Try
            txtFilterSearch.TBox.SelectionStart = txtFilterSearch.TBox.Text.Length
            txtFilterSearch.TBox.SelectionLength = 0
            txtFilterSearch.TBox.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Creates and shows a new Advanced_Search when none exists, when the current one is hidden, or
    ''' when the box is empty or shows "Keyword...". In every other case it closes the open panel,
    ''' so a second call with text entered works as a toggle.
    ''' </summary>
    Public Sub ShowAdvancedSearch()
        Try
            If _ads Is Nothing OrElse _ads.Visible = False OrElse txtFilterSearch.TBox.Text.Trim().Equals("") OrElse txtFilterSearch.TBox.Text.Trim().Equals("Keyword...") Then


                ' The combo's text-change handling is paused before the panel appears.
                ' OnADFormClosed is the member here that turns it back on.
                cboSearchUser.IsPauseTextChange = True
                _ads = New Advanced_Search(Me)
                ' The panel takes the width of pnlTop3 and keeps its own height.
                _ads.Size = New Point(Me.pnlTop3.Width, _ads.Height)
                _ads.Show()
                _ads.BringToFront()
            Else
                _ads.CloseAdvancedSearch()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Undoes the pause set in ShowAdvancedSearch, so it must run when the advanced search closes.
    ''' </summary>
    Public Sub OnADFormClosed()
        Try
            cboSearchUser.IsPauseTextChange = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblarrow_Click(sender As Object, e As EventArgs) Handles lblarrow.Click
        VisibleAdvancedSearch()
    End Sub

    ''' <summary>
    ''' Display the advanced search. 
    ''' </summary>
    Public Sub VisibleAdvancedSearch()
        Try
            ' The user combo is hidden even when the method leaves early because the arrow glyph
            ' is already cleared.
            cboSearchUser.Visible = False
            ' Same guard as Alt+A: a cleared glyph means the panel is open.
            If lblarrow.Image Is Nothing Then Exit Sub
            lblarrow.Image = Nothing

            SyncAdvancedChevron()
            ShowAdvancedSearch()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblarrow_MouseHover(sender As Object, e As EventArgs) Handles lblarrow.MouseHover
        ' Hover highlighting only applies while the glyph is shown. While the advanced panel is
        ' open the label stays blank.
        If lblarrow.Image IsNot Nothing Then
            lblarrow.Image = My.Resources.arrow2s_blue
        End If
    End Sub

    Private Sub lblarrow_MouseLeave(sender As Object, e As EventArgs) Handles lblarrow.MouseLeave
        If lblarrow.Image IsNot Nothing Then
            lblarrow.Image = My.Resources.arrow2s
        End If
    End Sub

    ''' <summary>
    ''' Focusing the search box closes any open advanced panel and puts the arrow glyph back. This
    ''' re-enables Alt+A and the arrow click, which both check that the image is not Nothing.
    ''' </summary>
    Private Sub txtFilterSearch_GotFocus(sender As Object, e As EventArgs)
        If _ads IsNot Nothing Then
            _ads.CloseAdvancedSearch()
        End If

        lblarrow.Image = GetGlyph("arrow1s")
        SyncAdvancedChevron()
    End Sub

    ''' <summary>
    ''' Returns the caret to the end of the search box each time the window is activated.
    ''' </summary>
    Private Sub frmViewLog_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        FocusSearchBox()
    End Sub

    ''' <summary>
    ''' Reads the message under _activeElement from the log HTML and returns its sender, id, date,
    ''' content and file or forward details. The result has IsValid False when nothing is selected,
    ''' the message was removed, the class is not a message class, or any step throws (the error
    ''' is logged). Callers must check IsValid first.
    ''' </summary>
    Private Function GetSelectMessageDetails(Optional ByVal iscopy As Boolean = False) As SelectMessageArg

        ' The result starts with IsValid False, so every early Return below yields an invalid
        ' result.
        Dim returnValue As New SelectMessageArg
        Try
            If _activeElement Is Nothing Then
                Return returnValue
            End If

            Dim divContent As String = _activeElement.InnerHtml
            ' The lower-cased class name chooses which branch below reads the sender, id and date.
            Dim css As String = _activeElement.GetAttribute("classname").ToLower()
            Dim isFileImage = False

            Dim messageId = String.Empty
            Dim senderName = String.Empty
            Dim msgDate = String.Empty
            Dim fileDescription = String.Empty
            If css IsNot Nothing Then
                css = css.Trim()
            End If
            ' Content starts as the inner HTML of the first pre tag; a null result becomes an
            ' empty string.
            divContent = StringHelper.GetFirstPreTagInnerHtml(_activeElement)
            If divContent Is Nothing Then
                divContent = String.Empty
            End If

            'Check forward message
            If _activeElement.InnerHtml.Contains("class=""forward_message") Then
                ' Forwarded message: the nested divs are walked. A forward_message div becomes
                ' _activeElement and its text becomes the content. A small_file div makes its
                ' parent active, sets the image source as content and stops the walk.
                Dim elementCol As HtmlElementCollection = _activeElement.GetElementsByTagName("div")
                If elementCol.Count > 0 Then
                    returnValue.IsForward = True
                    fileDescription = StringHelper.GetFileDescription(_activeElement.InnerHtml)
                    For Each divElement As HtmlElement In elementCol
                        Dim divCSS = divElement.GetAttribute("classname")
                        If divCSS IsNot Nothing Then
                            ' The class is passed through Actions.ReplaceBigImageCss and trimmed
                            ' before it is compared with the two class names.
                            divCSS = Actions.ReplaceBigImageCss(divCSS)
                            divCSS = divCSS.Trim()
                        End If
                        If divCSS = "forward_message" Then
                            ' This changes the form's _activeElement field, not only a local, so
                            ' later reads in this call and later callers see the nested div.
                            _activeElement = divElement
                            divContent = divElement.InnerText

                            ' The container three levels up holds the original message's id, tm
                            ' and un. For example, an id of "c_123" becomes ParentID "123".
                            If divElement.Parent.Parent.Parent IsNot Nothing Then

                                returnValue.ParentID = divElement.Parent.Parent.Parent.GetAttribute("id")
                                If Not String.IsNullOrEmpty(returnValue.ParentID) Then
                                    returnValue.ParentID = returnValue.ParentID.Replace("c_", "")
                                    returnValue.ParentDate = divElement.Parent.Parent.Parent.GetAttribute("tm")
                                    returnValue.ParentName = divElement.Parent.Parent.Parent.GetAttribute("un")
                                End If
                            End If
                        ElseIf divCSS = "small_file" Then
                            _activeElement = divElement.Parent
                            isFileImage = True
                            divContent = StringHelper.GetSrcInImgTag(divElement.InnerHtml)
                            Exit For
                        End If
                    Next
                End If
            Else
                ' Outside forwards, a drive file link anywhere in the HTML flags the message so
                ' that the drive branch below rewrites the fields.
                If RegexHelper.IsDriveFileLink(_activeElement.InnerHtml) Then
                    returnValue.IsDriveFile = True
                End If
            End If
            If css IsNot Nothing Then
                css = css.Trim()
            End If
            ' Null content, or content equal to the removed-message text, returns the invalid
            ' result.
            If divContent Is Nothing OrElse divContent.Equals("This message has been removed") Then
                Return returnValue
            End If
            ' Any class containing notify_container is reduced to exactly that value so the
            ' equality checks below match.
            If css.Contains("notify_container") Then
                css = "notify_container"
            End If
            'Check Chat normal 
            If ICHAT_DESIGN.IsMatchCss(css) OrElse css = "filename" OrElse css = "forward_message" OrElse css = "notify_container" OrElse css.StartsWith("emotion") OrElse
            (_activeElement.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(_activeElement.Parent.Parent.GetAttribute("classname").ToLower())) Then

                ' Only the accepted classes reach this point: an ICHAT_DESIGN match, filename,
                ' forward_message, notify_container, emotion*, or an anchor whose grandparent's
                ' class matches. Other classes fall through with IsValid False. Emotion divs read
                ' their fields from the parent, anchors from the grandparent, and everything else
                ' from the element itself.
                If css.StartsWith("emotion") AndAlso _activeElement.TagName = "DIV" Then
                    divContent = _activeElement.Parent.InnerHtml
                    senderName = _activeElement.Parent.GetAttribute("un")
                    messageId = _activeElement.Parent.GetAttribute("id")
                    msgDate = _activeElement.Parent.GetAttribute("tm")
                ElseIf _activeElement.TagName.Equals("A") Then
                    divContent = _activeElement.Parent.Parent.InnerText
                    senderName = _activeElement.Parent.Parent.GetAttribute("un")
                    messageId = _activeElement.Parent.Parent.GetAttribute("id")
                    msgDate = _activeElement.Parent.Parent.GetAttribute("tm")
                Else
                    Dim outerHtml = ""
                    If _activeElement.OuterHtml IsNot Nothing Then
                        outerHtml = _activeElement.OuterHtml
                    End If
                    ' Content containing a link outside a reply container, or any notify
                    ' container, is reduced to the plain text of the first pre.
                    If (divContent.ToLower().Contains("</a") AndAlso Not outerHtml.Contains("class=""reply_container""")) OrElse css = "notify_container" Then
                        divContent = StringHelper.GetFirstPreTagInnerText(_activeElement)
                    End If
                    senderName = _activeElement.GetAttribute("un")
                    messageId = _activeElement.GetAttribute("id")
                    msgDate = _activeElement.GetAttribute("tm")
                    ' A first child with no class (a "reply" class counts as none) plus a missing
                    ' tm marks an inner bubble. In that case the sender and date are read from the
                    ' parent, while messageId keeps the inner element's id.
                    Dim firstChild = _activeElement.FirstChild
                    If firstChild IsNot Nothing Then
                        Dim firstChildCSS As String = _activeElement.FirstChild.GetAttribute("classname").ToLower().Trim()
                        If firstChildCSS = "reply" Then
                            firstChildCSS = String.Empty
                        End If
                        If String.IsNullOrEmpty(firstChildCSS) AndAlso String.IsNullOrEmpty(msgDate) Then
                            _activeElement = _activeElement.Parent
                            senderName = _activeElement.GetAttribute("un")
                            msgDate = _activeElement.GetAttribute("tm")

                        End If
                    End If
                    ' Finds the child that holds the content. An uphoto child jumps to index 2; a
                    ' message-data child jumps to index 1, and to index 2 if that one is
                    ' edit-bubble-emotion. For example, children [uphoto, x, file_container]
                    ' select file_container. Because the checks run in sequence, the message-data
                    ' test looks at the child already chosen by the uphoto step.
                    firstChild = _activeElement.FirstChild
                    If firstChild IsNot Nothing Then
                        If firstChild.GetAttribute("classname").ToLower().Contains("uphoto") Then
                            If _activeElement.Children.Count > 2 Then
                                firstChild = _activeElement.Children(2)
                            End If
                        End If
                        If firstChild.GetAttribute("classname").ToLower().Contains("message-data") Then
                            If _activeElement.Children.Count > 1 Then
                                firstChild = _activeElement.Children(1)
                                If firstChild.GetAttribute("classname").ToLower().Contains("edit-bubble-emotion") Then
                                    If _activeElement.Children.Count > 2 Then
                                        firstChild = _activeElement.Children(2)
                                    End If
                                End If
                            End If
                        End If
                        Dim firstChildCSS As String = firstChild.GetAttribute("classname").ToLower().Trim()
                        'Check file container message or image	single_inline file
                        Select Case firstChildCSS
                            ' Sender and date are taken from the element, then the child, then the
                            ' parent, stopping at the first non-empty value. A description found
                            ' by the forward walk is kept, which skips the lookup below.
                            Case "file_container"
                                isFileImage = True
                                If senderName.Equals("") Then
                                    senderName = firstChild.GetAttribute("un")
                                End If
                                If senderName.Equals("") Then
                                    senderName = _activeElement.Parent.GetAttribute("un")
                                End If
                                divContent = StringHelper.GetSrcInImgTag(firstChild.InnerHtml)
                                If msgDate.Equals("") Then
                                    msgDate = firstChild.GetAttribute("tm")
                                End If
                                If msgDate.Equals("") Then
                                    msgDate = _activeElement.Parent.GetAttribute("tm")
                                End If
                                If Not String.IsNullOrEmpty(fileDescription) Then Exit Select
                                ' For a forwarded file, the description is read from the element
                                ' four levels up instead of the inner div.
                                If _activeElement.GetAttribute("classname").Contains("forward_message") Then
                                    _activeElement = _activeElement.Parent.Parent.Parent.Parent
                                End If
                                fileDescription = StringHelper.GetFileDescription(_activeElement.InnerHtml)
                            ' Here the element's un and tm are read first, and the child's values
                            ' are used only when those are empty.
                            Case "file", "single_inline"
                                isFileImage = True
                                senderName = _activeElement.GetAttribute("un")
                                If String.IsNullOrEmpty(senderName) Then
                                    senderName = firstChild.GetAttribute("un")
                                End If
                                msgDate = _activeElement.GetAttribute("tm")
                                If String.IsNullOrEmpty(msgDate) Then
                                    msgDate = firstChild.GetAttribute("tm")
                                End If
                                divContent = StringHelper.GetSrcInImgTag(_activeElement.InnerHtml)
                                If String.IsNullOrEmpty(fileDescription) Then
                                    fileDescription = StringHelper.GetFileDescription(_activeElement.InnerHtml)
                                End If
                        End Select
                        ' Drive file: the real sender and date are kept in SharedFileSender and
                        ' OrgMessageDate. DisplayName and MessageDate take the file's name and
                        ' date parsed from the HTML, and the content becomes the link. This is why
                        ' the star and forward handlers pick the table by OrgMessageDate for drive
                        ' files.
                        If returnValue.IsDriveFile OrElse css.Contains("df_reply") Then
                            Dim tmpdivContent = _activeElement.InnerHtml
                            returnValue.IsDriveFile = True
                            divContent = StringHelper.GetDriveFileLink(tmpdivContent, True)
                            returnValue.SharedFileSender = senderName
                            returnValue.OrgMessageDate = msgDate
                            senderName = StringHelper.GetDriveFileName(tmpdivContent)
                            msgDate = StringHelper.GetDriveFileDate(tmpdivContent)
                            returnValue.CreatedName = StringHelper.GetDriveFileCreatedName(tmpdivContent)
                            isFileImage = True
                        End If
                    End If
                End If
                returnValue.DisplayName = senderName
                returnValue.Content = StringHelper.RemoveImportantIcon(divContent)
                ' Emoji content is rewritten only for copying, and that also sets the form-level
                ' _isEmojiMessage flag. The steps keep only img tags, turn HTML emoji into
                ' symbols, turn emoji codes into Unicode, and then drop any img tags that remain.
                If RegexHelper.IsEmojiIcon(returnValue.Content) Then
                    If iscopy Then
                        _isEmojiMessage = True
                        returnValue.Content = RegexHelper.RemoveAllExceptImgTag(returnValue.Content)
                        returnValue.Content = StringHelper.ReplaceHtmlEmojiToSymbol(returnValue.Content)
                        returnValue.Content = StringHelper.ReplaceEmojiCodeToUniCode(returnValue.Content)
                        returnValue.Content = RegexHelper.RemoveImgTag(returnValue.Content)
                    End If
                End If
                returnValue.MessageID = messageId
                ' Every "c_" in the element id is removed; for example "c_456" gives OrgMessageID
                ' "456".
                returnValue.OrgMessageID = messageId.Replace("c_", "")
                returnValue.MessageDate = msgDate
                returnValue.IsFile = isFileImage
                returnValue.IsValid = True
                returnValue.FileDescription = fileDescription
            End If
        Catch ex As Exception
            ' An exception thrown before IsValid is set leaves the returned result invalid.
            Func.LogData(ex)
        End Try
        Return returnValue
    End Function

    Private Sub mnustarredmessage_Click(sender As Object, e As EventArgs) Handles mnustarredmessage.Click
        Try
            Dim selectedMsg As SelectMessageArg = GetSelectMessageDetails()
            If Not selectedMsg.IsValid Then Return
            ' The log table is chosen by the message's date, using the original date for drive
            ' files, because their MessageDate holds the file date instead.
            Dim tableName As String = OMLOGDB.CTableName(ToDateTime(If(selectedMsg.IsDriveFile, selectedMsg.OrgMessageDate, selectedMsg.MessageDate)))
            Dim msgId = selectedMsg.OrgMessageID
            ' For a forwarded message the star goes to the containing message through ParentID
            ' instead of the inner id.
            If Not String.IsNullOrEmpty(selectedMsg.ParentID) Then
                msgId = selectedMsg.ParentID
            End If
            ToggleStarredMessage(msgId, tableName, selectedMsg.DisplayName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the message is already starred, the star is removed and the menu item goes back to
    ''' "Star". Otherwise, unless deleteOnly is set, the message's user and group chat key are
    ''' looked up in tableName, the star is added, and the menu item changes to "Unstar". With
    ''' deleteOnly, a message that is not starred is left unchanged.
    ''' </summary>
    Private Sub ToggleStarredMessage(messageID As String, Optional tableName As String = "", Optional displayName As String = "", Optional deleteOnly As Boolean = False)
        Try
            Dim _control = webViewLog
            ' The stored record is fetched before the existence check; its UserID and GroupchatKey
            ' are only used when deleting.
            Dim exist = StarredMessagesHelper.GetStarredMessage(messageID)
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                StarredMessagesHelper.DeleteMessage(exist.UserID, exist.GroupchatKey, messageID, True, _control)
                mnustarredmessage.Text = ChangeLanguageForText("Star this Message")
                mnustarredmessage.Image = My.Resources.stary
            ElseIf Not deleteOnly Then
                Dim messageKey = OMLOGDB.GetStarredMessageKey(messageID, tableName)
                StarredMessagesHelper.AddMessage(tableName, messageKey.UserID, messageKey.GroupchatKey, messageID, displayName, True, _control)
                mnustarredmessage.Text = ChangeLanguageForText("Unstar this Message")
                mnustarredmessage.Image = My.Resources.grey_cross
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same search as pressing Enter in the search box.
    ''' </summary>
    Private Sub lblSearchIcon_Click(sender As Object, e As EventArgs) Handles lblSearchIcon.Click
        SearchFilter()
    End Sub

    ''' <summary>
    ''' Finds the message in webViewLog and replaces the inner HTML of the first descendant div
    ''' whose id matches elementID. For image files, the page script setelementclassname sets a
    ''' class on the message element itself, not on the inner div. If the message is missing,
    ''' nothing changes.
    ''' </summary>
    Public Sub LoadContentToElement(messageId As String, elementID As String, content As String, isImageFile As Boolean, fileDescription As String)
        Try
            Dim targetE As HtmlElement = webViewLog.Document.GetElementById(messageId)
            If targetE Is Nothing Then Return
            Dim children As HtmlElementCollection = targetE.GetElementsByTagName("div")
            If children Is Nothing Then Return
            For Each e As HtmlElement In children

                If e.Id = elementID Then
                    e.InnerHtml = content

                    If isImageFile Then
                        Dim css As String = Actions.GetFileImageCss(fileDescription)
                        webViewLog.Document.InvokeScript("setelementclassname", New String() {messageId, css})
                    End If

                    Exit For
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole element's inner HTML. If the current HTML contains a name header,
    ''' profileHtml and then nameHtml are put in front of the new content so the header is kept.
    ''' Returns True on success, and False when the element is missing or a step throws.
    ''' </summary>
    Public Function LoadContentToElementWithNameHTML(elementID As String, content As String, Optional nameHtml As String = "",
                                                     Optional profileHtml As String = "", Optional isImageFile As Boolean = False,
                                                     Optional ByVal fileDescription As String = "") As Boolean
        Try
            Dim targetE As HtmlElement = webViewLog.Document.GetElementById(elementID)
            If targetE Is Nothing Then Return False
            If StringHelper.IsContainsNameHtml(targetE.InnerHtml) Then
                content = profileHtml + nameHtml + content
            End If
            targetE.InnerHtml = content

            If isImageFile Then
                Dim css As String = Actions.GetFileImageCss(fileDescription)
                webViewLog.Document.InvokeScript("setelementclassname", New String() {elementID, css})
            End If

            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reads the first img inside the element with id "b_" plus the message id and maps its
    ''' lower-cased class: read becomes delivered, edit becomes edit-delivered, and any other class
    ''' is returned unchanged. For example, class "Read" on b_789 returns "delivered" and sets
    ''' orgClassName to "read". A missing status element returns an empty string.
    ''' </summary>
    Public Function GetMessageStatusClass(messageID As String, Optional ByRef orgClassName As String = "") As String
        Dim returnValue = String.Empty
        Try
            Dim statusElement As HtmlElement = webViewLog.Document.GetElementById(String.Format("b_" & messageID))
            If statusElement Is Nothing Then Return returnValue
            Dim cssClass As String = statusElement.GetElementsByTagName("img")(0).GetAttribute("className").ToLower()
            orgClassName = cssClass
            Select Case cssClass
                Case "read"
                    returnValue = "delivered"
                Case "edit"
                    returnValue = "edit-delivered"
                Case Else
                    returnValue = cssClass
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Forwards the selected message. Content and description are prepared with
    ''' ReplaceMessageForSave, and local files are resolved to a path on disk. The log record comes
    ''' from the table for the message date, or the original date for drive files, and uses the
    ''' parent id for forwards. The message stays highlighted in the page while the modal
    ''' ForwardMessage dialog is open.
    ''' </summary>
    Private Sub mnuForward_Click(sender As Object, e As EventArgs) Handles mnuForward.Click

        Try
            If _activeElement Is Nothing Then Exit Sub

            Dim divContent As String = String.Empty
            Dim messageID As String = String.Empty
            Dim senderName As String = String.Empty
            Dim messageDate As String = String.Empty
            Dim isFile As Boolean

            Dim selectedMsg As SelectMessageArg = GetSelectMessageDetails()
            If Not selectedMsg.IsValid Then Return
            divContent = selectedMsg.Content
            senderName = selectedMsg.DisplayName
            messageID = selectedMsg.MessageID
            messageDate = selectedMsg.MessageDate
            isFile = selectedMsg.IsFile
            divContent = StringHelper.ReplaceMessageForSave(divContent)
            If Not String.IsNullOrEmpty(selectedMsg.FileDescription) Then
                selectedMsg.FileDescription = StringHelper.ReplaceMessageForSave(selectedMsg.FileDescription)
            End If

            If isFile AndAlso Not selectedMsg.IsDriveFile Then
                Dim filePath As String
                ' Conversion errors are ignored here; the file existence check that follows
                ' decides whether to continue.
                Try
                    filePath = Func.ConvertFileUriToLocalPath(divContent)
                Catch
                End Try
                ' A file that is no longer on disk ends the forward silently.
                If Not System.IO.File.Exists(filePath) Then Exit Sub
                divContent = filePath
            End If

            Dim originalMessageID = selectedMsg.OrgMessageID
            If Not String.IsNullOrEmpty(selectedMsg.ParentID) Then
                originalMessageID = selectedMsg.ParentID
            End If
            Dim usrLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(IIf(selectedMsg.IsDriveFile, ToDateTime(selectedMsg.OrgMessageDate), ToDateTime(messageDate))), 0, originalMessageID)
            ' No stored log record for the id means nothing is forwarded.
            If usrLog Is Nothing Then Exit Sub
            Dim strList As String = frmMain.GetFilterUsersList()
            If String.IsNullOrEmpty(strList) Then
                strList = usrLog.UserID
            Else
                strList = String.Format("{0};{1}", strList, usrLog.UserID)
            End If
            ' Stops before touching the web view if the form was closed during the lookups.
            If IsDisposed Then Return
            If (Not String.IsNullOrEmpty(selectedMsg.OrgMessageID)) Then

                webViewLog.Document.InvokeScript("selectelement", New String() {messageID})
            End If

            Dim lRoomKey As Long
            If Not usrLog.IsChatRoom AndAlso Not usrLog.IsGroupChat Then
                lRoomKey = usrLog.UserID
            End If
            Dim frm As New ForwardMessage
            senderName = StringHelper.DecodeEscapeSingleQuotes(senderName)
            Dim parentKey As String
            ' Room and group chat messages use the group chat key as parent; other messages use
            ' the id of the user found by the decoded sender name.
            If usrLog.IsChatRoom.GetValueOrDefault() OrElse usrLog.IsGroupChat.GetValueOrDefault() Then
                parentKey = usrLog.GroupChatKey
            ElseIf Not String.IsNullOrEmpty(senderName) Then
                Dim user = UserCollection.GetUserByName(senderName)
                If user IsNot Nothing Then
                    parentKey = user.UserId
                End If
            End If
            frm.ParentKey = parentKey
            lRoomKey = 0
            ' The room key argument is always 0 at this point because of the assignment just
            ' above.
            frm.Init(senderName, divContent, messageDate, isFile, lRoomKey, selectedMsg.OrgMessageID, False, "", selectedMsg.FileDescription, selectedMsg.IsDriveFile)
            frm.ShowDialog()
            frm.Dispose()
            ' Runs only after the modal dialog has closed and been disposed, removing the
            ' highlight added before it opened.
            webViewLog.Document.InvokeScript("unselectelement", New String() {messageID})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to ReplyMessage and logs any exception it throws.
    ''' </summary>
    Private Sub mnuReplyMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyMessage.Click
        Try
            ReplyMessage()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
