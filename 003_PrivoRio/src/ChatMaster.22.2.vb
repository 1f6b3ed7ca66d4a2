' Reads a chat bubble out of the embedded browser's HTML and turns it into a SelectMessageArg.
' That result is then used to forward a message, to acknowledge it, or to mark it as acknowledged,
' which updates both the page (through InvokeScript calls) and the stored acknowledgement state.
' Bubbles are found by id prefixes followed by the original message id: c_ for the bubble itself,
' a_ for its acknowledgement bullet and b_ for its status image. A per-session message queue
' guarded by _lock feeds ProcessMessageFromQueue, which pulls one message at a time and raises
' PMessage. Most methods catch exceptions and log them through LogData instead of rethrowing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports OM.Packet
Imports OM.Packet.protocol.server
Imports OM.Packet.protocol.client
Imports MSScriptControl
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports PrivoRio.Forms
Imports PrivoRio.Forms.EventSetter
Imports OM.User
Imports System.Web.script.Serialization
Imports Microsoft.VisualBasic.PowerPacks.Clipboard
Imports EventDispatcher
Imports OM.DragDrop
Imports System.Windows.Input
Imports PrivoRio.Forms.Group
Imports PrivoRio.Forms.Group.Sql
Imports PrivoRio.Forms.Group.ThreadTask
Imports CallMessage
Imports CallMessage.Protocol.server
Imports CallMessage.Entity
Imports CallMessage.Forms
Imports PrivoRio.Converter
Imports OM.Common
Imports PrivoRio.OMDB
Imports System.Data.SqlClient
Imports SharpCompress
Imports PrivoRio.Common
Imports Microsoft.Win32
Imports PrivoRio.File
Imports System.Reflection.Emit
Imports OM.DragDrop.DragDropHelper
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Text.RegularExpressions.Regex
Imports OM.Client.ClientActions.SenderChatActions
Imports OM.ChatCommands
Imports System.Threading.Thread

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Always returns a SelectMessageArg object, never Nothing, but IsValid becomes True only at
    ''' the very end, when the element (or the ancestor it resolves to) matches one of the
    ''' recognised bubble classes. Removed messages, unrecognised elements and exceptions all yield
    ''' an unfilled argument, so callers must check IsValid. The iscopy flag only changes how
    ''' emoji-only content is converted.
    ''' </summary>
    Public Function GetSelectMessageDetails(ele As HtmlElement, Optional iscopy As Boolean = False) As SelectMessageArg
        Dim selMsgArg As New SelectMessageArg
        Try
            Dim innerHtml As String = ele.InnerHtml
            ' The class is read through the "classname" attribute name and lower-cased, so every
            ' class comparison below is case-insensitive.
            Dim cssName As String = ele.GetAttribute("classname").ToLower()
            Dim messageID As String = String.Empty
            Dim displayName As String = String.Empty
            Dim clas As String = String.Empty
            Dim isFile As Boolean = False
            Dim eles As HtmlElementCollection
            Dim fileDescription As String = String.Empty
            ' The pin flag is taken from the original class string, so later reassignments of
            ' cssName do not change it.
            Dim isPinMessage As Boolean = cssName.Contains("pin-message")
            If cssName IsNot Nothing Then cssName = cssName.Trim
            ' From here innerHtml holds only the first pre tag's HTML; the full ele.InnerHtml is
            ' still what the branch tests below inspect.
            innerHtml = StringHelper.GetFirstPreTagInnerHtml(ele)
            If innerHtml Is Nothing Then innerHtml = String.Empty
            ' For a forwarded message, the inner divs are scanned. The forward_message div becomes
            ' the element and its text becomes the content, while a small_file div switches the
            ' element to its parent and takes the image src as the content.
            If ele.InnerHtml.Contains("class=""forward_message") Then
                eles = ele.GetElementsByTagName("div")
                If eles.Count > 0 Then
                    selMsgArg.IsForward = True
                    fileDescription = StringHelper.GetFileDescription(ele.InnerHtml)
                    For Each item As HtmlElement In eles
                        Dim eleCssName As String = item.GetAttribute("classname")
                        ' Classes are normalised with ReplaceBigImageCss before the exact
                        ' comparisons, so image-size variants still match "forward_message" or
                        ' "small_file".
                        If eleCssName IsNot Nothing Then eleCssName = Actions.ReplaceBigImageCss(eleCssName).Trim
                        If eleCssName = "forward_message" Then
                            ele = item
                            innerHtml = item.InnerText
                            ' Three levels above the forward_message div is the enclosing bubble
                            ' that carries the id, tm and un attributes. The acknowledge handler
                            ' later uses its id, with "c_" removed, in place of the forward's own
                            ' id.
                            If item.Parent.Parent.Parent IsNot Nothing Then
                                selMsgArg.ParentID = item.Parent.Parent.Parent.GetAttribute("id")
                                If Not String.IsNullOrEmpty(selMsgArg.ParentID) Then
                                    selMsgArg.ParentID = selMsgArg.ParentID.Replace("c_", "")
                                    selMsgArg.ParentDate = item.Parent.Parent.Parent.GetAttribute("tm")
                                    selMsgArg.ParentName = item.Parent.Parent.Parent.GetAttribute("un")
                                End If
                            End If
                        ElseIf eleCssName = "small_file" Then
                            ele = item.Parent
                            isFile = True
                            innerHtml = StringHelper.GetSrcInImgTag(item.InnerHtml)
                            ' A file inside a forward ends the scan, so any forward_message div
                            ' after it is never visited.
                            Exit For
                        End If
                    Next
                End If
            ElseIf RegexHelper.IsDriveFileLink(ele.InnerHtml) Then
                ' Drive links are only flagged here; their name, date, creator and link are filled
                ' in by the drive-file block further down.
                selMsgArg.IsDriveFile = True
            ElseIf ele.InnerHtml.Contains("class=""poll-container") Then
                ' A poll's content becomes "Poll ➔ " plus the question. When no question is found,
                ' the content is left empty.
                innerHtml = RegexHelper.GetPollQuestion(ele.InnerHtml)
                If Not String.IsNullOrEmpty(innerHtml) Then innerHtml = "Poll ➔ " & innerHtml
            ElseIf innerHtml Is Nothing OrElse innerHtml.Contains("This message has been removed") Then
                ' Leaving the Try here skips the assignment of IsValid, so removed messages
                ' produce an invalid argument and every menu action ignores them.
                Exit Try
            End If
            If innerHtml Is Nothing Then innerHtml = String.Empty
            ' Any class list containing notify_container is collapsed to exactly that token, so
            ' the equality test below also matches something like "notify_container unread".
            If cssName.Contains("notify_container") Then cssName = "notify_container"
            ' Only these element kinds count as message bubbles. The anchor case covers a link
            ' clicked inside a bubble, whose grandparent holds the bubble class.
            If ICHAT_DESIGN.IsMatchCss(cssName) OrElse cssName = "filename" OrElse cssName = "forward_message" OrElse
                cssName = "notify_container" OrElse cssName.StartsWith("emotion") OrElse isPinMessage OrElse
                (ele.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(ele.Parent.Parent.GetAttribute("classname").ToLower)) Then
                ' An emotion div keeps no attributes of its own, so the HTML, sender, id and time
                ' all come from its parent bubble.
                If cssName.StartsWith("emotion") AndAlso ele.TagName = "DIV" Then
                    innerHtml = ele.Parent.InnerHtml
                    displayName = ele.Parent.GetAttribute("un")
                    messageID = ele.Parent.GetAttribute("id")
                    clas = ele.Parent.GetAttribute("tm")
                ElseIf ele.TagName.Equals("A") Then
                    innerHtml = ele.Parent.Parent.InnerText
                    displayName = ele.Parent.Parent.GetAttribute("un")
                    messageID = ele.Parent.Parent.GetAttribute("id")
                    clas = ele.Parent.Parent.GetAttribute("tm")
                ElseIf isPinMessage Then
                    ' For a pinned message, the first ul is handed to GetPinMessageDetails, which
                    ' supplies every field, including the file and drive flags.
                    ele = ele.GetElementsByTagName("ul")(0)
                    Dim msgDetails As MessageDetails = GetPinMessageDetails(ele)
                    displayName = msgDetails.DisplayName
                    messageID = msgDetails.MessageId
                    clas = msgDetails.MessageTime
                    innerHtml = msgDetails.Message
                    isFile = msgDetails.IsFile
                    fileDescription = msgDetails.FileDescription
                    selMsgArg.IsDriveFile = msgDetails.IsDriveFile
                Else
                    Dim eleOuterHtml As String = ""
                    If ele.OuterHtml IsNot Nothing Then eleOuterHtml = ele.OuterHtml
                    ' A data-md value on the first pre tag takes precedence as the content over
                    ' both the HTML and the plain-text extraction.
                    Dim dataMd As String = StringHelper.GetFirstPreTagDataMd(ele)
                    If Not String.IsNullOrEmpty(dataMd) Then
                        innerHtml = dataMd
                    ElseIf (innerHtml.ToLower.Contains("</a") AndAlso Not eleOuterHtml.Contains("class=""reply_container""")) OrElse
                        cssName = "notify_container" Then
                        ' Content with links (outside a reply container) and notifications is
                        ' reduced to plain text so that anchor markup is not carried along.
                        innerHtml = StringHelper.GetFirstPreTagInnerText(ele)
                    End If
                    displayName = ele.GetAttribute("un")
                    messageID = ele.GetAttribute("id")
                    ' When an orghash attribute is present, it replaces the element id as the
                    ' message id.
                    If Not String.IsNullOrEmpty(ele.GetAttribute("orghash")) Then
                        messageID = ele.GetAttribute("orghash")
                    End If
                    clas = ele.GetAttribute("tm")
                    If ele.FirstChild IsNot Nothing Then
                        Dim firstChild As HtmlElement = ele.FirstChild

                        ' Leading children are skipped to reach the content child. For example,
                        ' with children [uphoto, x, file_container] the third child is chosen.
                        ' With [message-data, edit-bubble-emotion, file], the second child is
                        ' tried first and then replaced by the third.
                        If firstChild.GetAttribute("classname").ToLower.Contains("uphoto") AndAlso ele.Children.Count > 2 Then
                            firstChild = ele.Children(2)
                        End If

                        If firstChild.GetAttribute("classname").ToLower.Contains("message-data") AndAlso ele.Children.Count > 1 Then
                            firstChild = ele.Children(1)
                            If firstChild.GetAttribute("classname").ToLower.Contains("edit-bubble-emotion") AndAlso ele.Children.Count > 2 Then
                                firstChild = ele.Children(2)
                            End If
                        End If

                        cssName = firstChild.GetAttribute("classname").ToLower.Trim
                        ' State tokens are stripped so the Select can match on the base class. For
                        ' example, "file_container s_file_container has-img" becomes
                        ' "file_container  " and, once trimmed, "file_container".
                        cssName = cssName.Replace("s_file_container", "").Replace("r_file_container", "").Replace("retry-active", "").Replace("has-img", "").Trim
                        Select Case cssName
                            ' For a file group, the first image in the whole bubble is preferred
                            ' (data-src before src), and the src of the content child's img tag is
                            ' the fallback.
                            Case "filegroup-container"
                                isFile = True
                                displayName = firstChild.GetAttribute("un")
                                innerHtml = GetClickedImageSrc(ele)
                                If String.IsNullOrEmpty(innerHtml) Then
                                    innerHtml = StringHelper.GetSrcInImgTag(firstChild.InnerHtml)
                                End If

                                clas = firstChild.GetAttribute("tm")

                                ' A description already taken from the forward path is kept.
                                ' Otherwise a forward_message element is first climbed to its
                                ' enclosing bubble, so that the description is read from the full
                                ' bubble.
                                If Not String.IsNullOrEmpty(fileDescription) Then Exit Select
                                If ele.GetAttribute("classname").Contains("forward_message") Then ele = ele.Parent.Parent.Parent
                                fileDescription = StringHelper.GetFileDescription(ele.InnerHtml)
                            Case "file_container"
                                isFile = True
                                displayName = firstChild.GetAttribute("un")
                                innerHtml = StringHelper.GetSrcInImgTag(firstChild.InnerHtml)
                                clas = firstChild.GetAttribute("tm")

                                If Not String.IsNullOrEmpty(fileDescription) Then Exit Select
                                If ele.GetAttribute("classname").Contains("forward_message") Then ele = ele.Parent.Parent.Parent
                                fileDescription = StringHelper.GetFileDescription(ele.InnerHtml)
                            ' Plain and inline files read the sender and time from the bubble
                            ' first and fall back to the content child when these are empty.
                            Case "file", "single_inline"
                                isFile = True
                                displayName = ele.GetAttribute("un")
                                If String.IsNullOrEmpty(displayName) Then
                                    displayName = firstChild.GetAttribute("un")
                                End If
                                clas = ele.GetAttribute("tm")
                                If String.IsNullOrEmpty(clas) Then
                                    clas = firstChild.GetAttribute("tm")
                                End If

                                innerHtml = StringHelper.GetSrcInImgTag(firstChild.InnerHtml)

                                If String.IsNullOrEmpty(fileDescription) Then
                                    fileDescription = StringHelper.GetFileDescription(ele.InnerHtml)
                                End If
                        End Select

                        ' For drive files, the bubble time is saved in OrgMessageDate before clas
                        ' is overwritten with the file's own date. The sender moves to
                        ' SharedFileSender, and DisplayName ends up holding the drive file name
                        ' instead of a person.
                        If selMsgArg.IsDriveFile OrElse cssName.Contains("df_reply") Then
                            selMsgArg.OrgMessageDate = clas
                            Dim eleInnerHtml As String = ele.InnerHtml
                            selMsgArg.IsDriveFile = True
                            innerHtml = StringHelper.GetDriveFileLink(eleInnerHtml, True)
                            selMsgArg.SharedFileSender = displayName
                            displayName = StringHelper.GetDriveFileName(eleInnerHtml)
                            clas = StringHelper.GetDriveFileDate(eleInnerHtml)
                            selMsgArg.CreatedName = StringHelper.GetDriveFileCreatedName(eleInnerHtml)
                            isFile = True
                        End If
                    End If
                End If

                ' This is the only place IsValid is set, so all fields below are filled together
                ' or not at all.
                selMsgArg.DisplayName = StringHelper.DecodeEscapeSingleQuotes(displayName)
                selMsgArg.Content = innerHtml
                ' When copying an emoji-only message, the steps run in order: keep only img tags,
                ' turn HTML emoji into symbols, turn emoji codes into Unicode, then drop the
                ' remaining img tags. Removing the tags earlier would lose the emoji they carry.
                ' The form-level _isEmojiMessage flag is also set here.
                If RegexHelper.IsEmojiIcon(selMsgArg.Content) Then
                    If iscopy Then
                        _isEmojiMessage = True
                        selMsgArg.Content = RegexHelper.RemoveAllExceptImgTag(selMsgArg.Content)
                        selMsgArg.Content = StringHelper.ReplaceHtmlEmojiToSymbol(selMsgArg.Content)
                        selMsgArg.Content = StringHelper.ReplaceEmojiCodeToUniCode(selMsgArg.Content)
                        selMsgArg.Content = RegexHelper.RemoveImgTag(selMsgArg.Content)
                    End If
                End If
                selMsgArg.MessageID = messageID
                ' OrgMessageID is the id without its bubble prefix; for example, "c_123" gives
                ' "123". Replace removes every "c_" in the string, not only a leading one.
                selMsgArg.OrgMessageID = messageID.Replace("c_", "")
                selMsgArg.MessageDate = clas
                selMsgArg.IsFile = isFile
                selMsgArg.IsValid = True
                selMsgArg.FileDescription = fileDescription
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return selMsgArg
    End Function

    ''' <summary>
    ''' Returns the element's own data-src (or src, when data-src is empty) if it is an IMG, and
    ''' otherwise does the same for its first descendant img. It returns an empty string when there
    ''' is no image and Nothing after a logged exception.
    ''' </summary>
    Private Function GetClickedImageSrc(ele As HtmlElement) As String
        Try
            If ele.TagName.Equals("IMG", StringComparison.OrdinalIgnoreCase) Then
                Dim dataSrc As String = ele.GetAttribute("data-src")
                If Not String.IsNullOrEmpty(dataSrc) Then Return dataSrc
                Return ele.GetAttribute("src")
            Else
                Dim imgEles As HtmlElementCollection = ele.GetElementsByTagName("img")
                If imgEles IsNot Nothing AndAlso imgEles.Count > 0 Then
                    Dim imgEle As HtmlElement = imgEles(0)
                    Dim dataSrc As String = imgEle.GetAttribute("data-src")
                    If Not String.IsNullOrEmpty(dataSrc) Then Return dataSrc
                    Return imgEle.GetAttribute("src")
                End If
            End If
            Return String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Parameterless overload that parses whatever element _activeElement currently holds.
    ''' </summary>
    Private Function GetSelectMessageDetails(Optional iscopy As Boolean = False) As SelectMessageArg
        Return GetSelectMessageDetails(_activeElement, iscopy)
    End Function

    Private Sub mnuForwardMessage_Click(sender As Object, e As EventArgs) Handles mnuForwardMessage.Click
        Try
            ' With no active element, the handler does nothing, because the overload above would
            ' have nothing to parse.
            If _activeElement Is Nothing Then Exit Sub
            Dim selMsgArg As SelectMessageArg = GetSelectMessageDetails()
            DoForwardMessaege(selMsgArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a parsed message through the modal ForwardMessage dialog. Invalid arguments are
    ''' ignored. Content and file description are normalised with ReplaceMessageForSave, and for
    ''' local files the content is replaced by a local path that must exist on disk.
    ''' </summary>
    Public Sub DoForwardMessaege(selMsgArg As SelectMessageArg)
        Try
            If Not selMsgArg.IsValid Then Exit Sub
            Dim messageContent As String = String.Empty
            Dim messageID As String = String.Empty
            Dim displayName As String = String.Empty
            Dim messageDate As String = String.Empty
            Dim isFile As Boolean

            messageContent = selMsgArg.Content
            displayName = selMsgArg.DisplayName
            messageID = selMsgArg.MessageID
            messageDate = selMsgArg.MessageDate
            isFile = selMsgArg.IsFile

            messageContent = StringHelper.ReplaceMessageForSave(messageContent)

            If Not String.IsNullOrEmpty(selMsgArg.FileDescription) Then
                selMsgArg.FileDescription = StringHelper.ReplaceMessageForSave(selMsgArg.FileDescription)
            End If

            ' Drive files keep their link as content, while other files need an existing local
            ' path. If the URI conversion fails, fileName stays Nothing, File.Exists returns False
            ' for it, and the forward silently stops.
            If isFile AndAlso Not selMsgArg.IsDriveFile Then
                Dim fileName As String = Nothing

                Try
                    fileName = OM.Common.Func.ConvertFileUriToLocalPath(messageContent)
                Catch ex As Exception
                End Try

                If Not System.IO.File.Exists(fileName) Then Exit Sub

                messageContent = fileName
            End If

            Dim sessionArg As ExtendsChatArgs = GetExtendsArg()

            ' Checked after GetExtendsArg so that a form already disposed never opens the dialog
            ' or calls into its browser.
            If IsDisposed Then Exit Sub

            Dim userName As String = String.Empty
            If Not String.IsNullOrEmpty(selMsgArg.OrgMessageID) Then
                ' Highlights the bubble in the page while the dialog is open.
                webChat.Document.InvokeScript("selectelement", New String() {messageID})
            End If

            Dim frmForward As New ForwardMessage
            displayName = StringHelper.DecodeEscapeSingleQuotes(displayName)
            ' The dialog's ParentKey is the session key for group chats and chat rooms. For
            ' one-to-one chats it is the sender's UserId, found by display name, and it stays
            ' empty when no user matches.
            If sessionArg.IsChatRoom OrElse sessionArg.IsGroupChat Then
                userName = sessionArg.Key
            ElseIf Not String.IsNullOrEmpty(displayName) Then
                Dim user As LUser = UserCollection.GetUserByName(displayName)
                If user IsNot Nothing Then
                    userName = CStr(user.UserId)
                End If
            End If
            frmForward.ParentKey = userName
            Dim orgMessageID As String = messageID.Replace("c_", "")
            Dim parentID As Long = 0
            ' The parent id passed to Init is always 0 here, and the empty string argument fills a
            ' parameter this method never sets.
            frmForward.Init(displayName, messageContent, messageDate, isFile, parentID, orgMessageID, selMsgArg.IsHtml, "", selMsgArg.FileDescription, selMsgArg.IsDriveFile)
            ' ShowDialog blocks until the dialog closes, so the unselect script below runs only
            ' after the user finishes. The form is disposed explicitly because a modal form is not
            ' disposed on close.
            frmForward.ShowDialog()
            frmForward.Dispose()

            webChat.Document.InvokeScript("unselectelement", New String() {messageID})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a page element by id and returns Nothing when the lookup throws.
    ''' </summary>
    Public Function GetElementByID(id) As HtmlElement
        Try
            Return webChat.Document.GetElementById(id)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the bubble "c_" + messageId and returns True when its display name equals
    ''' Client.Displayname. displayName is filled whenever the bubble exists, even when the result
    ''' is False; a missing bubble gives False and leaves it unchanged.
    ''' </summary>
    Private Function IsSenderMessage(messageId As String, ByRef displayName As String) As Boolean
        Try
            Dim flag As Boolean = False
            Dim ele As HtmlElement = GetElementByID(String.Format("c_{0}", messageId))
            If ele IsNot Nothing Then
                Dim selMsgArg As SelectMessageArg = GetSelectMessageDetails(ele)
                If selMsgArg IsNot Nothing Then
                    displayName = selMsgArg.DisplayName
                    If selMsgArg.DisplayName = Client.Displayname Then flag = True
                End If
            End If
            Return flag
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    Private Sub picViewDesktop_ChangeUICues(sender As Object, e As UICuesEventArgs) Handles picViewDesktop.ChangeUICues
    End Sub

    ''' <summary>
    ''' Returns 0 when the queue is missing. The Integer count is narrowed to Int16, so a count
    ''' above 32767 raises OverflowException, which is logged, and 0 is returned.
    ''' </summary>
    Private Function GetMessageCount(xArg As ExtendsChatArgs) As Int16
        Try
            If xArg.MessageQueue IsNot Nothing Then
                Return xArg.MessageQueue.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Enqueues without starting processing, under the same lock used by the dequeue path.
    ''' </summary>
    Private Sub AddMessage(xArg As ExtendsChatArgs, msg As OM.Packet.protocol.client.Message)
        Try
            SyncLock _lock
                xArg.MessageQueue.Enqueue(msg)
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The emptiness test and the enqueue happen inside one lock, so only the caller that finds the
    ''' queue empty starts processing. For example, an empty queue sets flag and processes at once,
    ''' while a queue holding 2 messages just grows to 3.
    ''' </summary>
    Private Sub AddAndProcessMessage(xArg As ExtendsChatArgs, msg As OM.Packet.protocol.client.Message)
        Try
            Dim flag As Boolean
            SyncLock _lock
                ' GetMessageCount is called while _lock is held; SyncLock is re-entrant on the
                ' same thread, so this is allowed.
                flag = GetMessageCount(xArg) = 0
                xArg.MessageQueue.Enqueue(msg)
            End SyncLock
            If flag Then ProcessMessageFromQueue(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dequeues one message under _lock and returns Nothing when the queue is missing or empty,
    ''' which is the signal that ProcessMessageFromQueue stops on.
    ''' </summary>
    Protected Function WriteQueuePull(xArg As ExtendsChatArgs) As OM.Packet.protocol.client.Message
        SyncLock _lock
            Try
                If xArg.MessageQueue IsNot Nothing AndAlso xArg.MessageQueue.Count > 0 Then
                    Return xArg.MessageQueue.Dequeue
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                LogData(ex)
            Finally
            End Try
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Pulls exactly one message and raises PMessage for it. When more messages remain and the form
    ''' is not disposed, it posts a delegate to the UI thread with BeginInvoke, ignoring any failure
    ''' from that call.
    ''' </summary>
    Public Sub ProcessMessageFromQueue(xArg As ExtendsChatArgs)
        Try
            Dim msg As OM.Packet.protocol.client.Message = WriteQueuePull(xArg)
            If msg Is Nothing Then Exit Sub
            RaiseEvent PMessage(msg)
            If GetMessageCount(xArg) > 0 Then
                Try
                    If Not IsDisposed Then BeginInvoke(CType(Sub()
                                                             End Sub, MethodInvoker))
                Catch
                End Try
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both clipboard menu items share this handler and send the same screen capture.
    ''' </summary>
    Private Sub mnuSendClipboardImage_Click(sender As Object, e As EventArgs) Handles mnuSendClipboardImage.Click, mnuSendClipboard.Click
        SendPrintScreen()
    End Sub

    Public Sub SetTabColor(xArg As ExtendsChatArgs)
        ICHAT_TABS.SetTabColor(Me, xArg)
    End Sub

    ''' <summary>
    ''' Does nothing in DEFAULTVIEW; otherwise shows the acknowledgement icon. Exceptions are
    ''' ignored without logging.
    ''' </summary>
    Public Sub SetActiveColor(xArg As ExtendsChatArgs)
        Try
            If DEFAULTVIEW Then Exit Sub
            ShowAckIcon(xArg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' In DEFAULTVIEW the tab's acknowledgement icon is updated; otherwise it is shown.
    ''' </summary>
    Private Sub UpdateAckIcon(xArg As ExtendsChatArgs)
        Try
            If DEFAULTVIEW Then
                ICHAT_TABS.UpdateAckIcon(Me, xArg)
            Else
                ShowAckIcon(xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowAckIcon(xArg As ExtendsChatArgs)
        ICHAT_TABS.ShowAckIcon(Me, xArg)
    End Sub

    ''' <summary>
    ''' Scrolls the page to the newest unread acknowledgement bubble of this session. It takes the
    ''' last message of the first table whose MessageList is not Nothing. An empty list makes the
    ''' index -1; the resulting exception is swallowed and nothing scrolls.
    ''' </summary>
    Public Sub FocusToAcknowledgementMessage(xArg As ExtendsChatArgs)
        Try
            If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then Exit Sub
            Dim user As AckUnreadUser = AckUnreadMessageCollection.GetUser(xArg.Key)
            If user Is Nothing Then Exit Sub
            Dim tables() As AckUnreadUserTable = user.GetTables()
            If tables Is Nothing Then Exit Sub
            Dim latestMessageID As String = Nothing
            For Each tb As AckUnreadUserTable In tables
                If tb.MessageList IsNot Nothing Then
                    latestMessageID = tb.MessageList(tb.MessageList.Count - 1).MessageID
                    Exit For
                End If
            Next
            If String.IsNullOrEmpty(latestMessageID) Then Exit Sub
            ' The script receives the "c_" bubble id, the session key and the flag "1".
            webChat.Document.InvokeScript("scrolltoelement", New String() {String.Format("c_{0}", latestMessageID), xArg.Key, CStr(1)})
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Acknowledges the active message. For a forward, the enclosing bubble's ParentID is used
    ''' instead. The storage table name comes from the message date through OMLOGDB.CTableName.
    ''' </summary>
    Private Sub mnuAcknowledgeMessage_Click(sender As Object, e As EventArgs) Handles mnuAcknowledgeMessage.Click
        Try
            Dim selMsgArg As SelectMessageArg = GetSelectMessageDetails()
            If Not selMsgArg.IsValid Then Exit Sub
            If selMsgArg.IsForward AndAlso Not String.IsNullOrEmpty(selMsgArg.ParentID) Then
                selMsgArg.OrgMessageID = selMsgArg.ParentID
            End If
            Dim messageStatusClass As String = String.Empty
            Dim tableName As String = OMLOGDB.CTableName(OM.Common.Modcommon.ToDateTime(selMsgArg.MessageDate))
            Dim sessionArg As ExtendsChatArgs = GetExtendsArg()
            ' An existing "a_" bullet is switched between s-active and s-inactive by script.
            ' Otherwise a new s-inactive bullet with class ack-s-status and the current user's
            ' name is inserted.
            If webChat.Document.GetElementById(String.Format("a_{0}", selMsgArg.OrgMessageID)) IsNot Nothing Then
                webChat.Document.InvokeScript("updateacknowledgement", New String() {selMsgArg.OrgMessageID, "s-active", "s-inactive"})
            Else
                InsertAckStatus(sessionArg, "s-inactive", selMsgArg.OrgMessageID, tableName, "ack-s-status", , Client.Displayname)
            End If
            ' Group chats and chat rooms update by session key. One-to-one chats update by the
            ' recipient's UserId and also read the status class; in groups that class stays empty,
            ' so the lock flag sent below is False.
            If sessionArg.IsChatRoom OrElse sessionArg.IsGroupChat Then
                Actions.UpdateGroupChatAcknowledgementMessage(sessionArg.Key, selMsgArg.OrgMessageID, tableName, True, False, True, False, sessionArg.IsChatRoom)
            Else
                messageStatusClass = GetMessageStatusClass(selMsgArg.OrgMessageID)
                Actions.UpdateAcknowledgementMessage(sessionArg.ToUser.UserId, selMsgArg.OrgMessageID, tableName, True, False, True, True)
            End If
            ' The lock flag is True when the status class starts with "lock", such as
            ' "lock-delivered" mapped from a "lock" image.
            MessageAcknowledgement.SendAcknowledgeReport(_sendKey, selMsgArg.OrgMessageID, tableName,
                    messageStatusClass.StartsWith("lock"), sessionArg.IsGroupChat, sessionArg.IsChatRoom, sessionArg.RemoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the active message as acknowledged: it inserts an r-active bullet, updates the stored
    ''' state and sends an acknowledged report. The lock flag comes straight from the "b_" status
    ''' image class, with True and 0L passed as fixed arguments.
    ''' </summary>
    Private Sub mnuSendAcknowledgedMessage_Click(sender As Object, e As EventArgs) Handles mnuSendAcknowledgedMessage.Click
        Try
            Dim selMsgArg As SelectMessageArg = GetSelectMessageDetails()
            If Not selMsgArg.IsValid Then Exit Sub
            Dim ele As HtmlElement = webChat.Document.GetElementById(String.Format("b_" & selMsgArg.OrgMessageID))
            Dim src As String = Nothing
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' A status bubble without an img throws here, and the exception is logged, so no
            ' bullet or report is produced.
            If ele IsNot Nothing Then src = ele.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
            If src Is Nothing Then src = String.Empty
            Dim tableName As String = OMLOGDB.CTableName(OM.Common.Modcommon.ToDateTime(selMsgArg.MessageDate))
            InsertAckStatus(xArg, "r-active", selMsgArg.OrgMessageID, tableName)
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Actions.UpdateGroupChatAcknowledgementMessage(xArg.Key, selMsgArg.OrgMessageID, tableName, False, True, True, False, False)
            Else
                Actions.UpdateAcknowledgementMessage(xArg.ToUser.UserId, selMsgArg.OrgMessageID, tableName, False, True, True, False)
            End If
            MessageAcknowledgement.SendAcknowledgedReport(_sendKey, selMsgArg.OrgMessageID, tableName,
                                                          src.StartsWith("lock"), True, xArg.IsChatRoom, 0L)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an acknowledgement bullet right after the "c_" bubble. It does nothing when an "a_"
    ''' element already exists, so repeated calls do not duplicate bullets.
    ''' </summary>
    Public Sub InsertAckStatus(xArg As ExtendsChatArgs, imgClass As String, messageID As String, tableName As String, Optional additionalClass As String = "", Optional ackButton As String = "", Optional displayName As String = "")
        Try
            If webChat.Document.GetElementById(String.Format("a_{0}", messageID)) IsNot Nothing Then Exit Sub
            Dim src As String = ICHAT_DESIGN.GetAcknowledgementBulletImage(imgClass)
            Dim msg As String = ICHAT_DESIGN.GetAckBubbleBulletMessage(xArg, messageID, src, tableName, additionalClass, xArg.IsChatRoom OrElse xArg.IsGroupChat, displayName, "")
            Dim targetElementID As String = String.Format("c_{0}", messageID)
            Dim newElementHtml As String = String.Empty
            ' When no bubble-style bullet is produced, the plain bullet is used and ackButton
            ' moves before it. The result is ackButton & msg instead of msg & ackButton.
            If String.IsNullOrEmpty(msg) Then
                msg = ICHAT_DESIGN.GetAckBulletMessage(xArg, messageID, src, tableName, "", xArg.IsChatRoom OrElse xArg.IsGroupChat, displayName, "")
                newElementHtml = ackButton
                ackButton = String.Empty
            End If
            webChat.Document.InvokeScript("inerthtmlafterelement", New String() {targetElementID, newElementHtml & msg & ackButton})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the "b_" status image class to a status class: read becomes delivered, lock becomes
    ''' lock-delivered, edit becomes edit-delivered, and anything else passes through. It returns
    ''' empty when the element is missing or the class contains "delete"; orgClassName is set only
    ''' past those checks.
    ''' </summary>
    Public Function GetMessageStatusClass(messageID As String, Optional ByRef orgClassName As String = "") As String
        Dim messageStatusClass As String = String.Empty
        Try
            Dim ele As HtmlElement = webChat.Document.GetElementById(String.Format("b_" & messageID))
            If ele Is Nothing Then Exit Try
            Dim srcName As String = ele.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
            If srcName.Contains("delete") Then Exit Try
            orgClassName = srcName
            Select Case srcName
                Case "read"
                    messageStatusClass = "delivered"
                Case "lock"
                    messageStatusClass = "lock-delivered"
                Case "edit"
                    messageStatusClass = "edit-delivered"
                Case Else
                    messageStatusClass = srcName
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return messageStatusClass
    End Function

    ''' <summary>
    ''' Delegates to ToggleStarredMessage with empty strings and the flag True.
    ''' </summary>
    Public Sub RemoveStarredMessage(messageID As String)
        Try
            ToggleStarredMessage(messageID, "", "", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
