' Turns a message element in the chat's web view into a SelectMessageArg, then uses that result to
' forward, acknowledge, reply to or look up the message. It also keeps each chat's incoming
' message queue and drains it one message at a time on the UI thread. The menu handlers act on
' _activeElement. They read its details through GetSelectMessageDetails and then change the page
' through InvokeScript calls (selectelement, updateacknowledgement, inerthtmlafterelement,
' scrolltoelement), while the state is stored through Actions and MessageAcknowledgement. Page
' elements are found by a message id with a prefix: c_ for the message, a_ for its acknowledgement
' and b_ for its status bullet. The ExtendsChatArgs from GetExtendsArg carries the per-chat queue
' and reply state, and _lock guards every queue access.
Imports OM
Imports OM.Common
Imports OM.Controls
Imports OM.Controls.Common
Imports OM.Controls.ContainerControl
Imports OM.Core.[Public].Services.Notify
Imports OM.Core.Extension
Imports OM.Core.[Public].ExpandAndCollapse
Imports OM.Drawing.Drawing
Imports OM.HDD.File
Imports OM.HDD.Folder
Imports OM.HttpServer.Server
Imports OM.IO.DataAccess
Imports OM.Net
Imports OM.Net.Client.Server.Client
Imports OM.Net.Forwarding
Imports OM.Net.Network
Imports OM.Net.P2P
Imports OM.Net.Packet
Imports OM.Net.Packet.ChatModule
Imports OM.Net.Common
Imports OM.Settings
Imports OM.Win32.API
Imports OM.Win32.API.Wininet
Imports OM.Win32.IM
Imports PrivoRio.MessengerCoreModule.Necessary
Imports PrivoRio.MessengerCoreModule.Acknowledgement

Partial Public Class ChatMaster

    Inherits OM.Plugin.Details


#Region "Forward Message"
    ''' <summary>
    ''' Reads a message's id, sender, time, content and file flags from the element's attributes
    ''' (id, orghash, un, tm), its classes and its pre tag. IsValid becomes True only when the
    ''' element's class matches one of the message forms checked below. Otherwise, or after a logged
    ''' exception, the caller gets the partly filled arg with IsValid False.
    ''' </summary>
    Public Function GetSelectMessageDetails(ByVal ele As HtmlElement, Optional iscopy As Boolean = False) As SelectMessageArg
        Dim selMsgArgs = New SelectMessageArg
        Try
            Dim messageData As String = ele.InnerHtml
            Dim classname As String = ele.GetAttribute("classname").ToLower
            Dim msgId As String = String.Empty
            Dim displayName As String = String.Empty
            Dim msgTime As String = String.Empty
            Dim htmlEleColl As HtmlElementCollection
            Dim isFile = False
            Dim fileDesc As String = String.Empty

            ' Computed before the trim; a Contains test gives the same result either way.
            Dim isPinMessage = classname.Contains("pin-message")
            If classname IsNot Nothing Then classname = classname.Trim

            ' The content starts as the inner HTML of the first pre tag, replacing the InnerHtml
            ' read above; without a pre tag it becomes an empty string on the next line.
            messageData = StringHelper.GetFirstPreTagInnerHtml(ele)

            If messageData Is Nothing Then messageData = String.Empty

            ' For a forward, the div descendants are walked in document order. The forward_message
            ' div becomes the element used below, and its plain text becomes the content. A
            ' small_file div ends the walk: its parent becomes the element and its image src
            ' becomes the content.
            If ele.InnerHtml.Contains("class=""forward_message") Then
                htmlEleColl = ele.GetElementsByTagName("div")
                If htmlEleColl.Count > 0 Then
                    selMsgArgs.IsForward = True
                    fileDesc = StringHelper.GetFileDescription(ele.InnerHtml)
                    For Each fele As HtmlElement In htmlEleColl
                        Dim fclass As String = fele.GetAttribute("classname")
                        ' The class is normalised by Actions.ReplaceBigImageCss and trimmed before
                        ' the exact Select matches.
                        If fclass IsNot Nothing Then fclass = Actions.ReplaceBigImageCss(fclass).Trim
                        Select Case fclass
                            Case "forward_message"
                                ele = fele
                                messageData = fele.InnerText
                                ' Three levels up is the message that contains the forward. Its id
                                ' without "c_", its tm and its un become the parent id, date and
                                ' name; the acknowledge handler uses ParentID in place of
                                ' OrgMessageID.
                                If fele.Parent.Parent.Parent IsNot Nothing Then
                                    selMsgArgs.ParentID = fele.Parent.Parent.Parent.GetAttribute("id")
                                    If Not String.IsNullOrEmpty(selMsgArgs.ParentID) Then
                                        selMsgArgs.ParentID = selMsgArgs.ParentID.Replace("c_", "")
                                        selMsgArgs.ParentDate = fele.Parent.Parent.Parent.GetAttribute("tm")
                                        selMsgArgs.ParentName = fele.Parent.Parent.Parent.GetAttribute("un")
                                    End If
                                End If

                            ' Exit For stops later divs from overriding the file element and src.
                            Case "small_file"
                                ele = fele.Parent
                                isFile = True
                                messageData = StringHelper.GetSrcInImgTag(fele.InnerHtml)
                                Exit For
                        End Select

                    Next
                End If
            ElseIf RegexHelper.IsDriveFileLink(ele.InnerHtml) Then
                ' Only the flag is set here; the drive link, name and date are filled in the
                ' file-class step further down.
                selMsgArgs.IsDriveFile = True
            ElseIf ele.InnerHtml.Contains("class=""poll-container") Then
                ' The content becomes the poll question with a prefix, e.g. the question "Lunch?"
                ' becomes "Poll ➔ Lunch?".
                messageData = RegexHelper.GetPollQuestion(ele.InnerHtml)
                If Not String.IsNullOrEmpty(messageData) Then messageData = "Poll ➔ " & messageData
            ElseIf messageData Is Nothing OrElse messageData.Contains("This message has been removed") Then
                ' A removed message jumps straight to the return, so IsValid stays False.
                GoTo END_PROCESS
            End If

            If messageData Is Nothing Then messageData = String.Empty
            ' Collapses any class that contains notify_container, e.g. "notify_container mine", to
            ' the exact value so the equality tests below match.
            If classname.Contains("notify_container") Then classname = "notify_container"

            ' Only these elements give a valid result: a class that ICHAT_DESIGN accepts,
            ' filename, forward_message, notify_container, any emotion class, a pin message, or a
            ' link whose grandparent has an accepted message class.
            If ICHAT_DESIGN.IsMatchCss(classname) OrElse classname = "filename" OrElse classname = "forward_message" _
                OrElse classname = "notify_container" OrElse classname.StartsWith("emotion") OrElse isPinMessage OrElse
           (ele.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(ele.Parent.Parent.GetAttribute("classname").ToLower)) Then
                ' An emotion div holds only the emoji, so the parent message supplies the HTML
                ' content and the attributes.
                If classname.StartsWith("emotion") AndAlso ele.TagName = "DIV" Then
                    messageData = ele.Parent.InnerHtml
                    displayName = ele.Parent.GetAttribute("un")
                    msgId = ele.Parent.GetAttribute("id")
                    msgTime = ele.Parent.GetAttribute("tm")
                ElseIf ele.TagName.Equals("A") Then
                    ' For a link, the grandparent is the message, and its plain text is used so
                    ' the anchor markup is not forwarded.
                    messageData = ele.Parent.Parent.InnerText
                    displayName = ele.Parent.Parent.GetAttribute("un")
                    msgId = ele.Parent.Parent.GetAttribute("id")
                    msgTime = ele.Parent.Parent.GetAttribute("tm")
                ElseIf isPinMessage Then
                    ' The first ul holds the pinned message, and GetPinMessageDetails supplies
                    ' every field. An element without a ul throws here; the Catch logs it and the
                    ' arg stays invalid.
                    ele = ele.GetElementsByTagName("ul")(0)
                    Dim pinMessageDetails = GetPinMessageDetails(ele)
                    displayName = pinMessageDetails.DisplayName
                    msgId = pinMessageDetails.MessageId
                    msgTime = pinMessageDetails.MessageTime
                    messageData = pinMessageDetails.Message
                    isFile = pinMessageDetails.IsFile
                    fileDesc = pinMessageDetails.FileDescription
                    selMsgArgs.IsDriveFile = pinMessageDetails.IsDriveFile
                Else
                    ' General case: the element itself is the message container.
                    Dim sHtml = ""
                    If ele.OuterHtml IsNot Nothing Then
                        sHtml = ele.OuterHtml
                    End If
                    ' Emoji data from the pre tag wins. Otherwise, content that holds a link
                    ' (outside a reply container), or a notification, is reduced to the pre tag's
                    ' plain text.
                    Dim msgEmoji = StringHelper.GetFirstPreTagDataMd(ele)
                    If Not String.IsNullOrEmpty(msgEmoji) Then
                        messageData = msgEmoji
                    ElseIf (messageData.ToLower.Contains("</a") AndAlso Not sHtml.Contains("class=""reply_container""") OrElse classname = "notify_container") Then
                        messageData = StringHelper.GetFirstPreTagInnerText(ele)
                    End If
                    displayName = ele.GetAttribute("un")
                    msgId = ele.GetAttribute("id")
                    ' When orghash is present it replaces the element id as the message id.
                    If Not String.IsNullOrEmpty(ele.GetAttribute("orghash")) Then
                        msgId = ele.GetAttribute("orghash")
                    End If
                    msgTime = ele.GetAttribute("tm")
                    ' Finds the child that holds the content. If the first child is uphoto, the
                    ' third child is taken. If the child found so far is message-data, the second
                    ' child is taken instead, and the third if that one is edit-bubble-emotion.
                    ' E.g. children [uphoto, name, file_container] give Children(2).
                    If ele.FirstChild IsNot Nothing Then
                        Dim myNode As HtmlElement = ele.FirstChild
                        If myNode.GetAttribute("classname").ToLower.Contains("uphoto") AndAlso ele.Children.Count > 2 Then
                            myNode = ele.Children(2)
                        End If
                        If myNode.GetAttribute("classname").ToLower.Contains("message-data") AndAlso ele.Children.Count > 1 Then
                            myNode = ele.Children(1)
                            If myNode.GetAttribute("classname").ToLower.Contains("edit-bubble-emotion") AndAlso ele.Children.Count > 2 Then
                                myNode = ele.Children(2)
                            End If
                        End If
                        classname = myNode.GetAttribute("classname").ToLower.Trim
                        ' Removes state classes so the Select matches exactly, e.g.
                        ' "file_container s_file_container has-img" becomes "file_container".
                        classname = classname.Replace("s_file_container", "").Replace("r_file_container", "").Replace("retry-active", "").Replace("has-img", "").Trim
                        Select Case classname
                            ' In a file group, the src of the clicked image (data-src first) wins
                            ' over the group's first img, so the image that was clicked is the one
                            ' used.
                            Case "filegroup-container"
                                isFile = True
                                displayName = myNode.GetAttribute("un")
                                messageData = GetClickedImageSrc(ele)
                                If String.IsNullOrEmpty(messageData) Then
                                    messageData = StringHelper.GetSrcInImgTag(myNode.InnerHtml)
                                End If
                                msgTime = myNode.GetAttribute("tm")
                                If String.IsNullOrEmpty(fileDesc) Then
                                    ' When the element is the forward_message div, the description
                                    ' is read from the whole message three levels up.
                                    If ele.GetAttribute("classname").Contains("forward_message") Then ele = ele.Parent.Parent.Parent
                                    fileDesc = StringHelper.GetFileDescription(ele.InnerHtml)
                                End If
                            Case "file_container"
                                isFile = True
                                displayName = myNode.GetAttribute("un")
                                messageData = StringHelper.GetSrcInImgTag(myNode.InnerHtml)
                                msgTime = myNode.GetAttribute("tm")
                                If String.IsNullOrEmpty(fileDesc) Then
                                    If ele.GetAttribute("classname").Contains("forward_message") Then ele = ele.Parent.Parent.Parent
                                    fileDesc = StringHelper.GetFileDescription(ele.InnerHtml)
                                End If
                            ' Sender and time come from the message element first and fall back to
                            ' the content node.
                            Case "file", "single_inline"
                                isFile = True
                                displayName = ele.GetAttribute("un")
                                If String.IsNullOrEmpty(displayName) Then displayName = myNode.GetAttribute("un")
                                msgTime = ele.GetAttribute("tm")
                                If String.IsNullOrEmpty(msgTime) Then msgTime = myNode.GetAttribute("tm")
                                messageData = StringHelper.GetSrcInImgTag(myNode.InnerHtml)
                                If String.IsNullOrEmpty(fileDesc) Then
                                    fileDesc = StringHelper.GetFileDescription(ele.InnerHtml)
                                End If
                        End Select

                        ' For a drive file, the content becomes the drive link, the display name
                        ' the file name and the time the file date. The real sender and message
                        ' date move to SharedFileSender and OrgMessageDate.
                        If selMsgArgs.IsDriveFile OrElse classname.Contains("df_reply") Then
                            selMsgArgs.OrgMessageDate = msgTime
                            shtml = ele.InnerHtml
                            selMsgArgs.IsDriveFile = True
                            messageData = StringHelper.GetDriveFileLink(shtml, True)
                            selMsgArgs.SharedFileSender = displayName
                            displayName = StringHelper.GetDriveFileName(shtml)
                            msgTime = StringHelper.GetDriveFileDate(shtml)
                            selMsgArgs.CreatedName = StringHelper.GetDriveFileCreatedName(shtml)
                            isFile = True
                        End If
                    End If
                End If
                ' Name and content are cleaned for every valid form before the ids are set.
                selMsgArgs.DisplayName = StringHelper.DecodeEscapeSingleQuotes(displayName)
                selMsgArgs.Content = StringHelper.RemoveImportantIcon(messageData)
                ' Only the copy path rewrites emoji content into plain symbols with the img tags
                ' removed, and it sets the shared _isEmojiMessage flag; forwarding keeps the HTML.
                If RegexHelper.IsEmojiIcon(selMsgArgs.Content) Then
                    If iscopy Then
                        _isEmojiMessage = True
                        selMsgArgs.Content = RegexHelper.RemoveAllExceptImgTag(selMsgArgs.Content)
                        selMsgArgs.Content = StringHelper.ReplaceHtmlEmojiToSymbol(selMsgArgs.Content)
                        selMsgArgs.Content = StringHelper.ReplaceEmojiCodeToUniCode(selMsgArgs.Content)
                        selMsgArgs.Content = RegexHelper.RemoveImgTag(selMsgArgs.Content)
                    End If
                End If

                selMsgArgs.MessageID = msgId
                ' MessageID keeps the page prefix for scripts, while OrgMessageID drops it, e.g.
                ' "c_ab12" gives "ab12".
                selMsgArgs.OrgMessageID = msgId.Replace("c_", "")
                selMsgArgs.MessageDate = msgTime
                selMsgArgs.IsFile = isFile
                ' This is the only place where the result becomes valid.
                selMsgArgs.IsValid = True
                selMsgArgs.FileDescription = fileDesc
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
END_PROCESS:
        Return selMsgArgs
    End Function
    ''' <summary>
    ''' Uses the element itself when it is an IMG, otherwise its first img descendant, and prefers
    ''' data-src over src. It returns empty when there is no image and Nothing after a logged
    ''' exception.
    ''' </summary>
    Private Function GetClickedImageSrc(ele As HtmlElement) As String
        Try
            If ele.TagName.Equals("IMG", StringComparison.OrdinalIgnoreCase) Then
                Dim src = ele.GetAttribute("data-src")
                If Not String.IsNullOrEmpty(src) Then
                    Return src
                Else
                    Return ele.GetAttribute("src")
                End If
            Else
                Dim imgList As HtmlElementCollection = ele.GetElementsByTagName("img")
                If imgList IsNot Nothing AndAlso imgList.Count > 0 Then
                    Dim imgEle As HtmlElement = imgList(0)
                    Dim src = imgEle.GetAttribute("data-src")
                    If Not String.IsNullOrEmpty(src) Then
                        Return src
                    Else
                        Return imgEle.GetAttribute("src")
                    End If
                Else
                    Return String.Empty
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Parses _activeElement, the element that the menu handlers act on.
    ''' </summary>
    Private Function GetSelectMessageDetails(Optional iscopy As Boolean = False) As SelectMessageArg
        Return GetSelectMessageDetails(_activeElement, iscopy)
    End Function
    Private Sub mnuForwardMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuForwardMessage.Click
        Try
            ' Without an active element there is nothing to forward.
            If _activeElement Is Nothing Then Exit Sub
            Dim selectMsgArg As SelectMessageArg = GetSelectMessageDetails()
            DoForwardMessaege(selectMsgArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the ForwardMessage dialog modally for a valid selection, with the source message
    ''' highlighted in the page while the dialog is open. It returns silently for an invalid arg or
    ''' a local file that no longer exists.
    ''' </summary>
    Public Sub DoForwardMessaege(selMsgArg As SelectMessageArg)
        Try
            If Not selMsgArg.IsValid Then Exit Sub

            Dim orgMsg As String = String.Empty
            Dim parentId As String = String.Empty
            Dim displayName As String = String.Empty
            Dim msgTime As String = String.Empty
            Dim isFile As Boolean
            orgMsg = selMsgArg.Content
            displayName = selMsgArg.DisplayName
            parentId = selMsgArg.MessageID
            msgTime = selMsgArg.MessageDate
            isFile = selMsgArg.IsFile

            ' Content and file description are converted with ReplaceMessageForSave before the
            ' dialog receives them.
            orgMsg = StringHelper.ReplaceMessageForSave(orgMsg)
            If Not String.IsNullOrEmpty(selMsgArg.FileDescription) Then
                selMsgArg.FileDescription = StringHelper.ReplaceMessageForSave(selMsgArg.FileDescription)
            End If
            ' A local file is forwarded by its path: the file URI from the img src is turned into
            ' a local path. Drive files keep their link.
            If isFile AndAlso Not selMsgArg.IsDriveFile Then
                Dim filepath As String
                Try
                    filepath = Func.ConvertFileUriToLocalPath(orgMsg)
                Catch ex As Exception

                End Try
                If Not IO.File.Exists(filepath) Then Exit Sub
                orgMsg = filepath
            End If

            Dim extArg = GetExtendsArg()
            ' The form may have been disposed while the chat args were fetched; then nothing is
            ' shown.
            If IsDisposed Then Exit Sub

            If Not String.IsNullOrEmpty(selMsgArg.OrgMessageID) Then
                ' The highlight is added only when an original id exists, but it is removed after
                ' the dialog in every case.
                webChat.Document.InvokeScript("selectelement", New String() {parentId})
            End If
            Dim frmFM = New ForwardMessage
            displayName = StringHelper.DecodeEscapeSingleQuotes(displayName)
            Dim sendKey As String

            ' For group chats and chat rooms the parent key is the chat's key. In a one-to-one
            ' chat the sender is looked up by display name, and an unknown name leaves the key
            ' Nothing.
            If (extArg.IsChatRoom OrElse extArg.IsGroupChat) Then
                sendKey = extArg.Key
            Else
                If Not String.IsNullOrEmpty(displayName) Then
                    Dim frmusr As LUser = UserCollection.GetUserByName(displayName)
                    If frmusr IsNot Nothing Then sendKey = frmusr.UserId
                End If
            End If

            frmFM.ParentKey = sendKey
            Dim orgParentId As String = parentId.Replace("c_", "")
            Dim parentSize As Long = 0
            ' The dialog gets the id without "c_" and a size of 0.
            frmFM.Init(displayName, orgMsg, msgTime, isFile, parentSize, orgParentId, selMsgArg.IsHtml, "", selMsgArg.FileDescription, selMsgArg.IsDriveFile)
            ' ShowDialog blocks until the user closes the dialog; the form is then disposed before
            ' the highlight is removed.
            frmFM.ShowDialog()
            frmFM.Dispose()

            webChat.Document.InvokeScript("unselectelement", New String() {parentId})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing when the lookup throws.
    ''' </summary>
    Public Function GetElementByID(ByVal id As Object) As HtmlElement
        Try
            Return webChat.Document.GetElementById(id)
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' True when the message c_+messageId parses with the current client's display name.
    ''' displayName receives the parsed name even when the result is False, and stays unchanged when
    ''' the element is missing.
    ''' </summary>
    Private Function IsSenderMessage(ByVal messageId As String, ByRef displayName As String) As Boolean
        Try
            Dim result As Boolean = False
            Dim msgEle As HtmlElement = GetElementByID(String.Format("c_{0}", messageId))
            If msgEle IsNot Nothing Then
                Dim msgDetails As SelectMessageArg = GetSelectMessageDetails(msgEle)
                If msgDetails IsNot Nothing Then
                    displayName = msgDetails.DisplayName
                    If msgDetails.DisplayName = ExClient.Client.Displayname Then result = True
                End If
            End If
            Return result
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Private Sub picViewDesktop_ChangeUICues(ByVal sender As Object, ByVal e As System.Windows.Forms.UICuesEventArgs) Handles picViewDesktop.ChangeUICues

    End Sub
#End Region

#Region "Queue"
    ''' <summary>
    ''' A chat without a queue counts as 0.
    ''' </summary>
    Private Function GetMessageCount(ByVal xArg As ExtendsChatArgs) As Short
        Try
            If xArg.MessageQueue IsNot Nothing Then
                Return xArg.MessageQueue.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Enqueues under _lock without starting a drain; a chat with no queue throws and the exception
    ''' is logged.
    ''' </summary>
    Private Sub AddMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message)
        Try
            SyncLock _lock
                xArg.MessageQueue.Enqueue(msg)
            End SyncLock
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts draining only when the queue was empty before this message arrived. The count check
    ''' and the enqueue share one lock, so two callers cannot both see an empty queue. E.g. an empty
    ''' queue gives isFirst True and the message is processed at once, while a queue holding 2 only
    ''' grows to 3.
    ''' </summary>
    Private Sub AddAndProcessMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message)
        Try
            Dim isFirst As Boolean
            SyncLock _lock
                isFirst = (GetMessageCount(xArg) = 0)
                xArg.MessageQueue.Enqueue(msg)
            End SyncLock
            If isFirst Then
                ProcessMessageFromQueue(xArg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the oldest message under _lock; it returns Nothing for a missing or empty queue.
    ''' </summary>
    Protected Function WriteQueuePull(ByVal xArg As ExtendsChatArgs) As OM.Packet.protocol.client.Message
        SyncLock _lock
            Try
                If xArg.MessageQueue IsNot Nothing AndAlso xArg.MessageQueue.Count > 0 Then
                    Return xArg.MessageQueue.Dequeue()
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Func.LogData(ex)
            Finally

            End Try
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' Handles one message per call by raising PMessage synchronously. If more messages remain, the
    ''' next call is posted through BeginInvoke, so each message runs in its own turn of the UI
    ''' message loop instead of by recursion. The drain stops when the queue is empty or the form is
    ''' disposed.
    ''' </summary>
    Public Sub ProcessMessageFromQueue(ByVal xArg As ExtendsChatArgs)
        Try
            Dim msg As OM.Packet.protocol.client.Message = WriteQueuePull(xArg)
            If msg Is Nothing Then Exit Sub
            RaiseEvent PMessage(msg)

            If GetMessageCount(xArg) > 0 Then
                Try
                    If Not IsDisposed Then BeginInvoke(New MethodInvoker(Sub()
                                                                             ProcessMessageFromQueue(xArg)
                                                                         End Sub))
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Copy clipboard image"
    ''' <summary>
    ''' Both clipboard menu items send through SendPrintScreen.
    ''' </summary>
    Private Sub mnuSendClipboardImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendClipboardImage.Click, mnuSendClipboard.Click
        SendPrintScreen()
    End Sub
#End Region
#Region "Acknowledge"
    Public Sub SetTabColor(ByVal xArg As ExtendsChatArgs)
        ICHAT_TABS.SetTabColor(Me, xArg)
    End Sub
    ''' <summary>
    ''' In DEFAULTVIEW nothing is changed; errors are ignored.
    ''' </summary>
    Public Sub SetActiveColor(ByVal xArg As ExtendsChatArgs)
        Try
            If DEFAULTVIEW Then Exit Sub
            ShowAckIcon(xArg)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' In DEFAULTVIEW the tabs update the icon; otherwise it is shown again.
    ''' </summary>
    Private Sub UpdateAckIcon(ByVal xArg As ExtendsChatArgs)
        Try
            If DEFAULTVIEW Then
                ICHAT_TABS.UpdateAckIcon(Me, xArg)
            Else
                ShowAckIcon(xArg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ShowAckIcon(ByVal xArg As ExtendsChatArgs)
        ICHAT_TABS.ShowAckIcon(Me, xArg)
    End Sub
    ''' <summary>
    ''' Scrolls to the last message of the first unread-acknowledgement table that has a message
    ''' list. E.g. a first list of 3 messages scrolls to c_ plus the third message's id, passing the
    ''' chat key and 1 to the script.
    ''' </summary>
    Public Sub FocusToAcknowledgementMessage(ByVal xArg As ExtendsChatArgs)
        Try
            If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then Exit Sub
            Dim userDetails As AckUnreadUser = AckUnreadMessageCollection.GetUser(xArg.Key)
            If userDetails Is Nothing Then Exit Sub
            Dim tables As AckUnreadUserTable() = userDetails.GetTables
            If tables Is Nothing Then Exit Sub
            Dim msgID As String = ""
            For Each table As AckUnreadUserTable In tables
                If table.MessageList IsNot Nothing Then
                    msgID = table.MessageList(table.MessageList.Count - 1).MessageID
                    Exit For
                End If
            Next
            If String.IsNullOrEmpty(msgID) Then Exit Sub
            webChat.Document.InvokeScript("scrolltoelement", New String() {String.Format("c_{0}", msgID), xArg.Key, 1})
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Marks the selected message as acknowledged. The page bullet is switched, or inserted if
    ''' missing; the acknowledgement is stored through Actions; and a report goes out on _sendKey.
    ''' </summary>
    Private Sub mnuAcknowledgeMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAcknowledgeMessage.Click
        Try
            Dim selMsgArgs As SelectMessageArg = GetSelectMessageDetails()
            If Not selMsgArgs.IsValid Then Exit Sub
            ' For a forward, the acknowledgement applies to the message that contains the forward.
            If selMsgArgs.IsForward AndAlso Not String.IsNullOrEmpty(selMsgArgs.ParentID) Then
                selMsgArgs.OrgMessageID = selMsgArgs.ParentID
            End If
            Dim oldClass As String = String.Empty
            ' The log table name depends on the message's own date, so an older message updates
            ' that date's table.
            Dim tableName As String = OMLOGDB.CTableName(OM.Common.Modcommon.ToDateTime(selMsgArgs.MessageDate))
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If webChat.Document.GetElementById(String.Format("a_{0}", selMsgArgs.OrgMessageID)) IsNot Nothing Then
                ' An existing a_ bullet is switched from s-active to s-inactive by script;
                ' otherwise a new s-inactive bullet is inserted with the current user's name.
                webChat.Document.InvokeScript("updateacknowledgement", New String() {selMsgArgs.OrgMessageID, "s-active", "s-inactive"})
            Else
                InsertAckStatus(xArg, "s-inactive", selMsgArgs.OrgMessageID, tableName, "ack-s-status", "", ExClient.Client.Displayname)
            End If
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Actions.UpdateGroupChatAcknowledgementMessage(xArg.Key, selMsgArgs.OrgMessageID, tableName, True, False, True, False, xArg.IsChatRoom)
            Else
                ' Only in one-to-one chats is the status class read before the update, so a group
                ' chat always reports the lock flag as False.
                Dim orgCssClass As String = selMsgArgs.OrgMessageID
                oldClass = GetMessageStatusClass(orgCssClass)
                Actions.UpdateAcknowledgementMessage(xArg.ToUser.UserId, selMsgArgs.OrgMessageID, tableName, True, False, True, True)
            End If

            ' The lock flag comes from the mapped status, e.g. a "lock" bullet maps to
            ' "lock-delivered", which starts with "lock".
            MessageAcknowledgement.SendAcknowledgeReport(_sendKey, selMsgArgs.OrgMessageID, tableName, oldClass.StartsWith("lock"), xArg.IsGroupChat, xArg.IsChatRoom, xArg.RemoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records that an acknowledgement was sent for the selected message. An r-active bullet is
    ''' inserted, the store is updated with the flags reversed from the acknowledge handler, and
    ''' SendAcknowledgedReport goes out on _sendKey.
    ''' </summary>
    Private Sub mnuSendAcknowledgedMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendAcknowledgedMessage.Click
        Try
            Dim selMsgArgs As SelectMessageArg = GetSelectMessageDetails()
            If Not selMsgArgs.IsValid Then Exit Sub
            Dim cBulletEle As HtmlElement = webChat.Document.GetElementById(String.Format("b_" & selMsgArgs.OrgMessageID))
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim oldClass As String
            If cBulletEle IsNot Nothing Then
                ' The raw class of the bullet's first img is used; with no b_ bullet, oldClass
                ' ends up empty and the lock flag is False.
                oldClass = cBulletEle.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
            End If
            If oldClass Is Nothing Then oldClass = String.Empty
            Dim tableName As String = OMLOGDB.CTableName(OM.Common.Modcommon.ToDateTime(selMsgArgs.MessageDate))
            InsertAckStatus(xArg, "r-active", selMsgArgs.OrgMessageID, tableName, "", "", "")
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Actions.UpdateGroupChatAcknowledgementMessage(xArg.Key, selMsgArgs.OrgMessageID, tableName, False, True, True, False, False)
            Else
                Actions.UpdateAcknowledgementMessage(xArg.ToUser.UserId, selMsgArgs.OrgMessageID, tableName, False, True, True, False)
            End If
            MessageAcknowledgement.SendAcknowledgedReport(_sendKey, selMsgArgs.OrgMessageID, tableName, oldClass.StartsWith("lock"), True, xArg.IsChatRoom, 0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts acknowledgement markup after the message c_+messageID, and does nothing if an a_
    ''' element for that message already exists, so repeated calls add nothing.
    ''' </summary>
    Public Sub InsertAckStatus(ByVal xArg As ExtendsChatArgs, ByVal imgClass As String, ByVal messageID As String, ByVal tableName As String, Optional ByVal additionalClass As String = "", Optional ByVal ackButton As String = "", Optional ByVal displayName As String = "")
        Try
            If webChat.Document.GetElementById(String.Format("a_{0}", messageID)) IsNot Nothing Then Exit Sub
            Dim aClass As String = ICHAT_DESIGN.GetAcknowledgementBulletImage(imgClass)
            Dim cBullet As String = ICHAT_DESIGN.GetAckBubbleBulletMessage(xArg, messageID, aClass, tableName, additionalClass, (xArg.IsChatRoom OrElse xArg.IsGroupChat), displayName, "")

            Dim eleName As String = String.Format("c_{0}", messageID)
            Dim oldAckButton As String = String.Empty
            ' If the design gives no bubble markup, the plain bullet is used, and the ack button
            ' moves before it instead of after: bubble gives bullet & button, fallback gives
            ' button & bullet.
            If String.IsNullOrEmpty(cBullet) Then
                cBullet = ICHAT_DESIGN.GetAckBulletMessage(xArg, messageID, aClass, tableName, "", (xArg.IsChatRoom OrElse xArg.IsGroupChat), displayName, "")
                oldAckButton = ackButton
                ackButton = String.Empty
            End If
            webChat.Document.InvokeScript("inerthtmlafterelement", New String() {eleName, oldAckButton & cBullet & ackButton})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the class of the b_ bullet's first img: read to delivered, lock to lock-delivered, edit
    ''' to edit-delivered, anything else unchanged. It returns empty when there is no bullet or the
    ''' class contains "delete", and also when a bullet without an img throws. orgClassName receives
    ''' the raw class only on the mapping path.
    ''' </summary>
    Public Function GetMessageStatusClass(ByVal messageID As String, Optional ByRef orgClassName As String = "") As String
        Dim msgClass As String = String.Empty
        Try
            Dim cBulletEle As HtmlElement = webChat.Document.GetElementById(String.Format("b_" & messageID))
            If cBulletEle Is Nothing Then Return msgClass
            Dim classname As String = cBulletEle.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
            If classname.Contains("delete") Then Return msgClass
            orgClassName = classname
            Select Case classname
                Case "read"
                    msgClass = "delivered"
                Case "lock"
                    msgClass = "lock-delivered"
                Case "edit"
                    msgClass = "edit-delivered"
                Case Else
                    msgClass = classname
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return msgClass
    End Function

#Region "Update Acknowledge"
#End Region
#End Region
    Public Sub RemoveStarredMessage(ByVal messageID As String)
        Try
            ' The starred state is removed by toggling with empty strings and the remove flag set.
            ToggleStarredMessage(messageID, "", "", True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#Region "Message menu and reply"

    ''' <summary>
    ''' Sets the items of the message menu for the right-clicked message: edit and delete for
    ''' the own messages, private reply and open chat for others' group messages, file items for
    ''' files, pin or unpin. False (no menu) for an element without a message id.
    ''' </summary>
    Public Function ShowEditMessageMenu(messageID As String, messageTime As String, displayName As String, readClassName As String,
                                        isFile As Boolean, isLock As Boolean, isMeeting As Boolean, isNotification As Boolean,
                                        msgDetail As MessageDetails) As Boolean
        Try
            ' An element without a message id gets no menu.
            If String.IsNullOrEmpty(messageID) Then Return False
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return False
            ' A message is the user's own when its unescaped sender name equals the client's
            ' display name; a Nothing name counts as empty.
            Dim isMine As Boolean = StringHelper.DecodeEscapeSingleQuotes(If(displayName, String.Empty)) = ExClient.Client().Displayname
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            Dim isPin As Boolean = msgDetail IsNot Nothing AndAlso msgDetail.IsPinMessage
            Dim isPoll As Boolean = msgDetail IsNot Nothing AndAlso msgDetail.IsPollMessage

            mnuEditMessage.Visible = isMine AndAlso Not isLock AndAlso Not isMeeting AndAlso Not isNotification AndAlso Not isPoll
            ' Delete is shown for own messages or with manager rights, and never for
            ' notifications; its separator follows it.
            mnuDeleteMessage.Visible = (isMine OrElse HaveManagerRightsForAll(xArg)) AndAlso Not isNotification
            tsSepDeleteMessage.Visible = mnuDeleteMessage.Visible
            mnuReplyMessage.Visible = Not isLock
            mnuQuoteSelection.Visible = Not isLock AndAlso Not isFile
            mnuReplyPrivately.Visible = isGroup AndAlso Not isMine
            mnuOpenChat.Visible = isGroup AndAlso Not isMine
            mnuForwardMessage.Visible = Not isLock
            mnuOpenFileFolder.Visible = isFile
            mnuMoveFile.Visible = isFile
            mnuReactMessage.Visible = Not isLock AndAlso Not isNotification
            ' Pin and unpin are never visible together; go-to is offered only for pinned messages.
            mnuPinMessage.Visible = Not isPin AndAlso Not isLock
            mnuUnpinMessage.Visible = isPin
            mnuGoToMessage.Visible = isPin
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shows the message being answered above the send box (for a file, the file); the chat's
    ''' arguments keep it so it comes back when the tab is shown again.
    ''' </summary>
    Public Sub ShowReplyMessage(replyMessageID As String, displayName As String, content As String, messageDate As String, isFile As Boolean,
                                Optional isDriveFile As Boolean = False, Optional fileHash As String = "", Optional childMessage As String = "",
                                Optional isForwardMessage As Boolean = False, Optional isLeave As Boolean = False,
                                Optional isQuoteSelection As Boolean = False, Optional createdName As String = "")
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' The control is created on first use, docked at the top of the send panel, and its
            ' close button hides the reply and clears it.
            If _replyControl Is Nothing Then
                _replyControl = New ReplyMessage With {.Dock = DockStyle.Top, .ShowCancelButton = True}
                AddHandler _replyControl.CloseReply, Sub() HideReplyMessage(True)
                pnlSendContainer.Controls.Add(_replyControl)
            End If
            _replyControl.Tag = replyMessageID
            _replyControl.MessageDate = messageDate
            _replyControl.IsLeave = isLeave
            _replyControl.IsQuoteSelection = isQuoteSelection
            _replyControl.IsForwardMessage = isForwardMessage
            _replyControl.lblName.Text = displayName
            ' A file is shown as a file entry; text is shown with its HTML tags removed.
            If isFile Then
                _replyControl.AssignFile(content, displayName, isDriveFile, createdName)
            Else
                _replyControl.HideFile()
                _replyControl.lblMessage.Text = RegexHelper.RemoveHTMLTag(content, True)
            End If
            _replyControl.SetChildMessage(childMessage)
            _replyControl.Init()
            ' Forwards and replies get different colours from ICHAT_DESIGN.
            _replyControl.SetColor(IIf(isForwardMessage, ICHAT_DESIGN.GetForwardMessageColor(True), ICHAT_DESIGN.GetReplyMessageColor(True)))
            _replyControl.AdjustHeight()
            _replyControl.SetMessageTooltip()
            _replyControl.Visible = True

            ' The reply is also kept on the chat's args so it can be shown again when the tab
            ' comes back.
            xArg.isreply = True
            xArg.replymessageID = replyMessageID
            xArg.replydisplayName = displayName
            xArg.replycontent = content
            xArg.replymessageDate = messageDate
            xArg.replyisFile = isFile
            xArg.IsReplyLeave = isLeave
            xArg.IsQuoteSelection = isQuoteSelection
            SetSendFocus(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Takes the reply away; clearReply also forgets it for the chat.</summary>
    Public Sub HideReplyMessage(clearReply As Boolean)
        Try
            If _replyControl IsNot Nothing Then
                ' The control is disposed and dropped, so the next ShowReplyMessage builds a new
                ' one.
                pnlSendContainer.Controls.Remove(_replyControl)
                _replyControl.Dispose()
                _replyControl = Nothing
            End If
            ' Without clearReply the chat's args keep the reply so it can be shown again.
            If Not clearReply Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            xArg.isreply = False
            xArg.replymessageID = String.Empty
            xArg.replydisplayName = String.Empty
            xArg.replycontent = String.Empty
            xArg.replymessageDate = String.Empty
            xArg.replyisFile = False
            xArg.IsReplyLeave = False
            xArg.IsQuoteSelection = False
            ' The file-drop flag is cleared together with the reply state.
            xArg.isFiledrop = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


    ''' <summary>The new text wrapped as reply JSON with the message shown in the reply control.</summary>
    Private Function GetReplyJsonMessage(newMessage As String) As String
        Try
            ' With no reply shown, the text is sent unchanged; it is also returned unchanged after
            ' a logged exception.
            If _replyControl Is Nothing Then Return newMessage
            ' A quote selection uses the text kept in the label's Tag, otherwise the label text,
            ' with emoji codes converted to Unicode. A drive file always uses the Tag, without the
            ' conversion.
            Dim quoted As String = StringHelper.ReplaceEmojiCodeToUniCode(If(_replyControl.IsQuoteSelection, CStr(_replyControl.lblMessage.Tag), _replyControl.lblMessage.Text))
            If _replyControl.IsDriveFile Then quoted = CStr(_replyControl.lblMessage.Tag)
            Return StringHelper.GetReplyJsonMessage(newMessage, _replyControl.lblName.Text, _replyControl.MessageDate, quoted, _replyControl.IsFile, "", "", "", False, _replyControl.ReplyPrivateKey, "", _replyControl.IsDriveFile, _replyControl.IsQuoteSelection, "")
        Catch ex As Exception
            LogData(ex)
        End Try
        Return newMessage
    End Function

    ''' <summary>A sealed chat: nothing of it is kept in the logs.</summary>
    Public Function IsSecureChat(xArg As ExtendsChatArgs) As Boolean
        ' A missing chat arg counts as not sealed.
        Return xArg IsNot Nothing AndAlso xArg.IsSeal
    End Function

    ''' <summary>The selected-message details of the message shown under id c_ + messageID.</summary>
    Public Function GetSelectMessageDetailsByMessageID(messageID As String) As SelectMessageArg
        Try
            ' Any "c_" is stripped before the prefix is added, so "ab" and "c_ab" both find c_ab.
            ' A missing element gives a new arg that is not valid.
            Dim ele As HtmlElement = GetElementByID("c_" & messageID.Replace("c_", ""))
            If ele IsNot Nothing Then Return GetSelectMessageDetails(ele)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return New SelectMessageArg
    End Function

    ''' <summary>A file's forward link: the file message is forwarded as the menu would.</summary>
    Public Sub QuickForward(fileHash As String, messageID As String)
        Try
            ' An invalid arg, e.g. for an unknown id, makes DoForwardMessaege return without a
            ' dialog.
            DoForwardMessaege(GetSelectMessageDetailsByMessageID(messageID))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The element of a message parsed from its markup alone (outside the page), for reading its
    ''' details; Nothing when the page can't be had.
    ''' </summary>
    Public Function GetIHtmlDocument(html As String) As mshtml.IHTMLElement
        Try
            ' A hidden browser, disposed when the Using block ends, parses the markup without
            ' touching the chat page.
            Using browser As New WebBrowser With {.ScriptErrorsSuppressed = True}
                browser.DocumentText = html
                If browser.Document Is Nothing Then Return Nothing
                ' The markup is written into a newly opened document. The body's first child is
                ' returned, so html should begin with the message element itself.
                browser.Document.OpenNew(True)
                browser.Document.Write(html)
                Dim doc As mshtml.IHTMLDocument2 = TryCast(browser.Document.DomDocument, mshtml.IHTMLDocument2)
                If doc Is Nothing OrElse browser.Document.Body Is Nothing Then Return Nothing
                Dim first As HtmlElement = browser.Document.Body.FirstChild
                If first Is Nothing Then Return Nothing
                Return TryCast(first.DomElement, mshtml.IHTMLElement)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

End Class
