' Implements the chat form's message flow: the user's text is rendered into the embedded browser
' through page script calls, saved, added to the recent-chats grid and sent through
' `_chatProvider`. Provider events arrive off the UI thread and are passed with `BeginInvoke` to
' `OnMessageReceived`, which routes each reply by its type. Streamed replies build up in
' `_message` until a response has `d` set; the full text is then stored and the stop button
' hidden. `_canSend` is cleared while a request is pending and set again when the reply completes.
' `AddHandlers` and `RemoveHandlers` must stay paired so that the shared events stop calling into
' this form.
Imports System.IO
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.Client
Imports OM.OMDB.ClientDataBase.Obo

Partial Public Class OboChat
    Inherits OM.Plugin.Details

#Region "Controls"

#End Region

#Region "Private Variables"

#End Region

#Region "Variables"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Picks the agent from a shortcut in the text, falling back to the form's `Agent` when none
    ''' resolves. Every path that doesn't throw ends by clearing the input box, including the
    ''' `{debug}` path.
    ''' </summary>
    Private Sub SearchMessage()
        Try
            Dim sendMsg = txtSend.Text.Trim()
            Dim determinedAgent = ResolveAgentShortcut(sendMsg)

            Dim usableAgent = If(String.IsNullOrEmpty(determinedAgent), Agent, determinedAgent)

            Dim hasAttachment = Not String.IsNullOrEmpty(_attachedFilePath)

            ' The match is exact after trimming. The debug command is sent without a bubble, and
            ' sending is re-enabled at once.
            If sendMsg = "{debug}" Then
                ToggleCanSend(True)
                _chatProvider.SendMessage(CInt(OboCAD.DEBUG), sendMsg, "", "", "", "", "")
            Else
                ' The same ID names the rendered bubble and the stored row, and the bot path also
                ' passes it with the request.
                Dim messageID = GetUniqueAlphaNumericID()

                ' The null-conditional skips the script call when no document is loaded.
                webChat.Document?.InvokeScript("hideallmorelink")

                ' Attachments are sent only through a non-bot provider. With the bot provider, a
                ' set `_attachedFilePath` is ignored and the plain branch runs.
                If hasAttachment AndAlso Not _chatProvider.IsObo Then
                    Dim fileName = Path.GetFileName(_attachedFilePath)

                    ' Example: text "hi" with file "a.txt" shows and stores "hi" + LF +
                    ' "[Attached: a.txt]"; empty text gives just "[Attached: a.txt]". The provider
                    ' still receives the raw text and the path.
                    Dim displayableMessage = sendMsg
                    If Not String.IsNullOrEmpty(sendMsg) Then
                        displayableMessage = $"{sendMsg}{vbLf}[Attached: {fileName}]"
                    Else
                        displayableMessage = $"[Attached: {fileName}]"
                    End If

                    AppendHtml(GetMessageHTML(displayableMessage, True, "", "", False, Nothing, messageID, #1/1/1900#))
                    ' The loading markup appended here is removed by the page's `hideloading` call
                    ' when a reply is processed or the client disconnects.
                    AppendLoadHtml()

                    DBHelper.SaveMyMessage(Key, _chatName, displayableMessage, messageID)

                    PLUGIN_HOST.ChangeAIChatRecentGrid(Key, displayableMessage, True, "")

                    _chatProvider.SendMessageWithFile(sendMsg, _attachedFilePath)
                Else
                    AppendHtml(GetMessageHTML(sendMsg, True, "", "", False, Nothing, messageID, #1/1/1900#))
                    AppendLoadHtml()

                    DBHelper.SaveMyMessage(Key, _chatName, sendMsg, messageID)

                    PLUGIN_HOST.ChangeAIChatRecentGrid(Key, sendMsg, True, "")

                    _chatProvider.SendMessage(CInt(OboCAD.SEARCHMSG), sendMsg, "", "", _selFileDetails, messageID, usableAgent)
                End If

                ' The stop button stays visible until a reply arrives with `d` set, or a type-54
                ' response arrives.
                ToggleStopButton(True)
            End If

            ClearMessageInBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends nothing unless the provider exists, is connected and `_canSend` is set. Sending then
    ''' stays blocked until the examples reply completes.
    ''' </summary>
    Public Sub SendHelpRequest()
        Try
            If _chatProvider Is Nothing OrElse Not _chatProvider.IsConnected Then
                Return
            End If

            If Not _canSend Then
                Return
            End If

            ToggleCanSend(False)
            ' With `IsMoreSearch` false, `NeedScroll` defaults to "1", so the reply scrolls into
            ' view.
            IsMoreSearch = False
            webChat.Document.InvokeScript("hideallmorelink")
            AppendLoadHtml()

            SetStatusMessage(ChangeLanguageForText("Loading examples..."))
            ToggleStopButton(True)

            Dim messageID = GetUniqueAlphaNumericID()

            ' The reply comes back as SAMPLES and goes through `ProcessSearchMessage` with
            ' `skipSave`, so examples are neither stored nor added to the recent grid.
            _chatProvider.SendMessage(CInt(OboCAD.SAMPLES), "", "", "", "", messageID, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a date header for the current time before the markup unless `displayHeader` is False.
    ''' It then hands the chat `Key`, the HTML and the scroll flag to the page.
    ''' </summary>
    Private Sub AppendHtml(msg As String, Optional scrollToBottom As Boolean? = Nothing, Optional displayHeader As Boolean = True)
        Try
            If displayHeader Then
                DisplayDateHeader(Now, False)
            End If

            webChat.Document.InvokeScript("appendhtml", {Key, msg, NeedScroll(scrollToBottom)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one streamed chunk and keeps auto-scroll only while the reader is at the bottom.
    ''' Example: with scrollHeight 1000 and clientHeight 600, scrollTop 400 counts as at the bottom;
    ''' scrollTop 300 forces `scrollToBottom` to False, so the view doesn't jump.
    ''' </summary>
    Private Sub AppendStreamHtml(response As OboDataDetails, dataMsg As Plugin.OboDataMessageMaster, messageID As String, Optional scrollToBottom As Boolean? = Nothing)
        Try
            'Stream is appended everytime, as when stream gets updated every time, it needs to scroll to bottom
            Dim scrollRect = GetBodyScrollRectangle()
            Dim chatRect = GetBodyClientRectangle()

            Dim scrollTop = scrollRect.Top
            Dim scrollHeight = scrollRect.Height
            Dim clientHeight = chatRect.Height

            Dim canScroll = scrollTop = (scrollHeight - clientHeight) AndAlso scrollTop <> scrollHeight - webChat.Height AndAlso (scrollHeight - clientHeight) >= 0

            ' When scrolling is allowed, `scrollToBottom` stays as passed, so a Nothing value
            ' still falls through to `NeedScroll`'s `IsMoreSearch` rule.
            If Not canScroll Then
                scrollToBottom = False
            End If

            ' If the page script returns false, the chunk is rendered as a whole new reply bubble
            ' carrying the same ID.
            If Not CBitToBoolean(webChat.Document.InvokeScript("appendstreammsg", {Key, messageID, dataMsg.r, NeedScroll(scrollToBottom)})) Then
                AppendHtml(GetMessageHTML(dataMsg.r, False, "", "", False, dataMsg, messageID, #1/1/1900#))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds extra markup, such as the "more" link or source list, to the existing message with this
    ''' ID rather than creating a new bubble.
    ''' </summary>
    Private Sub AppendHtmlByMessageID(response As OboDataDetails, dataMsg As Plugin.OboDataMessageMaster, messageID As String, Optional scrollToBottom As Boolean? = Nothing)
        Try
            webChat.Document.InvokeScript("appendhtmlbyid", {Key, messageID, dataMsg.r, NeedScroll(scrollToBottom)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a history message once: IDs already in the page are skipped. A sender whose resource
    ''' isn't "Obo" is treated as the user and shown with its raw body. Other messages are parsed
    ''' from JSON and shown with their `r` text.
    ''' </summary>
    Public Sub AppendMessageHtml(msg As Message)
        Try
            If CheckMessageExistsInWebbrowser(msg.Id) Then
                Exit Sub
            End If

            Dim response = ToClassObject(Of Plugin.OboDataMessageMaster)(msg.Body)
            Dim isOwnMessage = Not msg.From.Resource.Equals("Obo")

            If isOwnMessage Then
                AppendHtml(GetMessageHTML(msg.Body, True, "", "", False, Nothing, msg.Id, #1/1/1900#))
            Else
                AppendHtml(GetMessageHTML(response.r, isOwnMessage, "", "", False, response, msg.Id, #1/1/1900#))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the page's flag as the string "0" or "1". With Nothing, a "more" search gives "0"
    ''' and anything else gives "1"; an explicit True or False goes through `CBit`.
    ''' </summary>
    Private Function NeedScroll(Optional scrollToBottom As Boolean? = Nothing) As String
        Try
            Return If(scrollToBottom Is Nothing, IIf(IsMoreSearch, "0", "1"), CBit(scrollToBottom))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Null markup is ignored, and nothing is sent to a disposed browser.
    ''' </summary>
    Public Sub InsertHtml(msg As String)
        Try
            If msg Is Nothing Then Exit Sub

            If Not IsWebBrowserDisposed() Then
                webChat.Document.InvokeScript("inserthtml", {msg})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ClearBody()
        Try
            If IsWebBrowserDisposed() Then
                Exit Sub
            End If

            webChat.Document.InvokeScript("clearbody", {Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True whenever `InnerHtml` is not Nothing, so an empty body string still counts as
    ''' content.
    ''' </summary>
    Private Function HasContent() As Boolean
        Try
            Return webChat.Document.Body.InnerHtml IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub ClearMessageInBox()
        Try
            txtSend.Text = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetFocusToSendbox()
        Try
            txtSend.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empty text leaves the box unchanged. Otherwise the caret goes after the last character with
    ''' no selection, and the box takes focus.
    ''' </summary>
    Public Sub SetMessageInBox(msg As String)
        Try
            If String.IsNullOrEmpty(msg) Then Exit Sub

            txtSend.Text = msg

            txtSend.SelectionStart = txtSend.Text.Length
            txtSend.SelectionLength = 0

            SetFocusToSendbox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wires the chat provider, the settings and drive-file notices, theme changes and the
    ''' page's DOM events to this form; an assistant's API provider is connected here.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            If _chatProvider IsNot Nothing Then
                AddHandler _chatProvider.ClientSignIn, AddressOf OnThreadClientSigin
                AddHandler _chatProvider.MessageReceived, AddressOf OnThreadMessageReceived
                AddHandler _chatProvider.ClientDisconnect, AddressOf OnThreadClientDisconnect
                ' The bot's socket is opened by its provider; an assistant connects now.
                If Not _chatProvider.IsObo Then
                    _chatProvider.Connect()
                ElseIf _chatProvider.IsConnected Then
                    ' For a bot provider that is already connected, the sign-in work runs at once
                    ' instead of waiting on the event.
                    OnClientSigin()
                End If
            End If
            AddHandler EventHandlers.SettingsSaved, AddressOf OnSettingsSaved
            AddHandler EventHandlers.LoadDriveFiles, AddressOf OnThreadLoadDriveFiles
            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Runs in its own Try, so a failure while wiring the provider or shared events doesn't
        ' stop the page's DOM handlers from being attached.
        Try
            Dim doc = DirectCast(Me.webChat.Document.DomDocument, mshtml.HTMLDocumentEvents2_Event)
            AddHandler doc.onmousedown, AddressOf WebChat_mousedown
            AddHandler doc.onclick, AddressOf WebChat_mouseclick
            AddHandler doc.ondblclick, AddressOf WebChat_mousedoubleclick
            AddHandler doc.onselectionchange, AddressOf WebChat_onselectionchange
            AddHandler doc.onkeypress, AddressOf WebBrowser_keypress
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the same delegates that `AddHandlers` added. Otherwise the shared `EventHandlers`
    ''' and `Template` events would keep referencing and calling this form.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            If _chatProvider IsNot Nothing Then
                RemoveHandler _chatProvider.ClientSignIn, AddressOf OnThreadClientSigin
                RemoveHandler _chatProvider.MessageReceived, AddressOf OnThreadMessageReceived
                RemoveHandler _chatProvider.ClientDisconnect, AddressOf OnThreadClientDisconnect
            End If
            RemoveHandler EventHandlers.SettingsSaved, AddressOf OnSettingsSaved
            RemoveHandler EventHandlers.LoadDriveFiles, AddressOf OnThreadLoadDriveFiles
            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
        ' The page's DOM handlers go with the page.
    End Sub

    ''' <summary>
    ''' `SettingsSaved` is raised for every AI chat, so only the one matching `_aichatId` updates
    ''' the name, header and model status.
    ''' </summary>
    Private Sub OnSettingsSaved(sender As Object, e As SettingsSavedEventArgs)
        Try
            If e.AIChatID <> _aichatId Then Return

            _chatName = e.AIChatName
            UpdateHeaderName(e.AIChatName)
            ShowApiStatus(e.ModelName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Layout is suspended while colours and styles are reapplied. `ResumeLayout` sits outside the
    ''' Try, so it still runs after an exception.
    ''' </summary>
    Private Sub OnThemeChange()
        Me.SuspendLayout()

        Try
            SetTemplateColor()
            AppendStyleSheet()
            SetBGColor()
        Catch ex As Exception
            LogData(ex)
        End Try

        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Provider events are raised on another thread. The `Created` check avoids `BeginInvoke`
    ''' before the form has a handle, and the work runs later on the UI thread.
    ''' </summary>
    Private Sub OnThreadClientSigin()
        Try
            If Not Me.Created Then
                Exit Sub
            End If

            BeginInvoke(New MethodInvoker(Sub()
                                              OnClientSigin()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnThreadClientDisconnect()
        Try
            If Not Me.Created Then Exit Sub

            BeginInvoke(New MethodInvoker(Sub()
                                              ClientDisconnect()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enables sending, shows the form as online, and requests the agent list and model details.
    ''' Their replies are handled in `OnMessageReceived`.
    ''' </summary>
    Private Sub OnClientSigin()
        Try
            ToggleCanSend(True)
            UpdateOnlineStatus(True)

            _chatProvider.SendMessage(CInt(OboCAD.AGENT_LIST), "", "", "", "", "", "")
            _chatProvider.SendMessage(CInt(OboCAD.MODEL_DETAILS), "", "", "", "", "", "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub UpdateOnlineStatus(isOnline As Boolean)
        Try
            webChat.Document.InvokeScript("updateonlinestatus", {CBit(isOnline)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only marks the chat offline and hides the loading markup. `_canSend` and the stop button are
    ''' left as they are.
    ''' </summary>
    Private Sub ClientDisconnect()
        Try
            UpdateOnlineStatus(False)
            webChat.Document.InvokeScript("hideloading")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnThreadMessageReceived(response As OboDataDetails)
        Try
            If Not Me.Created Then Exit Sub

            BeginInvoke(New MethodInvoker(Sub()
                                              OnMessageReceived(response)
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a reply by type. SEARCH_IN is ignored. A type-54 response is shown as an error and
    ''' resets the stream buffer, sending and the stop button.
    ''' </summary>
    Private Sub OnMessageReceived(response As OboDataDetails)
        Try
            Select Case response.type
                Case OboCAD.SEARCHMSG
                    ProcessSearchMessage(response)
                Case OboCAD.SAMPLES
                    ProcessSearchMessage(response, True)
                Case OboCAD.CHATLOG
                    ProcessMatchedLog(response)
                Case OboCAD.STATUS
                    SetStatusMessage(response.message)
                Case 54
                    ShowMessageAsError(response.message)
                    _message = String.Empty
                    ToggleCanSend(True)
                    ToggleStopButton(False)
                Case OboCAD.AGENT_LIST
                    ' The list is stored and the dropdown filled before `selectagent` runs, so the
                    ' current `Agent` can be picked from the new entries.
                    StoreAgentList(response.message)
                    webChat.Document.InvokeScript("populateAgentDropdown", {response.message})
                    webChat.Document.InvokeScript("selectagent", {Agent})
                Case OboCAD.MODEL_DETAILS
                    webChat.Document.InvokeScript("updatemodeldetails", {response.message})
                Case OboCAD.SEARCH_IN
                Case OboCAD.DEBUG
                    AppendHtml(GetDebugMessage(response.message))
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles both streamed chunks (`s` set) and whole replies. `d` marks the last part, after
    ''' which sending is re-enabled and the reply is finalised.
    ''' </summary>
    Private Sub ProcessSearchMessage(response As OboDataDetails, Optional skipSave As Boolean = False)
        Try
            Dim dataMsg = ToClassObject(Of Plugin.OboDataMessageMaster)(response.message)

            webChat.Document?.InvokeScript("hideloading")

            Dim messageID = response.id
            ' A response without an ID gets a fresh one, so each such response, streamed or not,
            ' gets its own ID.
            If String.IsNullOrEmpty(response.id) Then
                messageID = GetUniqueAlphaNumericID()
            End If

            If response.s Then
                _streamMessageID = messageID

                AppendStreamHtml(response, dataMsg, messageID)

                'Concat messages when message is being streamed
                _message &= dataMsg.r

                If Not lblStop.Visible Then
                    ToggleStopButton(True)
                End If
            Else
                ' A non-streamed reply replaces the buffer instead of appending to it.
                _message = dataMsg.r
                AppendHtml(GetMessageHTML(dataMsg.r, False, "", "", False, dataMsg, messageID, #1/1/1900#))
            End If

            ' Resetting here makes later appends default to scrolling.
            IsMoreSearch = False

            'response.d is set when search is complete
            If response.d Then
                ToggleCanSend(True)

                If response.s Then
                    ' The buffered full text is written back and re-serialised before `dataMsg.r`
                    ' is reused for the extra markup. The stored JSON therefore holds the whole
                    ' reply, not the last chunk or link HTML. Example: chunks "Hel" and "lo" are
                    ' stored as r="Hello".
                    dataMsg.r = _message
                    response.message = ToJsonString(dataMsg)

                    If CStrToBoolean(dataMsg.m) Then
                        dataMsg.r = GetMoreHtml()
                        AppendHtmlByMessageID(response, dataMsg, messageID)
                    End If

                    ' Source markup comes from `x` when present, otherwise from a non-empty `s`.
                    ' Only one of the two is appended.
                    If dataMsg.x IsNot Nothing Then
                        dataMsg.r = GetSourceHtml(dataMsg)
                        AppendHtmlByMessageID(response, dataMsg, messageID)
                    ElseIf Not String.IsNullOrEmpty(dataMsg.s) Then
                        dataMsg.r = GetOldSourceHtml(dataMsg)
                        AppendHtmlByMessageID(response, dataMsg, messageID)
                    End If
                End If

                ' Markdown finalisation applies only to non-bot providers.
                If _chatProvider IsNot Nothing AndAlso Not _chatProvider.IsObo Then
                    FinalizeStreamWithMarkdown(messageID)
                End If

                If Not skipSave Then
                    DBHelper.SaveOboMessage(Key, _chatName, response.message, "102", messageID)
                    PLUGIN_HOST.ChangeAIChatRecentGrid(Key, response.message, False, "102")
                End If

                ' Cleared only when the reply is done, so the next reply starts with an empty
                ' buffer.
                _message = String.Empty

                ScrollMessageInchat(messageID)
                ToggleStopButton(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message element is looked up as "c_" + ID. Smooth scrolling runs only when the message
    ''' is taller than the visible area minus 50 pixels. Example: with a body height of 600, a
    ''' 560-pixel message scrolls and a 500-pixel one doesn't.
    ''' </summary>
    Public Sub ScrollMessageInchat(messageID As String)
        Try
            Dim chatElement = webChat.Document.GetElementById($"c_{messageID}")

            If chatElement IsNot Nothing Then
                Dim chatRect = chatElement.OffsetRectangle
                Dim bodyRectangle = GetBodyClientRectangle()

                If chatRect.Height > bodyRectangle.Height - 50 Then
                    webChat.Document.InvokeScript("smoothscrolltoelement", {$"c_{messageID}", Key})
                End If
            End If

        Catch ex As Exception
            LogData("ScrollMessageInchat", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matched-log replies arrive whole, are always saved, and re-enable sending with no check of
    ''' `d`.
    ''' </summary>
    Private Sub ProcessMatchedLog(response As OboDataDetails)
        Try
            Dim dataMsg = ToClassObject(Of Plugin.OboMatchLogDetails)(response.message)

            webChat.Document?.InvokeScript("hideloading")

            Dim messageID = response.id
            If String.IsNullOrEmpty(messageID) Then
                messageID = GetUniqueAlphaNumericID()
            End If

            AppendHtml(GetMatchLogHTML(dataMsg, "", "", messageID, #1/1/1900#))

            ToggleCanSend(True)

            IsMoreSearch = False

            DBHelper.SaveOboMessage(Key, _chatName, response.message, "103", messageID)
            PLUGIN_HOST.ChangeAIChatRecentGrid(Key, response.message, False, "103")

            ToggleStopButton(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears `_activeElement` on every press so the menu never acts on a stale target. A right
    ''' button (2) walks up the ancestors to the first element whose class contains a
    ''' message-container name; if none matches, the clicked element is kept.
    ''' </summary>
    Private Sub WebChat_mousedown(pEvtObj As mshtml.IHTMLEventObj)
        Try
            _activeElement = Nothing
            If pEvtObj.button = 2 Then
                Dim ev = pEvtObj.srcElement
                If ev Is Nothing Then Exit Sub

                Dim parentContainerClasses = {"message", "msg_content", "msg-time", "msg_body"}

                Dim tempElement = ev

                While tempElement IsNot Nothing
                    Dim parentClasses = CStr(tempElement.getAttribute("className", 0))

                    ' The match is a substring test, so any class that contains one of the names,
                    ' such as "message_x", also counts.
                    If Not String.IsNullOrEmpty(parentClasses) AndAlso parentContainerClasses.Where(Function(c) parentClasses.Contains(c)).Count > 0 Then
                        ev = tempElement
                        Exit While
                    End If

                    tempElement = tempElement.parentElement
                End While

                Dim divClass = CStr(ev.getAttribute("className", 0))
                If Not String.IsNullOrEmpty(divClass) Then
                    divClass = divClass.Trim()
                End If

                If divClass Is Nothing Then
                    divClass = String.Empty
                End If

                Dim isReceiveMessage = parentContainerClasses.Where(Function(c) divClass.Contains(c)).Count > 0
                Dim haveContent = CBitToBoolean(webChat.Document.InvokeScript("havecontent"))

                ' The menu opens over a message or whenever the page reports content. The copy
                ' item is shown only over a message.
                If isReceiveMessage OrElse haveContent Then
                    mnuCopyReceive.Visible = isReceiveMessage

                    ' The climb applies only when the whole trimmed class equals one of these
                    ' names. The element two levels up then becomes the menu target.
                    Select Case divClass.ToLower()
                        Case "msg_content", "msg-time"
                            ev = ev.parentElement.parentElement
                    End Select

                    _activeElement = ConvertToHtmlElement(ev)

                    mnuChatReceive.Show(webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))

                    Return
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes the form. For every key that doesn't throw, the handler returns True.
    ''' </summary>
    Private Function WebBrowser_keypress(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            Dim keyPress = pEvtObj.keyCode

            Select Case keyPress
                Case Keys.Escape
                    CloseForm()
            End Select

            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Emulates a triple click: a click within 600 ms of a double-click, at the same client point,
    ''' selects the whole element's text. The flag is cleared on every click, so only the first
    ''' click after a double-click counts.
    ''' </summary>
    Private Function WebChat_mouseclick(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            If _isDoubleClicked Then
                Dim timeDiff = Now - _doubleClickTime

                If timeDiff.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then
                    SelectElemntText(pEvtObj)
                End If
            End If

            _isDoubleClicked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Records the time and position that `WebChat_mouseclick` compares against, then widens the
    ''' selection to the word under the pointer.
    ''' </summary>
    Private Function WebChat_mousedoubleclick(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            _isDoubleClicked = True
            _doubleClickTime = Now
            _mousePosition = New Point(pEvtObj.clientX, pEvtObj.clientY)

            Dim range = CType(CType(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            range.expand("word")
            range.select()

            webChat.Document.ActiveElement.Focus()
        Catch ex As Exception
            ' Will throw error if selection is not word
        End Try

    End Function

    ''' <summary>
    ''' Copies every non-blank selection, trimmed, to the clipboard as Unicode text. A
    ''' whitespace-only selection, or one with only `htmlText`, leaves the clipboard unchanged.
    ''' </summary>
    Private Function WebChat_onselectionchange(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            Dim range = CType(CType(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            Dim selText As String

            If Not range.text Is Nothing OrElse Not range.htmlText Is Nothing Then

                Dim selTextTemp As String = String.Empty
                If Not range.text Is Nothing Then
                    selTextTemp = range.text.Trim()
                End If

                selText = selTextTemp

                If Not String.IsNullOrEmpty(selText) Then
                    Clipboard.Clear()

                    Clipboard.SetText(selText, TextDataFormat.UnicodeText)
                End If

            End If


            Return True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the element that raised the event. Failures to select in the element overload are
    ''' swallowed without logging.
    ''' </summary>
    Public Sub SelectElemntText(pEvtObj As mshtml.IHTMLEventObj)
        Try
            Dim element = pEvtObj.srcElement
            If element Is Nothing Then Exit Sub

            SelectElemntText(element)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SelectElemntText(element As mshtml.IHTMLElement)
        Try
            Dim range = CType(CType(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            range.moveToElementText(element)

            range.select()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only sets the flag. `SendHelpRequest` reads it before sending.
    ''' </summary>
    Public Sub ToggleCanSend(val As Boolean)
        _canSend = val
    End Sub

#End Region

End Class
