' Handles a chat window's load sequence, its short-lived timers and clipboard traffic between the
' send box and the HTML chat view. ChatMaster_Load sets up controls, renders the first history and
' sets the seal state. In its Finally block it marks the window loaded under _lock before draining
' queued messages. Two one-shot WinForms timers (300 ms load delay, 6000 ms browser refresh) come
' from Start methods that do nothing while an enabled timer exists, and each tick handler stops
' and clears its own timer. Paste routes clipboard content by kind, while copy takes either the
' live HTML selection or the text behind the element last activated in the page.
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Threading
Imports mshtml
Imports NHunspell
Imports NHunspellExtender
Imports OM.Chat.ChatCommands
Imports OM.CodeContactsV2
Imports OM.Common
Imports OM.Packet.protocol.client
Imports OM.Snip
Imports OM.User
Imports System.Windows.Forms.HtmlElement
Imports PrivoRio.StringHelper

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "properties"

#End Region

    ''' <summary>
    ''' Renders a note-share alert in the chat keyed by xArg.Key: a date header first, then an HTML
    ''' block whose clickable span calls window.external.OpenNewNote with the note ID, then emoji
    ''' conversion and a scroll to the bottom. The title is HTML-encoded before insertion, so markup
    ''' in a title shows as text.
    ''' </summary>
    Public Sub NewNoteAlert(ByVal xArg As ExtendsChatArgs, ByVal noteID As String, noteTitle As String)
        Try
            DisplayDateHeader(xArg.Key, Now, False, False)

            Dim msgArg As New Message()

            msgArg.Body = _
                String.Format(
                    "<br /><div class=""msg_alertstatus_main notesharealert""><div class='radius_box'><span class=""msg_alertstatus notesharelink"" onclick='window.external.OpenNewNote(""{0}"")'>{1}</span></div><div id=""newmsg""  class=""msg_time"" style='padding-bottom:5px;'>{2}</div></div>",
                    noteID, ChangeLanguageForText($"Note : {Func.HttpHtmlEncode(noteTitle)} has been shared with you"),
                    ToFullDateTimeFormat(Now))
            AppendHtml(xArg.Key, msgArg.Body, "")

            ChangeEmojiMsgToCodeIntab(xArg, msgArg, False)

            ScrollToBottom(xArg, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Brings the chat to the foreground. In the default view the chat is a tab of frmMain, so the
    ''' main form is shown and restored, and the tab for xArg.Key is made active. Otherwise this
    ''' form itself is restored and activated. Both paths end by focusing the send box and flashing
    ''' through this form's window handle.
    ''' </summary>
    Public Sub ActivateMyWindow(ByVal xArg As ExtendsChatArgs)
        Try
            ScrollToBottom(xArg, False, False)

            If DEFAULTVIEW Then
                If Not frmMain.Visible Then
                    frmMain.Visible = True
                End If

                If frmMain.WindowState = FormWindowState.Minimized Then
                    ' A Tag of "M" restores to Maximized; any other Tag value, including Nothing,
                    ' restores to Normal.
                    If frmMain.Tag = "M" Then
                        frmMain.WindowState = FormWindowState.Maximized
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If
                End If

                ICHAT_TABS.ChangeActiveTab(xArg.Key, True, False)
                frmMain.Activate()
                frmMain.BringToFront()
            Else
                ChangeMinimizedWindowState()
                Activate()
            End If


            SetSendFocus(False)
            ' CLng converts the IntPtr window handle to the Long that FlashBeginChat takes.
            FlashBeginChat(CLng(Handle))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Load work is skipped entirely in the designer. The body runs inside Try so the Finally block
    ''' still marks the window loaded and drains the queue when setup throws partway. xArg can still
    ''' be Nothing there if GetExtendsArg threw, which the IsLoaded assignment guards against.
    ''' </summary>
    Private Sub ChatMaster_Load(sender As Object, e As EventArgs)
        If Not IsDesignerWindow() Then
            Dim xArg As ExtendsChatArgs = Nothing

            Try
                txtSend.AllowDrop = True

                xArg = GetExtendsArg()

                ' Clears cached culture data so date and number formatting used while rendering
                ' history reflects the current system settings.
                CultureInfo.CurrentCulture.ClearCachedData()


                SetMaxSize()


                lblChatStatus.Text = String.Empty
                pnlChatTool.ContextMenuStrip = mnuShowToolbars
                mnuShowToolbar.Checked = SHOW_TOOLBAR

                ' Failures here are swallowed so a problem with the send box's menu or multiline
                ' mode does not stop the rest of the load; the new empty ContextMenuStrip replaces
                ' any earlier menu.
                Try
                    txtSend.ContextMenuStrip = New ContextMenuStrip()

                    txtSend.Multiline = True
                Catch
                End Try

                Dim imageAndTextCol = New TextAndImageColumn(TextAndImageType.ImageAndText)
                imageAndTextCol.Image = My.Resources.user_online_new
                imageAndTextCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                imageAndTextCol.ReadOnly = True
                imageAndTextCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

                ' Inserted at index 0, so the image-and-text user column becomes the first column
                ' of lstUserArg.
                lstUserArg.Columns.Insert(0, imageAndTextCol)

                lstUserArg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                InitUserArgSlimScrollBar()
                InitSendBoxSlimScrollBar()
                AllowDrop = True


                ChangeVoicechatImage(xArg, "", False, False)

                ' True when the chat opened with a default message of type SealedMessage; it is
                ' read in the seal branch below.
                Dim hasSealMessage As Boolean = False

                If xArg.DefaultMessage IsNot Nothing AndAlso xArg.DefaultMessage.Type = OM.Packet.protocol.client.MessageType.SealedMessage Then
                    hasSealMessage = True
                End If


                ' Posted with BeginInvoke, so theme images are applied only after this handler
                ' returns and the UI message loop reaches the call.
                BeginInvoke(New MethodInvoker(Sub()
                                                  SetThemeImage()
                                              End Sub))


                InsertTopLoadingImage(xArg)

                ' Plugin chats render nothing here. One-to-one chats and plugin group chats show
                ' the initial message; other group chats load the group log for the recent tab.
                If Not xArg.IsPlugin Then
                    If Not xArg.IsGroupChat OrElse xArg.IsPluginGroupChat Then
                        DisplayInitialMessage(xArg, True, False)
                    ElseIf xArg.IsGroupChat Then
                        GetGroupChatLogforRecentTab(xArg)
                    End If
                End If

                StartLoadDelayTimer(xArg.Key)

                ' Seal mode is switched off when the recipient's status is Hidden. Otherwise the
                ' seal image is updated, and IsOTRStarter is set from SealHelper.IsOTRUser for the
                ' recipient's user ID, or False when there is no recipient.
                If xArg.IsSeal Then

                    If xArg.ToUser IsNot Nothing AndAlso xArg.ToUser.UserStatus = OM.User.UserStatus.Hidden Then
                        xArg.IsSeal = False
                    Else
                        If Not hasSealMessage Then
                            xArg.IsSeal = True
                        End If

                        xArg.IsOTRStarter = xArg.ToUser IsNot Nothing AndAlso SealHelper.IsOTRUser(xArg.ToUser.UserId)

                        ChangeSealImage(xArg)
                    End If
                End If

                ' Tool icons are drawn here only outside the default view.
                If Not DEFAULTVIEW Then
                    DisplayChatToolIcons(xArg, False)

                    DisplayChatToolMoreIcons(xArg)
                End If

                If _AlertOnStatus Then
                    AlertOnStatusMessage(xArg)
                End If


                SetScrollPosition(xArg)

                StartScrollTimer()

                If IsDisposed Then Exit Sub


                ' Calls script functions in the chat page by name; resizegchatuserlist receives
                ' the chat key and runs only for group chats and chat rooms.
                webChat.Document.InvokeScript("setScrollListener")

                SetActiveColor(xArg)

                AdjustPanelBodyHeight(xArg)

                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    webChat.Document.InvokeScript("resizegchatuserlist", {xArg.Key})
                End If

                webChat.Document.InvokeScript("ensureGlobalImageModal")

            Catch ex As Exception
                LogData(ex)
            Finally
                ' The loaded flags and the drain of queued messages are done together under _lock,
                ' so any other code taking the same lock sees them change as one step.
                SyncLock _lock
                    _loaded = True
                    If xArg IsNot Nothing Then xArg.IsLoaded = True
                    ExtendsArgs.IsLoaded = True

                    ProcessMessageFromQueue(xArg)
                    ' Runs any pending task registered under "FILE_" followed by this window's
                    ' Key.
                    ToDoTask.DoTask(String.Format("FILE_{0}", Key))
                End SyncLock
            End Try

            ' Scheduled after the Try/Finally, so it is added even when setup threw, unless the
            ' disposed-form Exit Sub returned first.
            ToDoIntervalTask.Add("UpdateOfflineFiles", AddressOf ThreadUpdateOfflineFiles, 1)
        End If
    End Sub

    ''' <summary>
    ''' Starts a 300 ms timer tagged with the chat key. A call made while an earlier timer is still
    ''' enabled returns unchanged, so repeated calls do not stack timers; a timer that exists but is
    ''' disabled is replaced.
    ''' </summary>
    Public Sub StartLoadDelayTimer(ByVal key As String)
        Try
            If _loadDelayTimer IsNot Nothing Then
                If _loadDelayTimer.Enabled Then
                    Return
                End If
            End If

            _loadDelayTimer = New System.Windows.Forms.Timer()
            _loadDelayTimer.Tag = key
            _loadDelayTimer.Enabled = True
            _loadDelayTimer.Interval = 300
            AddHandler _loadDelayTimer.Tick, AddressOf LoadDelayTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disabling stops further ticks, and clearing the field lets the next Start call create a new
    ''' timer.
    ''' </summary>
    Public Sub StopLoadDelayTimer()
        Try
            If _loadDelayTimer Is Nothing Then
                Return
            End If

            _loadDelayTimer.Enabled = False
            _loadDelayTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The key is read from the Tag before StopLoadDelayTimer clears the field, because the timer
    ''' can't be reached afterwards. Stopping on the first tick makes the 300 ms timer fire once.
    ''' </summary>
    Private Sub LoadDelayTimerElapsed()
        Try
            Dim key As String = String.Empty

            If _loadDelayTimer IsNot Nothing Then
                key = _loadDelayTimer.Tag
            End If

            StopLoadDelayTimer()

            ' The disposed check comes before BeginInvoke, which needs a live window handle.
            If IsDisposed Then
                Return
            End If

            BeginInvoke(New MethodInvoker(Sub()
                                              Dim xArg = GetExtendsArg()
                                              If xArg Is Nothing Then Exit Sub
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same one-shot pattern as the load delay timer, with a 6000 ms interval. On its tick the chat
    ''' browser is invalidated, which requests a repaint, and the timer is stopped.
    ''' </summary>
    Public Sub StartRefreshWebbrowserTimer(ByVal key As String)
        Try
            If _RefreshWebbrowserTimer IsNot Nothing Then
                If _RefreshWebbrowserTimer.Enabled Then
                    Return
                End If
            End If

            _RefreshWebbrowserTimer = New System.Windows.Forms.Timer()
            _RefreshWebbrowserTimer.Tag = key
            _RefreshWebbrowserTimer.Enabled = True
            _RefreshWebbrowserTimer.Interval = 6000
            AddHandler _RefreshWebbrowserTimer.Tick, AddressOf RefreshWebbrowserTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub StopRefreshWebbrowserTimer()
        Try
            If _RefreshWebbrowserTimer Is Nothing Then
                Return
            End If

            _RefreshWebbrowserTimer.Enabled = False
            _RefreshWebbrowserTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RefreshWebbrowserTimerElapsed()
        Try
            webChat.Invalidate()
            StopRefreshWebbrowserTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the recipient's OnLastStatus event. It unsubscribes itself on the first call,
    ''' before the empty check, so an empty status message still ends the subscription. A non-empty
    ''' message is passed to Actions.UpdateUserStatusTime.
    ''' </summary>
    Private Sub LastStatus(ByVal user As LUser, ByVal statusMessage As String)
        Try
            Dim xArg = GetExtendsArg()

            If xArg Is Nothing OrElse xArg.ToUser Is Nothing Then Exit Sub

            RemoveHandler xArg.ToUser.OnLastStatus, AddressOf LastStatus

            If String.IsNullOrEmpty(statusMessage) Then Exit Sub


            Actions.UpdateUserStatusTime(xArg.ToUser, statusMessage)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "context menu"

    Private Sub mnuCopySend_Click(sender As Object, e As EventArgs) Handles mnuCopySend.Click
        Try
            ' Copies only the send box's current selection, as the plain Text format.
            Clipboard.SetData(DataFormats.Text, txtSend.SelectedText)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuPasteSend_Click(sender As Object, e As EventArgs) Handles mnuPasteSend.Click
        PasteSend()
    End Sub

    ''' <summary>
    ''' Saves each virtual file from an Outlook drag/drop object to TEMP_PATH and sends it.
    ''' FileGroupDescriptorW gives the names and FileContents gives the streams, matched by index,
    ''' so the i-th name pairs with the i-th stream.
    ''' </summary>
    Private Sub Pastefile(dataObject As OM.DragDrop.OutlookDataObject)
        Try
            Dim fileNames As [String]() = DirectCast(dataObject.GetData("FileGroupDescriptorW"), [String]())
            Dim fileContents As MemoryStream() = DirectCast(dataObject.GetData("FileContents"), MemoryStream())
            For i As Integer = 0 To fileNames.Length - 1
                ' Path.GetFileName drops any directory part of the descriptor name, so the file
                ' lands directly in TEMP_PATH; File.Create overwrites an existing file with the
                ' same name.
                Dim fileName As [String] = Path.GetFileName(fileNames(i))
                Dim fileContent As MemoryStream = fileContents(i)
                Dim fs As FileStream = File.Create(TEMP_PATH & "\" & fileName)
                fileContent.WriteTo(fs)
                fs.Close()
                If Not fileName.ToString().Equals("") Then
                    WaitFileWithCaptionAndSend(TEMP_PATH & "\" & fileName.ToString(), "101", "", New DateTime(CLng(599266080000000000)))
                End If

            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Prefers Unicode text and falls back to ANSI text. Content made only of spaces and line
    ''' breaks counts as no text, and any clipboard exception is logged and returns False.
    ''' </summary>
    Private Function ClipboardHasText() As Boolean
        Try
            Dim pastedText As String = Nothing

            If Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
                pastedText = Clipboard.GetText(TextDataFormat.UnicodeText)
            ElseIf Clipboard.ContainsText(TextDataFormat.Text) Then
                pastedText = Clipboard.GetText(TextDataFormat.Text)
            End If

            Return Not String.IsNullOrEmpty(pastedText) AndAlso pastedText.Trim().Length > 0
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Picks one paste path in priority order: image, file drop list, virtual file group, then
    ''' text. Each non-text branch requires hasPastedText to be False, so real text wins. For
    ''' example, a clipboard holding both an image and text pastes the text.
    ''' </summary>
    Private Sub PasteSend()
        Dim sw = Stopwatch.StartNew()

        Try
            Dim clipboardMs, convertMs As Long
            Dim hasPastedText = ClipboardHasText()
            If Clipboard.ContainsImage AndAlso Not hasPastedText Then
                SendPrintScreen()

            ElseIf Clipboard.ContainsData(DataFormats.FileDrop) AndAlso Not hasPastedText Then
                Dim listFiles() As String = Clipboard.GetData(DataFormats.FileDrop)

                ' When FILE_BLOCK is set, a file paste is dropped and does not fall through to the
                ' text branch.
                If FILE_BLOCK Then
                    Exit Sub
                End If

                If listFiles Is Nothing OrElse listFiles.Length = 0 Then
                    Exit Sub
                End If

                ' Only the first file of a multi-file drop is sent.
                WaitFileWithCaptionAndSend(listFiles(0), "101", "", New DateTime(CLng(599266080000000000)))
            ElseIf Clipboard.ContainsData("FileGroupDescriptorW") AndAlso Not hasPastedText Then
                Dim pastedfile As New OM.DragDrop.OutlookDataObject(Clipboard.GetDataObject())
                Pastefile(pastedfile)
            Else
                ' Read clipboard, get text and insert into send box ' begin
                clipboardMs = sw.ElapsedMilliseconds
                ' A Nothing result from ConvertClipboardText ends the paste and leaves the send
                ' box untouched.
                Dim st = ConvertClipboardText()

                If st Is Nothing Then
                    Return
                End If

                convertMs = sw.ElapsedMilliseconds - clipboardMs

                ' The selection start is saved because clearing the selection and reassigning Text
                ' move the caret. Example: with "hello" and "ll" selected (start 2), pasting "XY"
                ' first leaves "heo", the insert at 2 gives "heXYo", and the caret ends at 2 + 2 =
                ' 4, just after the pasted text.
                Dim tempStart = txtSend.SelectionStart

                txtSend.SelectedText = ""

                txtSend.Text = txtSend.Text.Insert(txtSend.SelectionStart, st)

                txtSend.SelectionStart = tempStart + st.Length

                ' Diagnostics are logged only for pastes of 300 ms or more. The clipboard figure
                ' covers the time up to the text read, and the insert figure is whatever time
                ' remains.
                If sw.ElapsedMilliseconds >= 300 Then
                    LogData(String.Format("PASTE-DIAG slow paste {0} ms: clipboard checks {1} ms, read text {2} ms, insert {3} ms, length {4}",
                                              sw.ElapsedMilliseconds, clipboardMs, convertMs, sw.ElapsedMilliseconds - clipboardMs - convertMs, st.Length))
                End If
                ' Read clipboard, get text and insert into send box ' end.
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Normalizes line breaks to CR LF. Existing CR LF pairs are first collapsed to LF so they are
    ''' not doubled, then every LF is expanded: "a" CRLF "b" LF "c" becomes "a" CRLF "b" CRLF "c".
    ''' st is typed Object, so Replace is bound at run time.
    ''' </summary>
    Private Function ChangeLineFeed(ByVal st As Object) As String
        Try
            st = st.Replace(vbCrLf, vbLf)
            st = st.Replace(vbLf, vbCrLf)

            Return st
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies from the chat view. With a text selection in the page, its HTML and trimmed text go
    ''' through ICHAT_DESIGN.FormatCopyMessage. With no selection it uses _activeElement. Text is
    ''' copied only when the element's class matches a message style, a file name, a notification or
    ''' a pinned message, or the element is a link whose grandparent has a message class.
    ''' </summary>
    Private Sub CopyReceive()
        Try
            Dim range As IHTMLTxtRange = CType(CType(webChat.Document.DomDocument, IHTMLDocument2).selection.createRange(), IHTMLTxtRange)

            Dim all As Boolean = False

            ' Reset before the message lookup below, so a value left by an earlier copy cannot
            ' pick the emoji branch.
            _isEmojiMessage = False

            If range.text Is Nothing Then
                If _activeElement Is Nothing Then Exit Sub

                Dim classname = _activeElement.GetAttribute("classname").ToLower()

                If ICHAT_DESIGN.IsMatchCss(classname) OrElse classname = "filename" OrElse classname.Contains("notify_container") OrElse
                   classname.Contains("pin-message") OrElse
                   _activeElement.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(_activeElement.Parent.Parent.GetAttribute("classname").ToLower()) Then
                    Dim isPinElement As Boolean = classname.Contains("pin-message")
                    Dim datamdSpan As HtmlElement = GetFirstPreTag(_activeElement)
                    Dim htmlucedit As String


                    Dim cxArg = GetExtendsArg()
                    ' In chats that are not chat rooms, drive file links are turned into a link
                    ' string, and the pre tag is dropped so no element is highlighted.
                    If cxArg IsNot Nothing AndAlso Not cxArg.IsChatRoom AndAlso RegexHelper.IsDriveFileLink(_activeElement.InnerHtml) Then
                        htmlucedit = HtmlHelper.GetAndConvertDriveFileToLink(_activeElement.InnerHtml)

                        datamdSpan = Nothing
                    Else
                        Dim msgArg = GetSelectMessageDetails(True)

                        ' File messages go to the clipboard through Actions.CopyFileToClipboard;
                        ' when it returns True the method ends and no text is copied.
                        If msgArg.IsValid AndAlso msgArg.IsFile AndAlso Not String.IsNullOrEmpty(msgArg.Content) AndAlso Actions.CopyFileToClipboard(webChat, msgArg.Content) Then
                            Return
                        End If

                        ' Text source priority: the pinned message content, then the emoji message
                        ' content, then the decoded data-md attribute of the first pre tag as
                        ' plain text, then that pre tag's visible text. If none applies,
                        ' htmlucedit stays Nothing and the clipboard is left as it was.
                        If isPinElement Then
                            htmlucedit = msgArg.Content
                            datamdSpan = Nothing
                        ElseIf _isEmojiMessage Then
                            htmlucedit = msgArg.Content

                        ElseIf datamdSpan IsNot Nothing AndAlso Not String.IsNullOrEmpty(GetDataMdAttr(datamdSpan)) Then
                            htmlucedit = DataMdToPlainText(DecodeDataMd(GetDataMdAttr(datamdSpan))).Trim()

                        ElseIf datamdSpan IsNot Nothing AndAlso datamdSpan.InnerText IsNot Nothing Then
                            htmlucedit = datamdSpan.InnerText.Trim()
                        End If

                    End If



                    If Not String.IsNullOrEmpty(htmlucedit) Then
                        Clipboard.Clear()

                        If htmlucedit IsNot Nothing Then
                            htmlucedit = htmlucedit.Trim()
                        End If


                        If Not all Then
                            If datamdSpan IsNot Nothing Then
                                ' Highlights the element whose text was copied.
                                SelectElemntText(datamdSpan.DomElement)
                            End If

                            Clipboard.SetText(htmlucedit, TextDataFormat.UnicodeText)

                            If isPinElement Then
                                ' Only copies of pinned messages show a confirmation notice.
                                ShowUserNotify("Message Copied")
                            End If
                        Else
                            SelectElemntText(datamdSpan.DomElement)
                            Clipboard.SetText(htmlucedit, TextDataFormat.UnicodeText)
                        End If
                    End If
                End If
            Else
                ' if chat log contains link
                Dim str = ICHAT_DESIGN.FormatCopyMessage(range.htmlText, range.text.Trim())

                If Not String.IsNullOrEmpty(str) Then
                    Clipboard.Clear()
                    Clipboard.SetText(str, TextDataFormat.UnicodeText)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCopyReceive_Click(sender As Object, e As EventArgs) Handles mnuCopyReceive.Click
        CopyReceive()
    End Sub

    Private Sub mnuCutSend_Click(sender As Object, e As EventArgs) Handles mnuCutSend.Click
        txtSend.Cut()
    End Sub

    Private Sub mnuSelectAllSend_Click(sender As Object, e As EventArgs) Handles mnuSelectAllSend.Click
        txtSend.SelectAll()
    End Sub

    Private Sub mnuSelectAllChat_Click(sender As Object, e As EventArgs) Handles mnuSelectAllChat.Click
        webChat.Document.ExecCommand("SelectAll", False, Nothing)
    End Sub

    Private Sub mnuDeleteSend_Click(sender As Object, e As EventArgs) Handles mnuDeleteSend.Click
        txtSend.SelectedText = String.Empty
    End Sub

    ''' <summary>
    ''' Flattens HTML to plain text in a fixed order. Raw whitespace is collapsed first so that only
    ''' tags decide line breaks. Then head and script blocks are removed, sep divs become newlines,
    ''' the remaining div tags are stripped, and entities are decoded. An LF is placed before br and
    ''' p tags for ReplaceBRToNewline, and the listed formatting tags are removed last.
    ''' </summary>
    Public Function HTMLToText(ByVal HTMLCode As String) As String
        Try
            ' Remove new lines since they are not visible in HTML
            HTMLCode = HTMLCode.Replace(vbCr, " ").Replace(vbLf, " ")

            ' Remove tab spaces
            HTMLCode = HTMLCode.Replace(vbTab, " ")

            ' Remove multiple white spaces from HTML
            HTMLCode = Regex.Replace(HTMLCode, "\s+", " ")

            ' Remove HEAD tag
            HTMLCode = Regex.Replace(HTMLCode, "<head.*?</head>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Remove any JavaScript
            HTMLCode = Regex.Replace(HTMLCode, "<script.*?</script>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Must run before the div stripping below, or the separator would disappear without
            ' leaving a line break.
            HTMLCode = Regex.Replace(HTMLCode, "<DIV class=sep></DIV>", Environment.NewLine,
                                     RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Remove DIV tags
            HTMLCode = Regex.Replace(HTMLCode, "</( )*div([^>])*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            HTMLCode = Regex.Replace(HTMLCode, "<( )*div([^>])*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Replace special characters like &, <, >, " etc.
            Dim sb1 As StringBuilder = New StringBuilder(HTMLCode)
            ' Parallel arrays: each oldWords(i) is replaced by newWords(i), in array order.
            Dim oldWords As String() = {"&nbsp;", "&amp;", "&quot;", "&lt;", "&gt;", "&reg;", "&copy;", "&bull;", "&trade;"}

            Dim newWords As String() = {" ", "&", """", "<", ">", "®", "©", "•", "™"}

            For i As Integer = 0 To oldWords.Length - 1
                sb1.Replace(oldWords(i), newWords(i))
            Next

            ' The tags are kept and an LF is placed in front of them; the final regex removes the
            ' tags themselves.
            sb1.Replace("<br>", vbLf & "<br>")
            sb1.Replace("<br ", vbLf & "<br ")
            sb1.Replace("<p ", vbLf & "<p ")

            HTMLCode = ReplaceBRToNewline(sb1.ToString())

            ' The lookahead lists each name in both cases because no IgnoreCase option is given.
            ' It checks only the start of the tag name, so tags such as body or pre are removed
            ' too, through b and p.
            HTMLCode = Regex.Replace(HTMLCode, "<\/?(?=i|b|u|sup|sub|ol|ul|li|br|h2|h3|h4|h5|span|div|p|a|img|blockquote|I|B|U|SUP|SUB|OL|UL|LI|BR|H2|H3|H4|H5|SPAN|DIV|P|A|IMG|BLOCKQUOTE)[^>]*\>", "", RegexOptions.Compiled)

            Return HTMLCode
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies the last message as plain text. It uses the data-md pattern of the message's first
    ''' pre tag, converted by DataMdToPlainText, or the element's InnerText when there is no
    ''' pattern. Nothing is copied when the result is empty; otherwise the element is then
    ''' highlighted.
    ''' </summary>
    Private Sub mnuCopyLastMessage_Click(sender As Object, e As EventArgs) Handles mnuCopyLastMessage.Click
        Try
            Dim xArg = GetExtendsArg()
            Dim lastMessageElement = ICHAT_DESIGN.GetLastMessageElement(Me, xArg)

            If lastMessageElement Is Nothing Then Exit Sub

            Dim datamdPattern As String = GetFirstPreTagDataMd(lastMessageElement)

            Dim copiedMessage As String = If(String.IsNullOrEmpty(datamdPattern), lastMessageElement.InnerText,
                                             DataMdToPlainText(datamdPattern))


            If String.IsNullOrEmpty(copiedMessage) Then
                Exit Sub
            End If

            Clipboard.SetText(copiedMessage)

            SelectElemntText(lastMessageElement.DomElement)


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Print source priority: the HTML of the current browser selection, then the chat body HTML
    ''' from getbodychathtml, then the browser's own print dialog when both are empty.
    ''' getbodychathtml is called before the selection is checked.
    ''' </summary>
    Private Sub mnuPrintSelected_Click(sender As Object, e As EventArgs) Handles mnuPrint.Click
        Try
            Dim xArg = GetXArg()
            Dim selectedhtml As String = webChat.Document.InvokeScript("getbodychathtml", (New String() {xArg.Key}))

            Dim mshtmlTextSelection = CType(CType(webChat.Document.DomDocument, IHTMLDocument2).selection.createRange(), IHTMLTxtRange)

            If mshtmlTextSelection.[text] IsNot Nothing Then
                frmMain.PrintMessage(mshtmlTextSelection.htmlText)
            ElseIf Not String.IsNullOrEmpty(selectedhtml) Then
                frmMain.PrintMessage(selectedhtml)
            Else
                webChat.ShowPrintDialog()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "methods"

    ''' <summary>
    ''' Unchecks every history period item in both menu sets, so none is left checked.
    ''' </summary>
    Private Sub UnCheckHistoryMenu()
        mnuAllLog.Checked = False
        mnuYesterday.Checked = False
        mnuToday.Checked = False
        mnuLast1Month.Checked = False
        mnuLast3Days.Checked = False
        mnuLast7Days.Checked = False
        mnuLast3Months.Checked = False
        mnuAllHistory.Checked = False

        mnuYesterday1.Checked = False
        mnuToday1.Checked = False
        mnuLast1Month1.Checked = False
        mnuLast3Days1.Checked = False
        mnuLast7Days1.Checked = False
        mnuLast3Months1.Checked = False
    End Sub

    ''' <summary>
    ''' Empties Util.ChatBottomForms by taking the first key, removing it, then closing its form,
    ''' until no keys remain. Each entry is removed before its form closes, so it is handled once.
    ''' Exceptions are swallowed without logging.
    ''' </summary>
    Public Sub CloseChatBottomForms()
        Try
            If (Util.ChatBottomForms Is Nothing) Then
                Return
            End If

            Dim msing As MessageNotification

            While Util.ChatBottomForms.Keys.Count > 0
                Dim key As String = Util.ChatBottomForms.Keys(0)

                msing = Util.ChatBottomForms(key)

                Util.ChatBottomForms.Remove(key)

                msing.Close()
            End While
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the reader's place. If the page script answers "n" (not at the bottom), the scroll top
    ''' is restored from xArg.ScrollBot; any other answer scrolls to the bottom.
    ''' </summary>
    Private Sub MoveScroll(ByVal xArg As ExtendsChatArgs)
        Try
            Dim atBottom As String = webChat.Document.InvokeScript("checkscrollwindowatbottom",
                                                                           New String() {xArg.Key})

            If atBottom = "n" Then
                SetScrollTopToXrg(xArg, xArg.ScrollBot)
            Else
                ScrollToBottom(xArg, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
