' Writes HTML into the embedded chat browser's message elements, runs in-page text search through
' the page's "findit" script, and drives several System.Timers.Timer instances for closing,
' request commands, the buzz shake, the send-buzz cooldown and the chat-state display. Each timer
' follows one pattern: its Start method returns early while its field is set, its Elapsed handler
' runs on a pool thread and posts the real work to the UI thread with BeginInvoke, and its Stop
' method unhooks the handler and clears the field so a later Start can build a new timer. The
' UI-side handlers share state through GetExtendsArg() and fields such as _buzztop/_buzzleft,
' _requser and the two chat-state counters. Buzz handling moves frmMain when DEFAULTVIEW is set
' and this form otherwise.
Imports System.Threading
Imports OM.DragDrop.bin
Imports OM.File.FileUtility
Imports OM.Packet
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.advanced.chatstates
Imports OM.Common.Func

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region " Member Varibles "

#End Region


    ''' <summary>
    ''' Finds the message container by messageId and scans its div descendants for one whose id
    ''' equals elementID. If none matches and elementID starts with "c_", it scans again for the id
    ''' without the prefix; for example, "c_42" is retried as "42". Only the first matching div is
    ''' written. When the content is recognised as an image-file message, the CSS class is set on
    ''' the container, not on the div. Returns True only when a div was written. After a logged
    ''' exception it returns the Boolean default, False.
    ''' </summary>
    Public Function LoadContentToElement(ByVal cKey As String, ByVal messageId As String, ByVal elementID As String, ByVal content As String,
                                         ByVal isImageFile As Boolean, ByVal fileDescription As String) As Boolean
        Try
            Dim msgElement As HtmlElement = webChat.Document.GetElementById(messageId)
            Dim loadSuccess As Boolean = False
            If Not msgElement Is Nothing Then
                Dim divCollections As HtmlElementCollection = msgElement.GetElementsByTagName("div")
                If Not divCollections Is Nothing Then
                    ' First pass, exact id match. Exit For below stops after the first hit.
                    For Each element As HtmlElement In divCollections
                        If element.Id = elementID Then
                            element.InnerHtml = content
                            loadSuccess = True
                            If RegexHelper.IsImageFileMessage(content) Then
                                Dim className As String = Actions.GetFileImageCss(fileDescription)
                                webChat.Document.InvokeScript("setelementclassname", New String() {messageId, className})
                            End If
                            Exit For
                        End If
                    Next
                End If
                ' Returning here keeps the prefix-stripped pass from running once the exact id has
                ' been written.
                If loadSuccess Then
                    Return loadSuccess
                End If
                If Not divCollections Is Nothing Then
                    Dim elementMessageId As String = elementID
                    ' Only a leading "c_" is stripped. Any other id is left unchanged, so the
                    ' check below skips a second scan that would repeat the first.
                    If elementMessageId.StartsWith("c_") = True Then
                        elementMessageId = elementMessageId.Substring(2)
                    End If
                    If Not elementMessageId = elementID Then
                        For Each element As HtmlElement In divCollections
                            If element.Id = elementMessageId Then
                                element.InnerHtml = content
                                loadSuccess = True
                                If RegexHelper.IsImageFileMessage(content) Then
                                    Dim className As String = Actions.GetFileImageCss(fileDescription)
                                    ' The class goes on the messageId container, just as in the
                                    ' first pass.
                                    webChat.Document.InvokeScript("setelementclassname", New String() {messageId, className})
                                End If
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            Return loadSuccess
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole inner HTML of elementID. Unlike LoadContentToElement, this method takes
    ''' the image-class decision from the isImageFile flag rather than from the content. Returns
    ''' False when the element is missing or an exception was logged.
    ''' </summary>
    Public Function LoadContentToElementWithNameHTML(ByVal elementID As String, ByVal content As String, Optional ByVal nameHtml As String = "", Optional ByVal profileHtml As String = "", Optional ByVal isImageFile As Boolean = False, Optional ByVal fileDescription As String = "") As Boolean
        Try
            Dim msgElement As HtmlElement = webChat.Document.GetElementById(elementID)
            Dim loadSuccess As Boolean = False
            If Not msgElement Is Nothing Then
                ' The test reads the old HTML before it is overwritten. If the old HTML carried a
                ' name block, profileHtml and then nameHtml are put in front of the new content so
                ' the sender header survives.
                If StringHelper.IsContainsNameHtml(msgElement.InnerHtml) = True Then
                    content = profileHtml + nameHtml + content
                End If
                msgElement.InnerHtml = content
                If isImageFile Then
                    Dim className As String = Actions.GetFileImageCss(fileDescription)
                    webChat.Document.InvokeScript("setelementclassname", New String() {elementID, className})
                End If
                loadSuccess = True
            End If
            Return loadSuccess
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the element itself, tag included. It returns True only on that path and falls
    ''' through to False when the element is absent or after a logged exception.
    ''' </summary>
    Private Function LoadContentToElementOuterHtml(ByVal elementID As String, ByVal content As String) As Boolean
        Try
            Dim msgElement As HtmlElement = webChat.Document.GetElementById(elementID)
            If Not msgElement Is Nothing Then
                msgElement.OuterHtml = content
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Asks the page script to search forward (direction 1) within the chat identified by arg.Key,
    ''' passing whether a gallery view is active. The returned index is compared with the previous
    ''' one kept in txtSearchLog.Tag. The method returns True only when the new index is exactly one
    ''' past the previous one. Example: Tag 3 and result 4 gives True, with Tag set to 4. A result
    ''' of 0 after a wrap gives False and clears Tag. Return Nothing in this Boolean function yields
    ''' False.
    ''' </summary>
    Private Function FindNext(ByVal text As String) As Boolean
        Try
            If Me.IsDisposed Then
                Return Nothing
            End If
            ' The script result is parsed as a Short. A non-numeric result parses as 0, not -1,
            ' because TryParse zeroes its output when it fails.
            Dim indexNumber As Short = -1
            Dim viewtype As Boolean = False
            If Not String.IsNullOrEmpty(text) Then
                Dim arg As ExtendsChatArgs = GetExtendsArg()
                If arg.GalleryView <> GalleryViewType.None Then
                    viewtype = True
                End If
                ' The argument array is String(), so the direction goes as "1" and viewtype as
                ' "True" or "False".
                Dim internalIndex As String = webChat.Document.InvokeScript("findit", New String() {text, _
                                                                            1, arg.Key, viewtype})
                If internalIndex Is Nothing Then internalIndex = "-1"
                Short.TryParse(internalIndex, indexNumber)
            Else
                ' Empty text only clears highlights; the colour and Tag are left as they were.
                webChat.Document.InvokeScript("unhighlight")
                Return Nothing
            End If
            ' A miss turns the search box text orange-red and leaves Tag untouched.
            If indexNumber = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return Nothing
            Else
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            End If
            ' With no previous index, Tag is seeded to index-1 so that the first hit counts as
            ' consecutive and returns True.
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = indexNumber - 1
            End If
            Dim indexTempNumber As Short
            Short.TryParse(txtSearchLog.Tag, indexTempNumber)
            txtSearchLog.Tag = indexNumber
            If indexTempNumber + 1 = indexNumber Then
                Return True
            Else
                ' Clearing Tag makes the next call re-seed, so a jump is reported only once.
                txtSearchLog.Tag = Nothing
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of FindNext. It searches backward (direction 0) and returns True when the new index
    ''' is exactly one below the previous one. Example: Tag 5 and result 4 gives True. Tag is seeded
    ''' to index+1 on the first hit.
    ''' </summary>
    Private Function FindPrevious(ByVal text As String) As Boolean
        Try
            If Me.IsDisposed Then
                Return Nothing
            End If
            Dim indexNumber As Short = -1
            Dim viewtype As Boolean = False
            If Not String.IsNullOrEmpty(text) Then
                Dim arg As ExtendsChatArgs = GetExtendsArg()
                If arg.GalleryView <> GalleryViewType.None Then
                    viewtype = True
                End If
                Dim internalIndex As String = webChat.Document.InvokeScript("findit", New String() {text, _
                                                                            0, arg.Key, viewtype})
                If internalIndex Is Nothing Then internalIndex = "-1"
                Short.TryParse(internalIndex, indexNumber)
            Else
                webChat.Document.InvokeScript("unhighlight")
                Return Nothing
            End If
            If indexNumber = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return Nothing
            Else
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
            End If
            If txtSearchLog.Tag Is Nothing Then
                txtSearchLog.Tag = indexNumber + 1
            End If
            Dim indexTempNumber As Short
            Short.TryParse(txtSearchLog.Tag, indexTempNumber)
            txtSearchLog.Tag = indexNumber
            ' A wrap from the first match to the last breaks the sequence, so the method returns
            ' False and Tag is cleared.
            If indexTempNumber - 1 = indexNumber Then
                Return True
            Else
                txtSearchLog.Tag = Nothing
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Always clears existing highlights, then searches forward only inside the element "c_" +
    ''' SearchMessageId (for example, "c_42") with gallery mode off. Returns True when the script
    ''' reports an index of 0 or more. It never touches txtSearchLog's colour or Tag.
    ''' </summary>
    Private Function FindFilterNext(ByVal text As String) As Boolean
        Try
            webChat.Document.InvokeScript("unhighlight")
            Dim indexNumber As Short = -1
            If Not String.IsNullOrEmpty(text) Then
                Dim tempIndexNumberStr As String = "-1"
                Dim arg As ExtendsChatArgs = GetExtendsArg()
                Dim tempIndexNumber As Object = webChat.Document.InvokeScript("findit", New String() {text, _
                                                                               1, arg.Key, False, String.Format("c_{0}", arg.SearchMessageId)})
                If Not tempIndexNumber Is Nothing Then
                    tempIndexNumberStr = tempIndexNumber.ToString
                End If
                Short.TryParse(tempIndexNumberStr, indexNumber)
            Else
                webChat.Document.InvokeScript("unhighlight")
                Return Nothing
            End If
            Return indexNumber > -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Leaves edit mode. It removes the "select-message" class from the message being edited,
    ''' clears the edit id and file flag, empties the send box and restores its background and
    ''' focus. It then calls AssignTypedMessage and turns off the body blur.
    ''' </summary>
    Public Sub CancelEditMessage()
        Try
            Dim arg As ExtendsChatArgs = GetExtendsArg()
            ' The lookup must come before _editmsgid is cleared below, since the id is needed to
            ' find the element.
            Dim editElement As HtmlElement = webChat.Document.GetElementById(arg._editmsgid)
            If Not editElement Is Nothing Then
                ' The IE-based WebBrowser DOM exposes the class attribute as "classname". Replace
                ' removes every occurrence, and Trim drops spaces left at either end.
                editElement.SetAttribute("classname", editElement.GetAttribute("classname").Replace("select-message", "").Trim)
            End If
            arg._editmsgid = String.Empty
            arg.IsEditFile = False
            txtSend.Text = String.Empty
            ChangeSendBoxBGForEdit(False)
            txtSend.Focus()
            AssignTypedMessage(arg)
            SetChatBlurToBodyClass(arg, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-second timer whose tick stops it and closes the chat, so each start fires the
    ''' close at most once. The empty Catch means a failure here leaves no timer and logs nothing.
    ''' </summary>
    Private Sub StartCloseTimer()
        Try
            If Not _closeTimer Is Nothing Then Return
            _closeTimer = New System.Timers.Timer()
            _closeTimer.Enabled = True
            _closeTimer.Interval = 1000
            AddHandler _closeTimer.Elapsed, AddressOf ThreadCloseTimerElapsed
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stores the user for ReqcmdTimerElapsed to read two seconds later. A second call while a
    ''' timer is pending returns before _requser is replaced, so the first user is kept.
    ''' </summary>
    Public Sub StartreqCmdTimer(ByVal u As OM.User.UserInfo)
        Try
            If Not _reqcmdTimer Is Nothing Then Return
            _requser = u
            _reqcmdTimer = New System.Timers.Timer()
            _reqcmdTimer.Enabled = True
            _reqcmdTimer.Interval = 2000
            AddHandler _reqcmdTimer.Elapsed, AddressOf ThreadReqcmdTimerElapsed
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing while the client is offline. An empty chatKey falls back to this chat's Key. In
    ''' DEFAULTVIEW mode, frmMain is shown, restored from minimized (to maximized when its Tag is
    ''' "M", otherwise to normal), switched to the chat's tab by script, and forced to the
    ''' foreground. Otherwise this form is restored and brought forward. Both paths finish by
    ''' calling SetSendFocus(False).
    ''' </summary>
    Private Sub ChangeWindowStateForBuzz(Optional ByVal chatKey As String = "")
        Try
            If ExClient.Client.UserStatus = Protocol.client.ShowType.Offline Then Return
            If String.IsNullOrEmpty(chatKey) Then chatKey = Key
            If DEFAULTVIEW Then
                If Not frmMain.Visible Then frmMain.Visible = True
                If frmMain.WindowState = FormWindowState.Minimized Then
                    If frmMain.Tag = "M" Then
                        frmMain.WindowState = FormWindowState.Maximized
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If
                End If
                ' The inner Try keeps a failing tab-select script from stopping the window from
                ' being activated below.
                Try
                    If Not String.IsNullOrEmpty(chatKey) Then
                        If Not IsWebBrowserDisposed(True) AndAlso Not webChat.Document Is Nothing Then
                            webChat.Document.InvokeScript("selectchattab", New String() {chatKey})
                        End If
                    End If
                Catch ex As Exception
                    LogData("ChangeWindowStateForBuzz.selectchattab", ex)
                End Try
                frmMain.Activate()
                frmMain.BringToFront()
                ForceWindowToForeground(frmMain.Handle)
                SetSendFocus(False)
            Else
                ChangeMinimizedWindowState()
                Me.Activate()
                Me.BringToFront()
                ForceWindowToForeground(Me.Handle)
                SetSendFocus(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears _SendBuzz and starts a six-second timer. SendBuzzTimerElapsed sets the flag back to
    ''' True and stops the timer, so the flag stays False for about six seconds after each start.
    ''' </summary>
    Private Sub StartSendBuzzTimer()
        Try
            If Not _sendbuzzTimer Is Nothing Then Return
            GetExtendsArg()._SendBuzz = False
            _sendbuzzTimer = New System.Timers.Timer()
            _sendbuzzTimer.Enabled = True
            _sendbuzzTimer.Interval = 6000
            AddHandler _sendbuzzTimer.Elapsed, AddressOf ThreadSendBuzzTimerElapsed
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shakes the window. The rest position is captured after the optional state change, so a
    ''' just-restored window's position is saved. Starting at 10 ms, each tick adds 10 ms and
    ''' offsets the window. Ticks at intervals 10 through 100 give ten shakes, and the tick at 110
    ''' stops the timer and restores the position, about 660 ms in all.
    ''' </summary>
    Private Sub StartBuzzTimer(ByVal changestate As Boolean)
        Try
            If Not _buzzTimer Is Nothing Then Return
            If changestate Then ChangeWindowStateForBuzz()
            _buzzTimer = New System.Timers.Timer()
            _buzzTimer.Enabled = True
            _buzzTimer.Interval = 10
            If DEFAULTVIEW Then
                _buzztop = frmMain.Top
                _buzzleft = frmMain.Left
            Else
                _buzztop = Me.Top
                _buzzleft = Me.Left
            End If
            AddHandler _buzzTimer.Elapsed, AddressOf ThreadBuzzTimerElapsed
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One-second ticks drive the _chatInterval and _chatStatusShowingInterval counters in
    ''' ChatStateTimerElapsed.
    ''' </summary>
    Private Sub StartChatStateTimer()
        Try
            If Not _chatstateTimer Is Nothing Then Return
            _chatstateTimer = New System.Timers.Timer()
            _chatstateTimer.Enabled = True
            _chatstateTimer.Interval = 1000
            AddHandler _chatstateTimer.Elapsed, AddressOf ThreadChatStateTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a pool thread. BeginInvoke posts the work to the UI thread without waiting, and the
    ''' IsDisposed check avoids invoking on a disposed form.
    ''' </summary>
    Private Sub ThreadSendBuzzTimerElapsed()
        Try
            If Me.IsDisposed = True Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf SendBuzzTimerElapsed))
        Catch
        End Try
    End Sub

    Private Sub SendBuzzTimerElapsed()
        Try
            GetExtendsArg()._SendBuzz = True
            StopSendBuzzTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadBuzzTimerElapsed()
        Try
            ' Ticks that arrive after StopBuzzTimer has cleared the field are dropped here.
            If Me.IsDisposed OrElse _buzzTimer Is Nothing Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf BuzzTimerElapsed))
        Catch
        End Try
    End Sub

    Private Sub BuzzTimerElapsed()
        Try
            If ExClient.Client.UserStatus = Protocol.client.ShowType.Offline Then
                StopBuzzTimer()
                Return
            End If
            ' Checked again on the UI thread, because a tick queued before StopBuzzTimer can still
            ' run after it.
            If _buzzTimer Is Nothing Then Return
            ' The growing interval is the shake counter; once it passes 100, the window goes back
            ' to the saved position.
            If _buzzTimer.Interval > 100 Then
                StopBuzzTimer()
                If DEFAULTVIEW Then
                    frmMain.Location = New Point(_buzzleft, _buzztop)
                Else
                    Me.Location = New Point(_buzzleft, _buzztop)
                End If
            Else
                ' Next(30) gives 0 to 29. The same value is added to both x and y, so each shake
                ' moves the window along the down-right diagonal from its rest point.
                Dim random As New Random
                Dim rnum As Short = random.Next(30)
                _buzzTimer.Interval = _buzzTimer.Interval + 10
                If DEFAULTVIEW Then
                    frmMain.Location = New Point(_buzzleft + rnum, _buzztop + rnum)
                Else
                    Me.Location = New Point(_buzzleft + rnum, _buzztop + rnum)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadCloseTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf CloseTimerElapsed))
        Catch
        End Try
    End Sub

    Private Sub CloseTimerElapsed()
        Try
            ' The timer is stopped before CloseChat runs so it cannot fire again while the chat is
            ' closing.
            StopCloseTimer()
            CloseChat(GetExtendsArg(), False)
        Catch
        End Try
    End Sub

    Private Sub ThreadReqcmdTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf ReqcmdTimerElapsed))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stops its timer first, so the request is sent at most once per start. Nothing is sent unless
    ''' _requser is Available. The branch order gives VOICECALL priority over VIDEOCALL, then a
    ''' non-null arg.RD. The first two branches send cmd 56 or 55 with R="1" and Vchannel; the third
    ''' sends cmd 54 with D="1" and RD.Jchannel. Each branch adds chatroom="1" for chat rooms.
    ''' </summary>
    Private Sub ReqcmdTimerElapsed()
        Try
            Dim arg As ExtendsChatArgs = GetExtendsArg()
            StopreqcmdTimer()
            Dim msg As New Protocol.client.Message
            If _requser.UserStatus = OM.User.UserStatus.Available AndAlso VOICECALL Then
                msg.Type = Protocol.client.MessageType.Normal
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", 56)
                msg.SetAttribute("R", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", arg.Vchannel)
                If arg.IsChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                End If
                ExClient.Client.Send(msg)
            ElseIf _requser.UserStatus = OM.User.UserStatus.Available AndAlso VIDEOCALL Then
                msg.Type = Protocol.client.MessageType.Normal
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", 55)
                msg.SetAttribute("R", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", arg.Vchannel)
                If arg.IsChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                End If
                ExClient.Client.Send(msg)
            ElseIf _requser.UserStatus = OM.User.UserStatus.Available AndAlso Not arg.RD Is Nothing Then
                msg.Type = Protocol.client.MessageType.Normal
                msg.To = _requser.JKey
                msg.SetAttribute("cmd", 54)
                msg.SetAttribute("D", "1")
                msg.SetAttribute("gkey", _sendKey)
                msg.SetAttribute("K", arg.RD.Jchannel)
                If arg.IsChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                End If
                ExClient.Client.Send(msg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadChatStateTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf ChatStateTimerElapsed))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each counter is off at -1. _chatInterval counts seconds and stops the timer once it exceeds
    ''' 30. _chatStatusShowingInterval hides the status when it reads 1 and on every tick after it
    ''' exceeds 3, then increments, also stopping past 30. Starting from 0, hides happen on the
    ''' second tick and from the fifth onward.
    ''' </summary>
    Private Sub ChatStateTimerElapsed()
        Try
            If Me.IsDisposed Then Return
            If _chatInterval > -1 Then
                _chatInterval += 1
                If _chatInterval > 30 Then
                    'change 20 to 30 : Notification keep on displaying for certain time, In chat window only visible tab maintains state (Timer).
                    StopChatStateTimer()
                End If
            End If
            If _chatStatusShowingInterval > -1 Then
                ' The value is tested before the increment below, so the check at 1 happens on the
                ' tick after the counter reaches 1.
                If _chatStatusShowingInterval = 1 OrElse _chatStatusShowingInterval > 3 Then
                    HideChatStatus(False)
                End If
                _chatStatusShowingInterval += 1
                If _chatStatusShowingInterval > 30 Then
                    'change 20 to 30 : Notification keep on displaying for certain time, In chat window only visible tab maintains state (Timer).
                    StopChatStateTimer()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each Stop method stops the timer, disables it, unhooks the handler and clears the field; the
    ''' cleared field is what lets the matching Start build a fresh timer.
    ''' </summary>
    Private Sub StopreqcmdTimer()
        Try
            If _reqcmdTimer Is Nothing Then Return
            _reqcmdTimer.Stop()
            _reqcmdTimer.Enabled = False
            RemoveHandler _reqcmdTimer.Elapsed, AddressOf ThreadReqcmdTimerElapsed
            _reqcmdTimer = Nothing
        Catch
        End Try
    End Sub

    Private Sub StopBuzzTimer()
        Try
            If _buzzTimer Is Nothing Then Return
            _buzzTimer.Stop()
            _buzzTimer.Enabled = False
            RemoveHandler _buzzTimer.Elapsed, AddressOf ThreadBuzzTimerElapsed
            _buzzTimer = Nothing
        Catch
        End Try
    End Sub

    Private Sub StopSendBuzzTimer()
        Try
            If _sendbuzzTimer Is Nothing Then Return
            _sendbuzzTimer.Stop()
            _sendbuzzTimer.Enabled = False
            RemoveHandler _sendbuzzTimer.Elapsed, AddressOf ThreadSendBuzzTimerElapsed
            _sendbuzzTimer = Nothing
        Catch
        End Try
    End Sub

    Private Sub StopCloseTimer()
        Try
            If _closeTimer Is Nothing Then Return
            _closeTimer.Stop()
            _closeTimer.Enabled = False
            RemoveHandler _closeTimer.Elapsed, AddressOf ThreadCloseTimerElapsed
            _closeTimer = Nothing
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The status is hidden before the null check, so with the default argument it is hidden even
    ''' when no timer exists. Both counters are reset to 0, which counts as active (above -1) on the
    ''' next start.
    ''' </summary>
    Private Sub StopChatStateTimer(Optional ByVal hideStatus As Boolean = True)
        Try
            If hideStatus Then HideChatStatus(False)
            If _chatstateTimer Is Nothing Then Return
            _chatstateTimer.Stop()
            _chatstateTimer.Enabled = False
            RemoveHandler _chatstateTimer.Elapsed, AddressOf ThreadChatStateTimerElapsed
            _chatstateTimer = Nothing
            _chatInterval = 0
            _chatStatusShowingInterval = 0
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sends a chat-state message to the chat's target. Plugin chats send nothing, and group chats
    ''' send only the Active state. CheckNewMessageExists runs before the group-chat filter, so it
    ''' runs even when nothing is sent. For chat rooms the message carries chatroom="1", plus
    ''' remoteserver="1" and rsid when the room is on a remote server.
    ''' </summary>
    Private Sub SendChatNotification(ByVal xArg As ExtendsChatArgs, ByVal cState As Chatstate)
        Try
            If xArg.IsPlugin Then Return
            CheckNewMessageExists()
            If xArg.MessageType = Protocol.client.MessageType.GroupChat AndAlso _
                cState <> Chatstate.Active Then Return
            Dim m As New Protocol.client.Message
            m.Type = xArg.MessageType
            m.To = GetSendToKey(xArg)
            m.Namespace = String.Empty
            m.Chatstate = cState
            If xArg.IsChatRoom Then
                m.SetAttribute("chatroom", "1")
                If xArg.IsRemoteServer Then
                    m.SetAttribute("remoteserver", "1")
                    m.SetAttribute("rsid", xArg.RemoteServerID)
                End If
            End If
            ExClient.Client.Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when lblChatStatus contains the localized "Processing" text, and False after a
    ''' logged exception.
    ''' </summary>
    Private Function ContainsSpellcheckMessage() As Boolean
        Try
            Dim msg As String = ChangeLanguageForText("Processing")
            Return lblChatStatus.Text.Contains(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same test as ContainsSpellcheckMessage: it matches the localized "Processing" text
    ''' in lblChatStatus.
    ''' </summary>
    Private Function ContainsCallingMessage() As Boolean
        Try
            Dim msg As String = ChangeLanguageForText("Processing")
            Return lblChatStatus.Text.Contains(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
