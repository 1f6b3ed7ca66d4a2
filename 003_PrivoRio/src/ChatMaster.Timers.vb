' Partial class holding the chat window's timer-driven behaviour and its bridge to the chat page
' hosted in webChat. It writes message content into the page, runs text search, cancels message
' edits and sends chat-state packets. Each timer (close, request-command, send-buzz, buzz,
' chat-state) follows one pattern: a Start method creates it only if its field is Nothing, and its
' Elapsed handler runs on a pool thread and uses BeginInvoke to marshal to the UI thread. The
' matching Stop method detaches the handler and sets the field back to Nothing so the timer can be
' started again. Timers repeat until stopped, so the one-shot ones stop themselves first thing in
' their UI handler.
Partial Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Top coordinate of the shaking window, captured when the buzz starts; together with _buzzleft
    ''' it is the origin that each shake offset is added to and that the window is put back to at
    ''' the end.
    ''' </summary>
    Private _buztop As Integer

    ''' <summary>
    ''' Looks for a div with id elementID among the div descendants of the message element and
    ''' replaces its inner HTML. If there is no match and the id has a "c_" prefix, it retries with
    ''' the prefix removed, so "c_42" falls back to "42". Returns False when the message element is
    ''' missing, no div matches, or an exception is logged.
    ''' </summary>
    Public Function LoadContentToElement(cKey As String, messageId As String, elementID As String, content As String, isImageFile As Boolean, fileDescription As String) As Boolean
        Try
            Dim messageElement As HtmlElement = webChat.Document.GetElementById(messageId)
            Dim loaded As Boolean
            If messageElement IsNot Nothing Then
                Dim divs As HtmlElementCollection = messageElement.GetElementsByTagName("div")
                If divs IsNot Nothing Then
                    For Each div As HtmlElement In divs
                        If div.Id = elementID Then
                            div.InnerHtml = content
                            loaded = True
                            ' Image detection goes by the content itself. The CSS class goes on
                            ' the whole message element (messageId), not on the div.
                            If RegexHelper.IsImageFileMessage(content) Then
                                Dim cssName As String = Actions.GetFileImageCss(fileDescription)
                                webChat.Document.InvokeScript("setelementclassname", New String() {messageId, cssName})
                            End If
                            Exit For
                        End If
                    Next
                End If
                ' The fallback only runs when the id really changed. Without the prefix check, an
                ' unprefixed id would just repeat the first search.
                If Not loaded AndAlso divs IsNot Nothing Then
                    Dim shortId As String = elementID
                    If shortId.StartsWith("c_") Then
                        shortId = shortId.Substring(2)
                    End If
                    If shortId <> elementID Then
                        For Each div As HtmlElement In divs
                            If div.Id = shortId Then
                                div.InnerHtml = content
                                loaded = True
                                If RegexHelper.IsImageFileMessage(content) Then
                                    Dim cssName As String = Actions.GetFileImageCss(fileDescription)
                                    webChat.Document.InvokeScript("setelementclassname", New String() {messageId, cssName})
                                End If
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            Return loaded
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the element's inner HTML outright. If the old HTML held the sender's name block,
    ''' profileHtml and nameHtml are put in front of the new content so the header survives, in that
    ''' order: profile, then name, then content.
    ''' </summary>
    Public Function LoadContentToElementWithNameHTML(elementID As String, content As String, Optional nameHtml As String = "", Optional profileHtml As String = "", Optional isImageFile As Boolean = False, Optional fileDescription As String = "") As Boolean
        Try
            Dim element As HtmlElement = webChat.Document.GetElementById(elementID)
            Dim loaded As Boolean
            If element IsNot Nothing Then
                If StringHelper.IsContainsNameHtml(element.InnerHtml) Then
                    content = profileHtml & nameHtml & content
                End If
                element.InnerHtml = content
                If isImageFile Then
                    Dim cssName As String = Actions.GetFileImageCss(fileDescription)
                    webChat.Document.InvokeScript("setelementclassname", New String() {elementID, cssName})
                End If
                loaded = True
            End If
            Return loaded
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Swaps the whole element, tag included, for the new markup. After this the id can be found
    ''' again only if the new content carries it.
    ''' </summary>
    Private Function LoadContentToElementOuterHtml(elementID As String, content As String) As Boolean
        Try
            Dim element As HtmlElement = webChat.Document.GetElementById(elementID)
            If element IsNot Nothing Then
                element.OuterHtml = content
                Return True
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks the page script "findit" for the next match (direction argument "1") and keeps the last
    ''' match index in txtSearchLog.Tag. It returns True only when the new index is exactly one past
    ''' the previous one. Example: Tag 4, new index 5 gives True. A jump such as a wrap from 9 to 0
    ''' clears Tag and returns False, so the next call starts a fresh run.
    ''' </summary>
    Private Function FindNext(text As String) As Boolean
        Try
            If IsDisposed Then
                Return False
            End If
            Dim index As Short = -1
            Dim galleryView As Boolean = False
            Dim xArg As ExtendsChatArgs
            Dim result As String
            If Not String.IsNullOrEmpty(text) Then
                xArg = GetExtendsArg()
                ' The gallery flag is sent to the script as the text form of a Boolean.
                If xArg.GalleryView <> 0 Then
                    galleryView = True
                End If
                result = CStr(webChat.Document.InvokeScript("findit", New String() {text, CStr(1), xArg.Key, CStr(galleryView)}))
                ' A script that returns nothing counts as "not found". Short.TryParse zeroes index
                ' on text that is not a number, so such a result is read as index 0.
                If result Is Nothing Then
                    result = "-1"
                End If
                Short.TryParse(result, index)
            Else
                webChat.Document.InvokeScript("unhighlight")
                Return False
            End If
            ' No match turns the search box text orange-red; a match restores the grey colour
            ' below.
            If index = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            End If
            txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            ' On the first hit after a reset, Tag is seeded with index - 1 so the comparison below
            ' succeeds. Example: first index 3 seeds Tag with 2, and 2 + 1 = 3 returns True.
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = index - 1
            End If
            Dim previous As Short
            Short.TryParse(CStr(txtSearchLog.Tag), previous)
            txtSearchLog.Tag = index
            If previous + 1 = index Then
                Return True
            End If
            txtSearchLog.Tag = Nothing
            Return False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Mirror of FindNext for the backward direction (argument "0"). It returns True only when the
    ''' new index is exactly one below the previous one, for example Tag 5 and new index 4.
    ''' </summary>
    Private Function FindPrevious(text As String) As Boolean
        Try
            If IsDisposed Then
                Return False
            End If
            Dim index As Short = -1
            Dim galleryView As Boolean = False
            Dim xArg As ExtendsChatArgs
            Dim result As String
            If Not String.IsNullOrEmpty(text) Then
                xArg = GetExtendsArg()
                If xArg.GalleryView <> 0 Then
                    galleryView = True
                End If
                result = CStr(webChat.Document.InvokeScript("findit", New String() {text, CStr(0), xArg.Key, CStr(galleryView)}))
                If result Is Nothing Then
                    result = "-1"
                End If
                Short.TryParse(result, index)
            Else
                webChat.Document.InvokeScript("unhighlight")
                Return False
            End If
            If index = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            End If
            txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            ' Seeding with index + 1 makes the first hit after a reset pass the previous - 1
            ' check.
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = index + 1
            End If
            Dim previous As Short
            Short.TryParse(CStr(txtSearchLog.Tag), previous)
            txtSearchLog.Tag = index
            If previous - 1 = index Then
                Return True
            End If
            txtSearchLog.Tag = Nothing
            Return False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Clears old highlights, then searches with gallery view off and limits the search to the
    ''' message whose id is SearchMessageId with the "c_" prefix (the same prefix
    ''' LoadContentToElement strips). Unlike FindNext it keeps no Tag state and simply reports
    ''' whether the index is 0 or above.
    ''' </summary>
    Private Function FindFilterNext(text As String) As Boolean
        Dim resultText As String = "-1"
        Try
            webChat.Document.InvokeScript("unhighlight")
            Dim index As Short = -1
            If Not String.IsNullOrEmpty(text) Then
                Dim found As Object
                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                found = webChat.Document.InvokeScript("findit", New String() {text, CStr(1), xArg.Key, CStr(False), String.Format("c_{0}", xArg.SearchMessageId)})
                If found IsNot Nothing Then
                    resultText = found.ToString()
                End If
                Short.TryParse(resultText, index)
            Else
                webChat.Document.InvokeScript("unhighlight")
                Return False
            End If
            Return index > -1
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Leaves edit mode: removes the "select-message" class from the message being edited, clears
    ''' the edit id and file flag, and empties the send box. It then restores the send box
    ''' background and focus and refreshes the typed-message and blur state for this chat.
    ''' </summary>
    Public Sub CancelEditMessage()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim element As HtmlElement = webChat.Document.GetElementById(xArg._editmsgid)
            If element IsNot Nothing Then
                ' Replace followed by Trim removes the class name and any leftover edge spaces
                ' while keeping the element's other classes.
                element.SetAttribute("classname", element.GetAttribute("classname").Replace("select-message", "").Trim())
            End If
            xArg._editmsgid = String.Empty
            xArg.IsEditFile = False
            txtSend.Text = String.Empty
            ChangeSendBoxBGForEdit(False)
            txtSend.Focus()
            AssignTypedMessage(xArg)
            SetChatBlurToBodyClass(xArg, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a repeating 1-second timer whose first tick closes the chat through
    ''' CloseTimerElapsed. If a close timer already exists the call does nothing.
    ''' </summary>
    Private Sub StartCloseTimer()
        Try
            If _closeTimer IsNot Nothing Then
                Return
            End If
            _closeTimer = New System.Timers.Timer()
            _closeTimer.Enabled = True
            _closeTimer.Interval = 1000
            AddHandler _closeTimer.Elapsed, AddressOf ThreadCloseTimerElapsed
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the user and arms a 2-second timer. While it is running, later calls are ignored and
    ''' the first user stored is kept.
    ''' </summary>
    Public Sub StartreqCmdTimer(u As OM.User.UserInfo)
        Try
            If _reqcmdTimer IsNot Nothing Then
                Return
            End If
            _requser = u
            _reqcmdTimer = New System.Timers.Timer()
            _reqcmdTimer.Enabled = True
            _reqcmdTimer.Interval = 2000
            AddHandler _reqcmdTimer.Elapsed, AddressOf ThreadReqcmdTimerElapsed
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Brings the chat to the user unless the client status is do-not-disturb. In the default view
    ''' it shows and restores the main form, which comes back maximized when its Tag is "M", and
    ''' selects the chat's tab in the page. Otherwise it restores and activates this window. In both
    ''' cases it then forces the window to the foreground and moves focus to the send box.
    ''' </summary>
    Private Sub ChangeWindowStateForBuzz(Optional chatKey As String = "")
        Try
            If ExClient.Client().UserStatus = OM.Packet.protocol.client.ShowType.dnd Then
                Return
            End If
            If String.IsNullOrEmpty(chatKey) Then
                chatKey = Me.Key
            End If
            If Modcommon.DEFAULTVIEW Then
                If Not My.Forms.frmMain.Visible Then
                    My.Forms.frmMain.Visible = True
                End If
                If My.Forms.frmMain.WindowState = FormWindowState.Minimized Then
                    If My.Forms.frmMain.Tag = "M" Then
                        My.Forms.frmMain.WindowState = FormWindowState.Maximized
                    Else
                        My.Forms.frmMain.WindowState = FormWindowState.Normal
                    End If
                End If
                ' Selecting the tab has its own Try, so a page or browser failure is logged
                ' without stopping the window activation that follows.
                Try
                    If Not String.IsNullOrEmpty(chatKey) AndAlso Not IsWebBrowserDisposed(True) AndAlso webChat.Document IsNot Nothing Then
                        webChat.Document.InvokeScript("selectchattab", New String() {chatKey})
                    End If
                Catch ex As Exception
                    OM.Common.Func.LogData("ChangeWindowStateForBuzz.selectchattab", ex)
                End Try
                My.Forms.frmMain.Activate()
                My.Forms.frmMain.BringToFront()
                WinMod.ForceWindowToForeground(My.Forms.frmMain.Handle)
                SetSendFocus(False)
            Else
                ChangeMinimizedWindowState()
                Me.Activate()
                Me.BringToFront()
                WinMod.ForceWindowToForeground(Me.Handle)
                SetSendFocus(False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets _SendBuzz to False, and SendBuzzTimerElapsed sets it back to True 6 seconds later.
    ''' Calls made while the timer exists leave the flag alone.
    ''' </summary>
    Private Sub StartSendBuzzTimer()
        Try
            If _sendbuzzTimer IsNot Nothing Then
                Return
            End If
            GetExtendsArg()._SendBuzz = False
            _sendbuzzTimer = New System.Timers.Timer()
            _sendbuzzTimer.Enabled = True
            _sendbuzzTimer.Interval = 6000
            AddHandler _sendbuzzTimer.Elapsed, AddressOf ThreadSendBuzzTimerElapsed
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Optionally brings the window forward first, then records the position of whichever form will
    ''' shake: the main form in the default view, otherwise this window. The timer starts at 10 ms
    ''' and BuzzTimerElapsed lengthens it on every tick.
    ''' </summary>
    Private Sub StartBuzzTimer(changestate As Boolean)
        Try
            If _buzzTimer IsNot Nothing Then
                Return
            End If
            If changestate Then
                ChangeWindowStateForBuzz("")
            End If
            _buzzTimer = New System.Timers.Timer()
            _buzzTimer.Enabled = True
            _buzzTimer.Interval = 10
            If Modcommon.DEFAULTVIEW Then
                _buztop = My.Forms.frmMain.Top
                _buzzleft = My.Forms.frmMain.Left
            Else
                _buztop = Me.Top
                _buzzleft = Me.Left
            End If
            AddHandler _buzzTimer.Elapsed, AddressOf ThreadBuzzTimerElapsed
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StartChatStateTimer()
        Try
            If _chatstateTimer IsNot Nothing Then
                Return
            End If
            _chatstateTimer = New System.Timers.Timer()
            _chatstateTimer.Enabled = True
            _chatstateTimer.Interval = 1000
            AddHandler _chatstateTimer.Elapsed, AddressOf ThreadChatStateTimerElapsed
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pool-thread side of the send-buzz timer. It skips work once the form is disposed, because
    ''' BeginInvoke needs a live window handle.
    ''' </summary>
    Private Sub ThreadSendBuzzTimerElapsed()
        Try
            If IsDisposed Then
                Return
            End If
            BeginInvoke(New MethodInvoker(AddressOf SendBuzzTimerElapsed))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SendBuzzTimerElapsed()
        Try
            GetExtendsArg()._SendBuzz = True
            StopSendBuzzTimer()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Also checks _buzzTimer, so ticks already in flight after StopBuzzTimer do not queue more
    ''' shake steps.
    ''' </summary>
    Private Sub ThreadBuzzTimerElapsed()
        Try
            If IsDisposed OrElse _buzzTimer Is Nothing Then
                Return
            End If
            BeginInvoke(New MethodInvoker(AddressOf BuzzTimerElapsed))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each tick moves the window by a random offset of 0 to 29 pixels, the same on both axes, from
    ''' the saved origin, and adds 10 ms to the interval. Trace: the interval goes 10, 20, … 100
    ''' over ten shake ticks and becomes 110. The next tick sees 110 &gt; 100, stops the timer and
    ''' puts the window back at the origin.
    ''' </summary>
    Private Sub BuzzTimerElapsed()
        Try
            ' Switching to do-not-disturb stops the shake at once.
            If ExClient.Client().UserStatus = OM.Packet.protocol.client.ShowType.dnd Then
                StopBuzzTimer()
                Return
            End If
            ' A tick queued by BeginInvoke can run after the timer was stopped, so this check is
            ' repeated on the UI thread.
            If _buzzTimer Is Nothing Then
                Return
            End If
            If _buzzTimer.Interval > 100 Then
                StopBuzzTimer()
                If Modcommon.DEFAULTVIEW Then
                    My.Forms.frmMain.Location = New Point(_buzzleft, _buztop)
                Else
                    Me.Location = New Point(_buzzleft, _buztop)
                End If
            Else
                Dim offset As Short = CShort(New Random().Next(30))
                _buzzTimer.Interval = _buzzTimer.Interval + 10
                If Modcommon.DEFAULTVIEW Then
                    My.Forms.frmMain.Location = New Point(_buzzleft + offset, _buztop + offset)
                Else
                    Me.Location = New Point(_buzzleft + offset, _buztop + offset)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadCloseTimerElapsed()
        Try
            If IsDisposed Then
                Return
            End If
            BeginInvoke(New MethodInvoker(AddressOf CloseTimerElapsed))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped before CloseChat so the repeating timer cannot try to close the chat a
    ''' second time.
    ''' </summary>
    Private Sub CloseTimerElapsed()
        Try
            StopCloseTimer()
            CloseChat(_closeTimerArg, False)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ThreadReqcmdTimerElapsed()
        Try
            If IsDisposed Then
                Return
            End If
            BeginInvoke(New MethodInvoker(AddressOf ReqcmdTimerElapsed))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs once after the 2-second delay, because it stops its own timer first. If the stored user
    ''' is offline it sends one command packet, choosing by the first true condition: cmd 56 when
    ''' VOICECALL is set, else cmd 55 when VIDEOCALL is set, else cmd 54 when xArg.RD exists. If the
    ''' user is not offline, nothing is sent.
    ''' </summary>
    Private Sub ReqcmdTimerElapsed()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            StopreqcmdTimer()
            Dim msg As New OM.Packet.protocol.client.Message()
            If _requser.UserStatus = OM.User.UserStatus.Offline AndAlso Modcommon.VOICECALL Then
                msg.Type = OM.Packet.protocol.client.MessageType.command
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", 56)
                msg.SetAttribute("R", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", xArg.Vchannel)
                If xArg.IsChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                End If
                ExClient.Client().Send(msg)
            ElseIf _requser.UserStatus = OM.User.UserStatus.Offline AndAlso Modcommon.VIDEOCALL Then
                msg.Type = OM.Packet.protocol.client.MessageType.command
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", 55)
                msg.SetAttribute("R", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", xArg.Vchannel)
                If xArg.IsChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                End If
                ExClient.Client().Send(msg)
            ElseIf _requser.UserStatus = OM.User.UserStatus.Offline AndAlso xArg.RD IsNot Nothing Then
                msg.Type = OM.Packet.protocol.client.MessageType.command
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", 54)
                msg.SetAttribute("D", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", xArg.RD.Jchannel)
                If xArg.IsChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                End If
                ExClient.Client().Send(msg)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadChatStateTimerElapsed()
        Try
            If IsDisposed Then
                Return
            End If
            BeginInvoke(New MethodInvoker(AddressOf ChatStateTimerElapsed))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs every second on the UI thread. A counter at -1 is inactive. _chatInterval stops the
    ''' timer once it passes 30, about 31 seconds. _chatStatusShowingInterval hides the status when
    ''' it reads 1 or anything above 3. Trace from 0: no hide, then hide at 1, keep at 2 and 3, hide
    ''' again from 4 on, and stop after 30.
    ''' </summary>
    Private Sub ChatStateTimerElapsed()
        Try
            If IsDisposed Then
                Return
            End If
            If _chatInterval > -1 Then
                _chatInterval += 1
                If _chatInterval > 30 Then
                    StopChatStateTimer(True)
                End If
            End If
            If _chatStatusShowingInterval > -1 Then
                If _chatStatusShowingInterval = 1 OrElse _chatStatusShowingInterval > 3 Then
                    HideChatStatus(False)
                End If
                _chatStatusShowingInterval += 1
                If _chatStatusShowingInterval > 30 Then
                    StopChatStateTimer(True)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All Stop methods share one sequence: stop, disable, detach the handler that Start attached,
    ''' and clear the field so the next Start creates a new timer. Calling one when the timer is
    ''' already Nothing does nothing.
    ''' </summary>
    Private Sub StopreqcmdTimer()
        Try
            If _reqcmdTimer Is Nothing Then
                Return
            End If
            _reqcmdTimer.Stop()
            _reqcmdTimer.Enabled = False
            RemoveHandler _reqcmdTimer.Elapsed, AddressOf ThreadReqcmdTimerElapsed
            _reqcmdTimer = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StopBuzzTimer()
        Try
            If _buzzTimer Is Nothing Then
                Return
            End If
            _buzzTimer.Stop()
            _buzzTimer.Enabled = False
            RemoveHandler _buzzTimer.Elapsed, AddressOf ThreadBuzzTimerElapsed
            _buzzTimer = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StopSendBuzzTimer()
        Try
            If _sendbuzzTimer Is Nothing Then
                Return
            End If
            _sendbuzzTimer.Stop()
            _sendbuzzTimer.Enabled = False
            RemoveHandler _sendbuzzTimer.Elapsed, AddressOf ThreadSendBuzzTimerElapsed
            _sendbuzzTimer = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StopCloseTimer()
        Try
            If _closeTimer Is Nothing Then
                Return
            End If
            _closeTimer.Stop()
            _closeTimer.Enabled = False
            RemoveHandler _closeTimer.Elapsed, AddressOf ThreadCloseTimerElapsed
            _closeTimer = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The status is hidden even when no timer exists. Both counters go back to 0, not -1, so after
    ''' a later start they count again from 0.
    ''' </summary>
    Private Sub StopChatStateTimer(Optional hideStatus As Boolean = True)
        Try
            If hideStatus Then
                HideChatStatus(False)
            End If
            If _chatstateTimer Is Nothing Then
                Return
            End If
            _chatstateTimer.Stop()
            _chatstateTimer.Enabled = False
            RemoveHandler _chatstateTimer.Elapsed, AddressOf ThreadChatStateTimerElapsed
            _chatstateTimer = Nothing
            _chatInterval = 0
            _chatStatusShowingInterval = 0
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends a chat-state packet for this chat. Plugin chats send nothing. Group chats send only
    ''' the composing state; every other state is dropped there.
    ''' </summary>
    Private Sub SendChatNotification(xArg As ExtendsChatArgs, cState As OM.Packet.protocol.advanced.chatstates.Chatstate)
        Try
            If xArg.IsPlugin Then
                Return
            End If
            ' This call runs before the group-chat filter, so it happens even when no packet is
            ' sent.
            CheckNewMessageExists()
            If xArg.MessageType = OM.Packet.protocol.client.MessageType.groupchat AndAlso cState <> OM.Packet.protocol.advanced.chatstates.Chatstate.composing Then
                Return
            End If
            Dim msg As New OM.Packet.protocol.client.Message()
            msg.Type = xArg.MessageType
            msg.To = GetSendToKey(xArg)
            ' Clearing the namespace before setting Chatstate keeps the message from carrying a
            ' default namespace.
            msg.Namespace = String.Empty
            msg.Chatstate = cState
            If xArg.IsChatRoom Then
                msg.SetAttribute("chatroom", "1")
                ' The remote-server attributes are added only inside the chat-room branch.
                If xArg.IsRemoteServer Then
                    msg.SetAttribute("remoteserver", "1")
                    msg.SetAttribute("rsid", xArg.RemoteServerID)
                End If
            End If
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the status label currently shows the localized "Processing" text. The label
    ''' is matched by content because it holds no other marker.
    ''' </summary>
    Private Function ContainsSpellcheckMessage() As Boolean
        Try
            Dim processingText As String = Modcommon.ChangeLanguageForText("Processing")
            Return lblChatStatus.Text.Contains(processingText)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses the same localized "Processing" text as ContainsSpellcheckMessage, so both return the
    ''' same answer for any label text.
    ''' </summary>
    Private Function ContainsCallingMessage() As Boolean
        Try
            Dim processingText As String = Modcommon.ChangeLanguageForText("Processing")
            Return lblChatStatus.Text.Contains(processingText)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return False
    End Function
End Class
