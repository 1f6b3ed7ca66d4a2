' This partial form runs the log viewer's search-box behaviour and the context-menu actions on
' messages shown in the embedded HTML log. The field _activeElement holds the element the user
' acted on. GetSelectMessageDetails walks the DOM around it and packs the ID, sender, date,
' content and file, forward and drive-file flags into a SelectMessageArg. The star, forward,
' reply, quote and react handlers all start from that result and stop when IsValid is false.
' Forward and reply then load the stored log record from a table chosen by date and open a modal
' dialog while the message is highlighted by script. Exceptions are logged with LogData and are
' not raised to the caller.
Imports OM.Common
''' <summary>
''' View Log feature: UI logic
''' </summary>
Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder
#Region "Declare"
#End Region
#Region "Close and clear advanced search options"
    ''' <summary>
    ''' Turns text-change handling back on for the user search combo after it was paused.
    ''' </summary>
    Public Sub OnADFormClosed()
        Try
            cboSearchUser.IsPauseTextChange = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Lbl Arrow Click: visible advanced search form
    ''' </summary>
    Private Sub lblarrow_Click(sender As Object, e As EventArgs) Handles lblarrow.Click
        VisibleAdvancedSearch()
    End Sub
    ''' <summary>
    ''' The arrow image doubles as the open or closed flag for the advanced search panel: Nothing
    ''' means the panel is already showing.
    ''' </summary>
    Public Sub VisibleAdvancedSearch()
        Try
            cboSearchUser.Visible = False
            ' The combo is hidden even on the early return. Clearing the image before
            ' ShowAdvancedSearch makes a second click a no-op, and it also stops the hover
            ' handlers from swapping the arrow while the panel is open.
            If lblarrow.Image Is Nothing Then Return
            lblarrow.Image = Nothing
            ShowAdvancedSearch()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The image is swapped only while it is set, so hovering never brings the arrow back while
    ''' advanced search is open.
    ''' </summary>
    Private Sub lblarrow_MouseHover(sender As Object, e As EventArgs) Handles lblarrow.MouseHover
        If Not lblarrow.Image Is Nothing Then
            lblarrow.Image = My.Resources.arrow2s_blue
        End If
    End Sub

    Private Sub lblarrow_MouseLeave(sender As Object, e As EventArgs) Handles lblarrow.MouseLeave
        If Not lblarrow.Image Is Nothing Then
            lblarrow.Image = My.Resources.arrow2s
        End If
    End Sub
    ''' <summary>
    ''' Focus on the filter box closes any open advanced search and restores the arrow image, which
    ''' makes VisibleAdvancedSearch usable again.
    ''' </summary>
    Private Sub txtFilterSearch_GotFocus(sender As Object, e As EventArgs)
        If _ads IsNot Nothing Then
            _ads.CloseAdvancedSearch()
        End If
        lblarrow.Image = My.Resources.arrow1s
    End Sub

    ''' <summary>
    ''' FocusSearchBox runs each time the form becomes active, not just on first show.
    ''' </summary>
    Private Sub frmViewLog_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        FocusSearchBox()
    End Sub
    ''' <summary>
    ''' Select Message Details.
    ''' </summary>
    Private Function GetSelectMessageDetails(Optional iscopy As Boolean = False) As SelectMessageArg
        ' The argument starts invalid and stays invalid when there is no active element, when the
        ' content is the removed-message text, or when the class is not one of the accepted kinds.
        ' The method can also reassign _activeElement, for example to the inner forward div or to
        ' a parent, so callers that read the field afterwards see the moved element. The iscopy
        ' flag only affects emoji handling.
        Dim selectMsgArg As New SelectMessageArg
        Try
            If _activeElement Is Nothing Then Return selectMsgArg
            Dim content = _activeElement.InnerHtml
            ' classname is read here, before the forward branch can move _activeElement, so the
            ' kind checks below test the originally selected element while the tag and attribute
            ' reads use the possibly moved one.
            Dim classname As String = _activeElement.GetAttribute("classname").ToLower()
            Dim messageId As String = String.Empty
            Dim userName As String = String.Empty
            Dim messageDate As String = String.Empty
            Dim isFile As Boolean = False
            Dim fileDescription As String = String.Empty
            If classname IsNot Nothing Then
                classname = classname.Trim()
            End If
            ' This replaces the InnerHtml read above with the first pre tag's inner HTML. Nothing
            ' is normalised to an empty string.
            content = StringHelper.GetFirstPreTagInnerHtml(_activeElement)
            If content Is Nothing Then
                content = String.Empty
            End If
            ' Forwarded messages are detected by raw markup. For these, the div descendants are
            ' scanned for the forwarded body or a small file.
            If (_activeElement.InnerHtml.Contains("class=""forward_message")) Then
                Dim eles = _activeElement.GetElementsByTagName("div")
                If eles.Count > 0 Then
                    selectMsgArg.IsForward = True
                    fileDescription = StringHelper.GetFileDescription(_activeElement.InnerHtml)
                    For Each ele As HtmlElement In eles
                        Dim item = ele.GetAttribute("classname")
                        If item IsNot Nothing Then
                            ' Class values are passed through Actions.ReplaceBigImageCss and
                            ' trimmed before the exact comparisons below.
                            item = Actions.ReplaceBigImageCss(item).Trim
                        End If
                        ' The forward_message div becomes the active element, and its plain text
                        ' becomes the content. The loop keeps going, so a later small_file div can
                        ' still override the content.
                        If item = "forward_message" Then
                            _activeElement = ele
                            content = ele.InnerText
                            ' _activeElement and content are already updated when ParentID is
                            ' skipped for a missing great-grandparent or an empty id.
                            If ele.Parent.Parent.Parent Is Nothing Then Continue For
                            selectMsgArg.ParentID = ele.Parent.Parent.Parent.GetAttribute("id")
                            If String.IsNullOrEmpty(selectMsgArg.ParentID) Then Continue For
                            ' The containing message's id loses its "c_" prefix, so "c_123" gives
                            ' ParentID "123". The handlers below use it in place of OrgMessageID.
                            selectMsgArg.ParentID = selectMsgArg.ParentID.Replace("c_", "")
                            selectMsgArg.ParentDate = ele.Parent.Parent.Parent.GetAttribute("tm")
                            selectMsgArg.ParentName = ele.Parent.Parent.Parent.GetAttribute("un")
                        ElseIf item = "small_file" Then
                            _activeElement = ele.Parent
                            isFile = True
                            content = StringHelper.GetSrcInImgTag(ele.InnerHtml)
                            Exit For
                        End If
                    Next
                End If
            ElseIf RegexHelper.IsDriveFileLink(_activeElement.InnerHtml) Then
                selectMsgArg.IsDriveFile = True
            End If

            If classname IsNot Nothing Then
                classname = classname.Trim()
            End If
            ' The removed-message text must match exactly, case included, to be rejected.
            If content Is Nothing OrElse content.Equals("This message has been removed") Then
                Return selectMsgArg
            End If
            ' Any class containing notify_container is collapsed to that exact value so the
            ' equality test below matches it.
            If classname.Contains("notify_container") Then
                classname = "notify_container"
            End If
            ' The accepted kinds are: a class recognised by ICHAT_DESIGN.IsMatchCss, filename,
            ' forward_message, notify_container, any class starting with emotion, or an anchor
            ' whose grandparent has a recognised class.
            If (ICHAT_DESIGN.IsMatchCss(classname) OrElse classname = "filename" OrElse classname = "forward_message" OrElse classname = "notify_container" OrElse classname.StartsWith("emotion") OrElse (_activeElement.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(_activeElement.Parent.Parent.GetAttribute("classname").ToLower()))) Then
                ' For an emotion DIV, all fields come from its parent message element, and the
                ' content is the parent's full inner HTML.
                If classname.StartsWith("emotion") AndAlso _activeElement.TagName = "DIV" Then
                    content = _activeElement.Parent.InnerHtml
                    userName = _activeElement.Parent.GetAttribute("un")
                    messageId = _activeElement.Parent.GetAttribute("id")
                    messageDate = _activeElement.Parent.GetAttribute("tm")
                ElseIf (_activeElement.TagName.Equals("A")) Then
                    content = _activeElement.Parent.Parent.InnerText
                    userName = _activeElement.Parent.Parent.GetAttribute("un")
                    messageId = _activeElement.Parent.Parent.GetAttribute("id")
                    messageDate = _activeElement.Parent.Parent.GetAttribute("tm")
                Else
                    Dim elementHtml = ""
                    If _activeElement.OuterHtml IsNot Nothing Then
                        elementHtml = _activeElement.OuterHtml
                    End If
                    ' AndAlso binds tighter than OrElse, so plain text is used for notify
                    ' containers, or for content containing a link when the element is not a reply
                    ' container.
                    If (content.ToLower().Contains("</a") AndAlso (Not elementHtml.Contains("class=""reply_container""")) OrElse classname = "notify_container") Then
                        content = StringHelper.GetFirstPreTagInnerText(_activeElement)
                    End If
                    userName = _activeElement.GetAttribute("un")
                    messageId = _activeElement.GetAttribute("id")
                    messageDate = _activeElement.GetAttribute("tm")
                    ' When the first child's class is empty or "reply" and the element has no tm
                    ' attribute, the name and date are taken from the parent. messageId still
                    ' comes from the original element.
                    If _activeElement.FirstChild IsNot Nothing Then
                        Dim _class = _activeElement.FirstChild.GetAttribute("classname").ToLower().Trim()
                        If _class = "reply" Then _class = String.Empty
                        If String.IsNullOrEmpty(_class) AndAlso String.IsNullOrEmpty(messageDate) Then
                            _activeElement = _activeElement.Parent
                            userName = _activeElement.GetAttribute("un")
                            messageDate = _activeElement.GetAttribute("tm")
                        End If
                    End If

                    ' Finds the child that carries the file class. An uphoto first child moves to
                    ' the third child. A message-data child moves to the second child, or to the
                    ' third if the second is edit-bubble-emotion. For example, children uphoto,
                    ' name, file_container select Children(2).
                    Dim firstChild = _activeElement.FirstChild
                    If firstChild IsNot Nothing Then
                        If (firstChild.GetAttribute("classname").ToLower().Contains("uphoto") AndAlso _activeElement.Children.Count > 2) Then
                            firstChild = _activeElement.Children(2)
                        End If

                        If (firstChild.GetAttribute("classname").ToLower().Contains("message-data") AndAlso _activeElement.Children.Count > 1) Then
                            firstChild = _activeElement.Children(1)
                            If (firstChild.GetAttribute("classname").ToLower().Contains("edit-bubble-emotion") AndAlso _activeElement.Children.Count > 2) Then
                                firstChild = _activeElement.Children(2)
                            End If
                        End If
                        Dim firstClassName = firstChild.GetAttribute("classname").ToLower().Trim()
                        Select Case firstClassName
                            ' The name and date fall back in order: the active element, then the
                            ' first child, then the parent. The content becomes the image source
                            ' inside the file container.
                            Case "file_container"
                                isFile = True
                                If userName.Equals("") Then
                                    userName = firstChild.GetAttribute("un")
                                End If
                                If userName.Equals("") Then
                                    userName = _activeElement.Parent.GetAttribute("un")
                                End If
                                content = StringHelper.GetSrcInImgTag(firstChild.InnerHtml)
                                If messageDate.Equals("") Then
                                    messageDate = firstChild.GetAttribute("tm")
                                End If
                                If messageDate.Equals("") Then
                                    messageDate = _activeElement.Parent.GetAttribute("tm")
                                End If

                                ' The description from the forward scan is kept. Otherwise, a
                                ' forward_message element is first raised four levels to the
                                ' enclosing message.
                                If String.IsNullOrEmpty(fileDescription) Then
                                    If _activeElement.GetAttribute("classname").Contains("forward_message") Then
                                        _activeElement = _activeElement.Parent.Parent.Parent.Parent
                                    End If
                                    fileDescription = StringHelper.GetFileDescription(_activeElement.InnerHtml)
                                End If
                            ' Here the name and date are overwritten from the active element, and
                            ' only empty values fall back to the first child.
                            Case "file", "single_inline"
                                isFile = True
                                userName = _activeElement.GetAttribute("un")
                                If String.IsNullOrEmpty(userName) Then userName = firstChild.GetAttribute("un")
                                messageDate = _activeElement.GetAttribute("tm")
                                If String.IsNullOrEmpty(messageDate) Then messageDate = firstChild.GetAttribute("tm")
                                content = StringHelper.GetSrcInImgTag(_activeElement.InnerHtml)
                                If String.IsNullOrEmpty(fileDescription) Then
                                    fileDescription = StringHelper.GetFileDescription(_activeElement.InnerHtml)
                                End If
                        End Select
                        ' For drive files, the real sender and date are kept in SharedFileSender
                        ' and OrgMessageDate. DisplayName and MessageDate then take the drive
                        ' file's name and date, which is why callers use OrgMessageDate to pick
                        ' the log table.
                        If selectMsgArg.IsDriveFile OrElse classname.Contains("df_reply") Then
                            Dim elementInnerHtml = _activeElement.InnerHtml
                            selectMsgArg.IsDriveFile = True
                            content = StringHelper.GetDriveFileLink(elementInnerHtml, True)
                            selectMsgArg.SharedFileSender = userName
                            selectMsgArg.OrgMessageDate = messageDate
                            userName = StringHelper.GetDriveFileName(elementInnerHtml)
                            messageDate = StringHelper.GetDriveFileDate(elementInnerHtml)
                            selectMsgArg.CreatedName = StringHelper.GetDriveFileCreatedName(elementInnerHtml)
                            isFile = True
                        End If
                    End If
                End If
                selectMsgArg.DisplayName = userName
                selectMsgArg.Content = content
                ' Emoji content is rewritten only when copying. The image tags are kept until the
                ' two replacements have run, and only then are they removed.
                If RegexHelper.IsEmojiIcon(selectMsgArg.Content) Then
                    If iscopy Then
                        _isEmojiMessage = True
                        selectMsgArg.Content = RegexHelper.RemoveAllExceptImgTag(selectMsgArg.Content)
                        selectMsgArg.Content = StringHelper.ReplaceHtmlEmojiToSymbol(selectMsgArg.Content)
                        selectMsgArg.Content = StringHelper.ReplaceEmojiCodeToUniCode(selectMsgArg.Content)
                        selectMsgArg.Content = RegexHelper.RemoveImgTag(selectMsgArg.Content)
                    End If

                End If
                selectMsgArg.MessageID = messageId
                ' Every "c_" is removed, so "c_42" gives OrgMessageID "42" while MessageID keeps
                ' the DOM id "c_42".
                selectMsgArg.OrgMessageID = messageId.Replace("c_", "")
                selectMsgArg.MessageDate = messageDate
                selectMsgArg.IsFile = isFile
                ' IsValid is set only here, so any exception before this point leaves the result
                ' invalid after logging.
                selectMsgArg.IsValid = True
                selectMsgArg.FileDescription = fileDescription
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return selectMsgArg
    End Function

#Region "Starred Message"
    ''' <summary>
    ''' For a forwarded message, ParentID replaces the message ID, so the star applies to the
    ''' containing message.
    ''' </summary>
    Private Sub mnustarredmessage_Click(sender As Object, e As EventArgs) Handles mnustarredmessage.Click
        Try
            Dim selectMsgArg = GetSelectMessageDetails()
            If Not selectMsgArg.IsValid Then Exit Sub
            ' The log table is chosen from the message date (OrgMessageDate for a drive file), so
            ' a message with an unparsable date cannot be starred.
            Dim tbName As String = OMLOGDB.CTableName(ToDateTime(If(selectMsgArg.IsDriveFile, selectMsgArg.OrgMessageDate, selectMsgArg.MessageDate)))
            Dim messageID = selectMsgArg.OrgMessageID
            If Not String.IsNullOrEmpty(selectMsgArg.ParentID) Then
                messageID = selectMsgArg.ParentID
            End If

            ToggleStarredMessage(messageID, tbName, selectMsgArg.DisplayName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Toggles the star on a message. An existing star is deleted using the user and group key
    ''' stored with it. Otherwise the key is looked up in tableName and the star is added, unless
    ''' deleteOnly is set, in which case nothing happens. The menu text and image are set to show
    ''' the action that the next click will perform.
    ''' </summary>
    Private Sub ToggleStarredMessage(messageID As String, Optional tableName As String = "", Optional displayName As String = "", Optional deleteOnly As Boolean = False)
        Try
            Dim webview = webViewLog
            Dim msg = StarredMessagesHelper.GetStarredMessage(messageID)
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                StarredMessagesHelper.DeleteMessage(msg.UserID, msg.GroupchatKey, messageID, True, webview)
                mnustarredmessage.Text = ChangeLanguageForText("Star this Message")
                mnustarredmessage.Image = My.Resources.stary
            Else
                If Not deleteOnly Then
                    Dim userMsg = OMLOGDB.GetStarredMessageKey(messageID, tableName)
                    StarredMessagesHelper.AddMessage(tableName, userMsg.UserID, userMsg.GroupchatKey, messageID, displayName, True, webview)
                    mnustarredmessage.Text = ChangeLanguageForText("Unstar this Message")
                    mnustarredmessage.Image = My.Resources.grey_cross
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblSearchIcon_Click(sender As Object, e As EventArgs) Handles lblSearchIcon.Click
        SearchFilter()
    End Sub
#End Region

    ''' <summary>
    ''' Only the first div under the message element whose id equals elementID gets the new HTML.
    ''' The image class script is called with the message id, not elementID.
    ''' </summary>
    Public Sub LoadContentToElement(messageId As String, elementID As String, content As String, isImageFile As Boolean, fileDescription As String)
        Try
            Dim messageElement = webViewLog.Document.GetElementById(messageId)
            If messageElement IsNot Nothing Then
                Dim divs = messageElement.GetElementsByTagName("div")
                If divs IsNot Nothing Then
                    For Each div As HtmlElement In divs
                        If div.Id = elementID Then
                            div.InnerHtml = content
                            If isImageFile Then
                                Dim imageCss = Actions.GetFileImageCss(fileDescription)
                                webViewLog.Document.InvokeScript("setelementclassname", New String() {messageId, imageCss})
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the element exists and was rewritten. If the element's current HTML
    ''' contains name markup, the profile and name HTML are put back in front of the new content so
    ''' the header survives the replacement.
    ''' </summary>
    Public Function LoadContentToElementWithNameHTML(elementID As String, content As String, Optional nameHtml As String = "", Optional profileHtml As String = "", Optional isImageFile As Boolean = False, Optional fileDescription As String = "") As Boolean
        Dim isLoaded As Boolean = False
        Try
            Dim element = webViewLog.Document.GetElementById(elementID)
            If element IsNot Nothing Then
                If StringHelper.IsContainsNameHtml(element.InnerHtml) Then
                    content = profileHtml & nameHtml & content
                End If
                element.InnerHtml = content
                If isImageFile Then
                    Dim imageCss = Actions.GetFileImageCss(fileDescription)
                    webViewLog.Document.InvokeScript("setelementclassname", New String() {elementID, imageCss})
                End If
                isLoaded = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return isLoaded
    End Function

    ''' <summary>
    ''' Looks up the status element "b_" plus the message ID and reads the class of its first img.
    ''' The raw value goes to orgClassName, and "read" and "edit" are mapped to "delivered" and
    ''' "edit-delivered". A missing element gives an empty string. An element with no img throws at
    ''' the index, the exception is logged, and the result stays empty.
    ''' </summary>
    Public Function GetMessageStatusClass(messageID As String, Optional ByRef orgClassName As String = "") As String
        Dim statusClass As String = String.Empty
        Try
            Dim statusElement = webViewLog.Document.GetElementById(String.Format("b_" & messageID))
            If statusElement Is Nothing Then Return statusClass
            Dim imageClass As String = statusElement.GetElementsByTagName("img")(0).GetAttribute("className").ToLower()
            orgClassName = imageClass
            Select Case imageClass
                Case "read"
                    statusClass = "delivered"
                Case "edit"
                    statusClass = "edit-delivered"
                Case Else
                    statusClass = imageClass
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return statusClass
    End Function

    ''' <summary>
    ''' Opens the forward dialog for the selected message. Local files are forwarded by path, and
    ''' drive files are forwarded by their link.
    ''' </summary>
    Private Sub mnuForward_Click(sender As Object, e As EventArgs) Handles mnuForward.Click
        Dim localPath As String = Nothing
        Dim parentKey As String = Nothing
        Dim userID As Long
        Try
            If _activeElement Is Nothing Then Return
            Dim content As String = String.Empty
            Dim messageID As String = String.Empty
            Dim displayName As String = String.Empty
            Dim messageDate As String = String.Empty
            Dim selectMsgArg = GetSelectMessageDetails()
            If Not selectMsgArg.IsValid Then Return
            content = selectMsgArg.Content
            displayName = selectMsgArg.DisplayName
            messageID = selectMsgArg.MessageID
            messageDate = selectMsgArg.MessageDate
            Dim isFile As Boolean = selectMsgArg.IsFile
            content = StringHelper.ReplaceMessageForSave(content)
            If Not String.IsNullOrEmpty(selectMsgArg.FileDescription) Then
                selectMsgArg.FileDescription = StringHelper.ReplaceMessageForSave(selectMsgArg.FileDescription)
            End If
            ' A failed URI conversion is swallowed and leaves localPath as Nothing. File.Exists
            ' then returns False for it, so the forward is abandoned for missing files.
            If isFile AndAlso Not selectMsgArg.IsDriveFile Then
                Try
                    localPath = ConvertFileUriToLocalPath(content)
                Catch ex As Exception
                End Try
                If Not IO.File.Exists(localPath) Then Return
                content = localPath
            End If
            Dim orgMessageID = selectMsgArg.OrgMessageID
            If Not String.IsNullOrEmpty(selectMsgArg.ParentID) Then
                orgMessageID = selectMsgArg.ParentID
            End If
            ' The log table comes from the message date, or from OrgMessageDate for drive files.
            ' Without a stored record, the forward stops.
            Dim userLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(CDate(IIf(selectMsgArg.IsDriveFile, ToDateTime(selectMsgArg.OrgMessageDate), ToDateTime(messageDate)))), 0L, orgMessageID, "", False, False, False, 0L)
            If userLog Is Nothing Then Return
            Dim filterUsers = My.Forms.frmMain.GetFilterUsersList()
            If String.IsNullOrEmpty(filterUsers) Then
                filterUsers = CStr(userLog.UserID.Value)
            Else
                filterUsers = String.Format("{0};{1}", filterUsers, userLog.UserID)
            End If
            ' Returns without script calls once the form is disposed.
            If IsDisposed Then Return
            If Not String.IsNullOrEmpty(selectMsgArg.OrgMessageID) Then
                webViewLog.Document.InvokeScript("selectelement", New String() {messageID})
            End If
            If Not userLog.IsChatRoom Then
                If Not userLog.IsGroupChat Then
                    userID = userLog.UserID.Value
                End If
            End If
            Dim forwardForm As New ForwardMessage
            displayName = StringHelper.DecodeEscapeSingleQuotes(displayName)
            ' Room and group messages use the group chat key. Other messages look up the sender by
            ' display name. parentKey can stay Nothing.
            If userLog.IsChatRoom OrElse userLog.IsGroupChat Then
                parentKey = userLog.GroupChatKey
            ElseIf Not String.IsNullOrEmpty(displayName) Then
                Dim user = UserCollection.GetUserByName(displayName)
                If user IsNot Nothing Then
                    parentKey = CStr(user.UserId)
                End If
            End If
            forwardForm.ParentKey = parentKey
            userID = 0
            forwardForm.Init(displayName, content, messageDate, isFile, userID, selectMsgArg.OrgMessageID, False, "", selectMsgArg.FileDescription, selectMsgArg.IsDriveFile)
            ' ShowDialog blocks while the message stays highlighted. A form shown as a dialog is
            ' not disposed on close, so it is disposed here before the highlight is removed.
            forwardForm.ShowDialog()
            forwardForm.Dispose()
            webViewLog.Document.InvokeScript("unselectelement", New String() {messageID})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuReplyMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyMessage.Click
        Try
            ReplyMessage(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by reply and quote. With isQuoteSelection, only the browser selection from
    ''' GetSelectedContent is quoted instead of the whole message, but the lookups are the same.
    ''' </summary>
    Private Sub ReplyMessage(Optional isQuoteSelection As Boolean = False)
        Dim jid As OM.Packet.Jid = Nothing
        Dim localPath As String = Nothing
        Dim userID As Long
        Try
            If _activeElement Is Nothing Then Return
            Dim content As String = String.Empty
            Dim messageID As String = String.Empty
            Dim displayName As String = String.Empty
            Dim messageDate As String = String.Empty
            Dim selectMsgArg = GetSelectMessageDetails()
            If Not selectMsgArg.IsValid Then Return
            If isQuoteSelection Then
                content = GetSelectedContent()
            Else
                content = selectMsgArg.Content
            End If
            displayName = selectMsgArg.DisplayName
            messageID = selectMsgArg.MessageID
            messageDate = selectMsgArg.MessageDate
            Dim isFile As Boolean = selectMsgArg.IsFile
            content = StringHelper.ReplaceMessageForSave(content)
            If isFile AndAlso Not selectMsgArg.IsDriveFile Then
                Try
                    localPath = ConvertFileUriToLocalPath(content)
                Catch ex As Exception
                End Try
                If Not IO.File.Exists(localPath) Then Return
                content = localPath
            End If
            Dim orgMessageID = selectMsgArg.OrgMessageID
            If Not String.IsNullOrEmpty(selectMsgArg.ParentID) Then
                orgMessageID = selectMsgArg.ParentID
            End If
            Dim userLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(CDate(IIf(selectMsgArg.IsDriveFile, ToDateTime(selectMsgArg.OrgMessageDate), ToDateTime(messageDate)))), 0L, orgMessageID, "", False, False, False, 0L)
            If userLog Is Nothing Then Return
            ' A forwarded message with no OrgMessageID of its own takes the parent ID used for the
            ' lookup, so the highlight and the reply target both have an id.
            If String.IsNullOrEmpty(selectMsgArg.OrgMessageID) Then
                selectMsgArg.OrgMessageID = orgMessageID
            End If
            Dim filterUsers = My.Forms.frmMain.GetFilterUsersList()
            If String.IsNullOrEmpty(filterUsers) Then
                filterUsers = CStr(userLog.UserID.Value)
            Else
                filterUsers = String.Format("{0};{1}", filterUsers, userLog.UserID)
            End If
            If IsDisposed Then Return
            If Not String.IsNullOrEmpty(selectMsgArg.OrgMessageID) Then
                webViewLog.Document.InvokeScript("selectelement", New String() {messageID})
            End If
            If Not userLog.IsChatRoom Then
                If Not userLog.IsGroupChat Then
                    userID = userLog.UserID.Value
                End If
            End If
            displayName = StringHelper.DecodeEscapeSingleQuotes(displayName)
            ' Rooms and group chats address a Jid built from the group key and the client's
            ' display name. Direct chats use the sender's Jid, and with no Jid the reply is not
            ' opened.
            If userLog.IsChatRoom OrElse userLog.IsGroupChat Then
                jid = CreateJID(userLog.GroupChatKey, ExClient.Client().Displayname)
            Else
                Dim user = UserCollection.GetUser(CInt(userLog.UserID.Value))
                If user IsNot Nothing Then
                    jid = user.JKey
                End If
            End If
            If jid Is Nothing Then Return
            Dim replyForm As New frmReplyMessage
            Dim replyMessageID = selectMsgArg.OrgMessageID
            ' The parent ID replaces the reply target only for forwarded messages.
            If selectMsgArg.IsForward AndAlso Not String.IsNullOrEmpty(selectMsgArg.ParentID) Then
                replyMessageID = selectMsgArg.ParentID
            End If
            replyForm.Init(jid, replyMessageID, displayName, content, messageDate, isFile, userLog.IsChatRoom.Value, userLog.IsGroupChat.Value, False, Nothing, selectMsgArg.IsDriveFile, isQuoteSelection, selectMsgArg.CreatedName)
            replyForm.ShowDialog()
            replyForm.Dispose()
            ' The log view can be disposed while the modal reply form is open, so it is checked
            ' before the unselect script runs.
            If Not webViewLog.IsDisposed Then
                webViewLog.Document.InvokeScript("unselectelement", New String() {messageID})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuReactMessage_Click(sender As Object, e As EventArgs) Handles mnuReactMessage.Click
        Try
            Dim selectMsgArg = GetSelectMessageDetails()
            If Not selectMsgArg.IsValid Then Return
            ' Asks the page script to show the reaction picker for the message, passing an empty
            ' first argument and the ID without its "c_" prefix.
            webViewLog.Document.InvokeScript("autoshowreactemoji", New String() {"", selectMsgArg.OrgMessageID})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current selection in the MSHTML document as a text range and formats both its HTML
    ''' and its trimmed text. It returns an empty string when the range has no text, and Nothing if
    ''' reading the selection throws.
    ''' </summary>
    Public Function GetSelectedContent() As String
        Dim selectedContent As String = Nothing
        Try
            Dim range = CType(CType(webViewLog.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            If range.text IsNot Nothing Then
                selectedContent = ICHAT_DESIGN.FormatCopyMessage(range.htmlText, range.text.Trim())
            Else
                selectedContent = ""
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return selectedContent
    End Function

    ''' <summary>
    ''' Quote selection is a reply whose content is limited to the selected text.
    ''' </summary>
    Private Sub mnuQuoteSelection_Click(sender As Object, e As EventArgs) Handles mnuQuoteSelection.Click
        Try
            ReplyMessage(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
