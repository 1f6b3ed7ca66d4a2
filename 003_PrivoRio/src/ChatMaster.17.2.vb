' Manages the chat form's conversation view, which is HTML in the webChat browser, and the txtSend
' input box. It covers load-time setup, window activation, one-shot timers, clipboard copy and
' paste, HTML-to-text conversion, printing and scroll placement. Pasting routes clipboard content
' to a screenshot send, a file send, Outlook attachment extraction or text insertion, in that
' order of checks. Copying reads either the browser selection or the element held in
' _activeElement. Load sets its loaded flags under _lock in a Finally block and only then drains
' queued messages. Each timer lives in a field: starting it does nothing while it is enabled, and
' stopping it drops the field, so each tick runs once.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Newtonsoft.Json
Imports OM
Imports OM.Common
Imports OM.DragDrop
Imports OM.OMDB.Base
Imports mshtml
Imports OM.RD
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.User
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Text
Imports OM.Common.Helper

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    Public Sub NewNoteAlert(ByVal xArg As ExtendsChatArgs, ByVal noteID As String, ByVal noteTitle As String)
        Try
            ' DisplayDateHeader runs before the alert HTML is appended, so whatever it writes
            ' comes before the alert.
            DisplayDateHeader(xArg.Key, Now, False, False)
            Dim msg As New OM.Packet.protocol.client.Message
            ' The note title is HTML-encoded before it goes into the translated sentence. noteID
            ' goes into the onclick handler, so a click calls the host object's OpenNewNote with
            ' that id. The current time fills the msg_time div.
            msg.Body = String.Format("<br /><div class=""msg_alertstatus_main notesharealert""><div class='radius_box'><span class=""msg_alertstatus notesharelink"" onclick='window.external.OpenNewNote(""{0}"")'>{1}</span></div><div id=""newmsg""  class=""msg_time"" style='padding-bottom:5px;'>{2}</div></div>", noteID, ChangeLanguageForText(String.Format("Note : {0} has been shared with you", HttpHtmlEncode(noteTitle))), ToFullDateTimeFormat(Now))
            AppendHtml(xArg.Key, msg.Body, "")
            ChangeEmojiMsgToCodeIntab(xArg, msg, False)
            ScrollToBottom(xArg, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ActivateMyWindow(ByVal xArg As ExtendsChatArgs)
        Try
            ScrollToBottom(xArg, False, False)
            ' In DEFAULTVIEW the chat is a tab inside frmMain, so the main window is shown,
            ' restored and focused. Otherwise this form is restored and activated on its own.
            If DEFAULTVIEW Then
                If Not frmMain.Visible Then
                    frmMain.Visible = True
                End If
                If frmMain.WindowState = FormWindowState.Minimized Then
                    ' A minimized frmMain with Tag "M" is restored to Maximized. Any other Tag
                    ' value restores it to Normal.
                    If frmMain.Tag = "M" Then
                        frmMain.WindowState = FormWindowState.Maximized
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If
                End If
                ' The tab is switched to this chat's key before Activate, so the raised window
                ' shows this conversation.
                ICHAT_TABS.ChangeActiveTab(xArg.Key, True, False)
                frmMain.Activate()
                frmMain.BringToFront()
            Else
                ChangeMinimizedWindowState()
                MyBase.Activate()
            End If
            ' Send focus and the flash run in both view modes.
            SetSendFocus(False)
            FlashBeginChat(Me.Handle)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChatMaster_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Don't execute this handler in Visual Studio Designer
        If (IsDesignerWindow()) Then Return

        ' xArg is declared outside the Try so the Finally block can still mark it loaded when a
        ' setup step throws.
        Dim xArg As ExtendsChatArgs = Nothing
        Try
            txtSend.AllowDrop = True
            xArg = GetExtendsArg()
            ' ClearCachedData discards cached culture settings, so later date and number
            ' formatting reflects the current system settings.
            System.Globalization.CultureInfo.CurrentCulture.ClearCachedData()
            SetMaxSize()
            lblChatStatus.Text = String.Empty

            ' This inner Try swallows its own errors, so a failure here does not stop the rest of
            ' the load sequence.
            Try
                txtSend.ContextMenuStrip = New ContextMenuStrip
                txtSend.Multiline = True
            Catch ex As Exception
            End Try

            'create you new datagridview Image Column with the 
            'needed properties and add it at index 1
            Dim ImageColumn As New TextAndImageColumn(TextAndImageType.Vertical)
            ImageColumn.Image = My.Resources.user_online_new
            ImageColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            ImageColumn.ReadOnly = True
            ImageColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ' The column is inserted at index 0, so the image-and-text column comes before any
            ' existing columns of lstUserArg.
            lstUserArg.Columns.Insert(0, ImageColumn)
            lstUserArg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells

            Me.AllowDrop = True

            ChangeVoicechatImage(xArg, "", False, False)

            ' flater records whether the opening message is a NetPing. It is read only in the seal
            ' branch below.
            Dim flater As Boolean = False
            If xArg.DefaultMessage IsNot Nothing AndAlso xArg.DefaultMessage.Type = MessageType.NetPing Then
                flater = True
            End If

            ' BeginInvoke queues SetThemeImage on the UI thread, so it runs after this handler has
            ' returned.
            BeginInvoke(New MethodInvoker(AddressOf SetThemeImage))

            InsertTopLoadingImage(xArg)
            ' Plugin chats load no history here. One-to-one chats and plugin group chats show the
            ' initial message. Plain group chats fetch the group log instead: for example,
            ' IsGroupChat True with IsPluginGroupChat False takes the GetGroupChatLogforRecentTab
            ' path.
            If Not xArg.IsPlugin Then
                If Not xArg.IsGroupChat OrElse xArg.IsPluginGroupChat Then
                    DisplayInitialMessage(xArg, True, False)
                Else
                    If xArg.IsGroupChat Then
                        GetGroupChatLogforRecentTab(xArg)
                    End If
                End If
            End If
            ' Starts the 300 ms one-shot timer keyed by this chat.
            StartLoadDelayTimer(xArg.Key)

            ' For a sealed chat, an offline ToUser turns the seal off. Otherwise IsOTRStarter is
            ' taken from SealHelper for that user id, and the seal image is redrawn.
            If xArg.IsSeal Then
                If xArg.ToUser IsNot Nothing AndAlso xArg.ToUser.UserStatus = UserStatus.Offline Then
                    xArg.IsSeal = False
                Else
                    If flater = False Then xArg.IsSeal = True
                    If xArg.ToUser IsNot Nothing AndAlso SealHelper.IsOTRUser(xArg.ToUser.UserId) Then
                        xArg.IsOTRStarter = True
                    Else
                        xArg.IsOTRStarter = False
                    End If
                    ChangeSealImage(xArg)
                End If
            End If

            If Not DEFAULTVIEW Then
                DisplayChatToolIcons(xArg, False)
                DisplayChatToolMoreIcons(xArg)
            End If

            If _AlertOnStatus Then
                AlertOnStatusMessage(xArg)
            End If
            SetScrollPosition(xArg)

            StartScrollTimer()

            ' A Return here still runs the Finally block, so the loaded flags are set and the
            ' queue is drained. The interval task after the Try block is skipped.
            If Me.IsDisposed Then
                Return
            End If
            ' These script calls rely on functions defined by the page loaded in webChat. The chat
            ' key is passed so the script can target this chat's elements.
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
            ' The loaded flags are set under _lock before ProcessMessageFromQueue, so messages
            ' queued during loading are processed once the chat counts as loaded. The task key is
            ' built from the form's Key: for example, Key "abc" gives "FILE_abc".
            SyncLock _lock
                _loaded = True
                xArg.IsLoaded = True
                ExtendsArgs.IsLoaded = True
                ProcessMessageFromQueue(xArg)
                ToDoTask.DoTask(String.Format("FILE_{0}", Key))
            End SyncLock
        End Try
        ' This line is reached only when Load did not return early at the disposed check.
        ToDoIntervalTask.Add("UpdateOfflineFiles", AddressOf Me.ThreadUpdateOfflineFiles, 1)
    End Sub

    Public Sub StartLoadDelayTimer(key As String)
        Try
            ' A timer that is still running is reused, so repeated calls within 300 ms create no
            ' second timer. The key rides in Tag for the tick handler.
            If _loadDelayTimer IsNot Nothing AndAlso _loadDelayTimer.Enabled = True Then Return
            _loadDelayTimer = New Timer
            _loadDelayTimer.Tag = key
            _loadDelayTimer.Enabled = True
            _loadDelayTimer.Interval = 300
            AddHandler _loadDelayTimer.Tick, AddressOf LoadDelayTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub StopLoadDelayTimer()
        Try
            ' Disabling the timer ends its ticks, and clearing the field lets the next Start
            ' create a fresh timer.
            If _loadDelayTimer Is Nothing Then Return
            _loadDelayTimer.Enabled = False
            _loadDelayTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadDelayTimerElapsed()
        Try
            Dim key As String = [String].Empty
            ' The key is read before StopLoadDelayTimer, because that call sets the field to
            ' Nothing.
            If _loadDelayTimer IsNot Nothing Then key = CStr(_loadDelayTimer.Tag)
            StopLoadDelayTimer()
            ' BeginInvoke is not attempted on a disposed form, where it would throw.
            If Me.IsDisposed Then Return

            BeginInvoke(New MethodInvoker(Sub()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    '-----------------------------------------------------------------------

    '-----------------------------------------------------------------------
    Public Sub StartRefreshWebbrowserTimer(key As String)
        Try
            ' Same one-shot pattern as the load delay timer, with a 6000 ms interval. The single
            ' tick invalidates webChat and stops the timer.
            If _RefreshWebbrowserTimer IsNot Nothing AndAlso _RefreshWebbrowserTimer.Enabled = True Then Return
            _RefreshWebbrowserTimer = New Timer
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
            If _RefreshWebbrowserTimer Is Nothing Then Return
            _RefreshWebbrowserTimer.Enabled = False
            _RefreshWebbrowserTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RefreshWebbrowserTimerElapsed()
        Try
            ' Invalidate asks the browser control to repaint. The stop that follows makes this a
            ' single refresh.
            webChat.Invalidate()
            StopRefreshWebbrowserTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    '-----------------------------------------------------------------------
    Private Sub LastStatus(user As LUser, statusMessage As String)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse xArg.ToUser Is Nothing Then Return
            ' The handler unsubscribes itself on its first call, so only the first OnLastStatus
            ' event updates the status time. An empty status message is still consumed by that
            ' unsubscribe.
            RemoveHandler xArg.ToUser.OnLastStatus, AddressOf LastStatus
            If String.IsNullOrEmpty(statusMessage) Then Return
            UpdateUserStatusTime(xArg.ToUser, statusMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    '-----------------------------------------------------------------------
    Private Sub mnuCopySend_Click(sender As Object, e As EventArgs) Handles mnuCopySend.Click
        Try
            Clipboard.SetData(DataFormats.Text, txtSend.SelectedText)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuPasteSend_Click(sender As Object, e As EventArgs) Handles mnuPasteSend.Click
        PasteSend()
    End Sub

    Private Sub Pastefile(ByVal dataObject As OutlookDataObject)
        Try
            ' Names and contents are parallel arrays that match by index: filenames(i) is the name
            ' of the stream in filestreams(i).
            Dim filenames As String() = DirectCast(dataObject.GetData("FileGroupDescriptorW"), String())
            Dim filestreams As MemoryStream() = DirectCast(dataObject.GetData("FileContents"), MemoryStream())
            For ctr As Integer = 0 To filenames.Length - 1
                Dim filename As String = filenames(ctr)
                Dim filestream As MemoryStream = filestreams(ctr)
                ' save the file stream using its name to the temp path
                Dim outputStream As FileStream = File.Create(TEMP_PATH & "\" & filename)
                filestream.WriteTo(outputStream)
                outputStream.Close()
                If Not filename.ToString.Equals("") Then
                    WaitFileWithCaptionAndSend(TEMP_PATH & "\" & filename.ToString(), "101", "", #1/1/1900#)
                End If

            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function ClipboardHasText() As Boolean
        Try
            ' Unicode text is preferred and ANSI text is the fallback. Whitespace-only text counts
            ' as no text, and any exception gives False.
            Dim cbText As String = Nothing
            'Determine if the clipboard contains text in the defined format(s)
            If Clipboard.ContainsText(TextDataFormat.UnicodeText) Then
                'Retrieve the text in the specified display format from the clipboard
                cbText = Clipboard.GetText(TextDataFormat.UnicodeText)
            ElseIf Clipboard.ContainsText(TextDataFormat.Text) Then
                'Retrieve the text in the specified display format from the clipboard
                cbText = Clipboard.GetText(TextDataFormat.Text)
            End If
            Return Not String.IsNullOrEmpty(cbText) AndAlso cbText.Trim.Length > 0
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    Private Sub PasteSend()
        Dim textHasInClipBoard As Boolean
        Try
            ' Real text on the clipboard takes priority over every non-text path. For example, a
            ' copy that carries both an image and text is pasted as text, while an image alone is
            ' sent as a screenshot.
            textHasInClipBoard = ClipboardHasText()
            If Clipboard.ContainsImage AndAlso Not textHasInClipBoard Then
                SendPrintScreen()
                Return
            End If

            ' A dropped-file list sends only its first path. FILE_BLOCK stops file pastes but
            ' still returns before the text path.
            If Clipboard.ContainsData(DataFormats.FileDrop) AndAlso Not textHasInClipBoard Then
                Dim files() As String = Clipboard.GetData(DataFormats.FileDrop)

                If FILE_BLOCK Then
                    Return
                End If

                If files Is Nothing OrElse files.Length = 0 Then Return
                Dim path As String = files(0)
                WaitFileWithCaptionAndSend(path, "101", "", #1/1/1900#)
                Return
            End If

            ' handle the paste from MS Outlook attachment
            If Clipboard.ContainsData("FileGroupDescriptorW") AndAlso Not textHasInClipBoard Then
                Dim outlookDataObj As New OutlookDataObject(Clipboard.GetDataObject)
                Pastefile(outlookDataObj)
                Return
            End If

            Dim s As String = ConvertClipboardText()
            If s Is Nothing Then
                Return
            End If
            ' The caret is saved because assigning Text resets the selection. For example, with
            ' "abcd" and "bc" selected from 1, clearing gives "ad", inserting "XY" at 1 gives
            ' "aXYd", and the caret lands at 1+2=3.
            Dim caret As Integer = txtSend.SelectionStart
            txtSend.SelectedText = ""
            txtSend.Text = txtSend.Text.Insert(txtSend.SelectionStart, s)
            txtSend.SelectionStart = caret + s.Length
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function ChangeLineFeed(ByVal st As Object) As String
        Try
            ' All line endings are first folded to LF, then expanded to CRLF, so mixed input is
            ' normalized without doubling CR. For example, "a\r\nb\nc" becomes "a\nb\nc" and then
            ' "a\r\nb\r\nc". On an exception the function returns Nothing.
            st = st.Replace(ControlChars.CrLf, ControlChars.Lf)
            st = st.Replace(ControlChars.Lf, ControlChars.CrLf)
            Return st
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub CopyReceive()
        Try
            Dim txtRange As IHTMLTxtRange
            Dim IsInsert As Boolean
            txtRange = webChat.Document.DomDocument.selection.createRange()
            IsInsert = False
            ' The flag is cleared first, so a value left from an earlier copy cannot pick the
            ' emoji branch.
            _isEmojiMessage = False
            Dim txt As String

            ' With no text selected in the browser, the element under the cursor decides what is
            ' copied. With a selection, the selected HTML is formatted by ICHAT_DESIGN instead.
            If txtRange.text Is Nothing Then
                If _activeElement Is Nothing Then Return
                Dim className As String = _activeElement.GetAttribute("classname").ToLower

                If ICHAT_DESIGN.IsMatchCss(className) OrElse className = "filename" OrElse className.Contains("notify_container") OrElse className.Contains("pin-message") OrElse (_activeElement.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(_activeElement.Parent.Parent.GetAttribute("classname").ToLower)) Then
                    Dim isPin As Boolean = className.Contains("pin-message")
                    Dim textNode As HtmlElement = StringHelper.GetFirstPreTag(_activeElement)
                    Dim xArg As ExtendsChatArgs = GetExtendsArg()

                    ' Drive-file links outside chat rooms are copied as converted links. textNode
                    ' is set to Nothing so no element gets highlighted.
                    If xArg IsNot Nothing AndAlso Not xArg.IsChatRoom AndAlso RegexHelper.IsDriveFileLink(_activeElement.InnerHtml) Then
                        txt = HtmlHelper.GetAndConvertDriveFileToLink(_activeElement.InnerHtml)
                        textNode = Nothing
                    Else
                        Dim txtArg As SelectMessageArg = GetSelectMessageDetails(True)
                        ' File messages are copied as files when CopyFileToClipboard succeeds.
                        ' Only if it fails does the method fall through to copy text.
                        If txtArg.IsValid AndAlso txtArg.IsFile AndAlso Not String.IsNullOrEmpty(txtArg.Content) Then
                            If CopyFileToClipboard(webChat, txtArg.Content) Then Return
                        End If
                        ' Text sources in order of preference: pinned content, emoji content, the
                        ' decoded data-md attribute of the first pre tag, then the pre tag's inner
                        ' text.
                        If isPin Then
                            txt = txtArg.Content
                            textNode = Nothing
                        ElseIf _isEmojiMessage Then
                            txt = txtArg.Content
                        ElseIf textNode IsNot Nothing AndAlso Not String.IsNullOrEmpty(StringHelper.GetDataMdAttr(textNode)) Then
                            txt = StringHelper.DataMdToPlainText(StringHelper.DecodeDataMd(StringHelper.GetDataMdAttr(textNode))).Trim()
                        ElseIf textNode IsNot Nothing AndAlso textNode.InnerText IsNot Nothing Then
                            txt = textNode.InnerText.Trim()
                        End If
                    End If

                    If Not String.IsNullOrEmpty(txt) Then
                        Clipboard.Clear()
                        If txt IsNot Nothing Then
                            txt = txt.Trim()
                        End If
                        If Not IsInsert Then
                            ' The source element is highlighted so the user sees what was copied.
                            ' Pinned messages, with textNode set to Nothing, get a notification
                            ' instead.
                            If textNode IsNot Nothing Then
                                SelectElemntText(textNode.DomElement)
                            End If
                            Clipboard.SetText(txt, TextDataFormat.UnicodeText)
                            If isPin Then
                                ShowUserNotify("Message Copied")
                            End If
                        Else
                            SelectElemntText(textNode.DomElement)
                            Clipboard.SetText(txt, TextDataFormat.UnicodeText)
                        End If
                    End If
                End If
            Else
                Dim txtHtml As String = ICHAT_DESIGN.FormatCopyMessage(txtRange.htmlText, txtRange.text.Trim)
                If Not String.IsNullOrEmpty(txtHtml) Then
                    Clipboard.Clear()
                    Clipboard.SetText(txtHtml, TextDataFormat.UnicodeText)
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

    Public Function HTMLToText(ByVal HTMLCode As String) As String
        Try
            ' Remove new lines since they are not visible in HTML
            HTMLCode = HTMLCode.Replace(vbCr, " ").Replace(vbLf, " ")

            ' Remove tab spaces
            HTMLCode = HTMLCode.Replace(vbTab, " ")

            HTMLCode = Regex.Replace(HTMLCode, "\s+", " ")

            'Remove HEAD tag
            HTMLCode = Regex.Replace(HTMLCode, "<head.*?</head>", "", _
                                                                RegexOptions.IgnoreCase Or _
                                                                RegexOptions.Singleline)

            'Remove any JavaScript
            HTMLCode = Regex.Replace(HTMLCode, "<script.*?</script>", "", _
                                                                RegexOptions.IgnoreCase Or _
                                                                RegexOptions.Singleline)

            ' Separator divs become line breaks, and every other opening or closing div tag is
            ' removed without a break.
            HTMLCode = Regex.Replace(HTMLCode, "<DIV class=sep></DIV>", Environment.NewLine, _
                                                                RegexOptions.IgnoreCase Or _
                                                                RegexOptions.Singleline)

            HTMLCode = Regex.Replace(HTMLCode, "</( )*div([^>])*>", "", _
                                                                RegexOptions.IgnoreCase Or _
                                                                RegexOptions.Singleline)

            HTMLCode = Regex.Replace(HTMLCode, "<( )*div([^>])*>", "", _
                                                                RegexOptions.IgnoreCase Or _
                                                                RegexOptions.Singleline)

            'Replace special characters like &, <, >, " etc.
            Dim sBuilder As System.Text.StringBuilder = _
                    New System.Text.StringBuilder(HTMLCode)
            ' Note: There are many more special characters, these are just
            ' most common. You can add new characters in this arrays if needed
            Dim oldWords() As String = {"&nbsp;", "&amp;", "&quot;", _
                    "&lt;", "&gt;", "&reg;", "&copy;", "&bull;", "&trade;"}
            Dim newWords() As String = {" ", "&", """", "<", ">", _
                    "Â®", "Â©", "â€¢", "â„¢"}
            ' Entities are replaced in array order, and each old word maps to the new word at the
            ' same index.
            For i As Integer = 0 To oldWords.Length - 1
                sBuilder.Replace(oldWords(i), newWords(i))
            Next

            ' Remove "remaining" HTML codes.
            ' self define <br on new line
            sBuilder.Replace("<br>", vbLf & "<br>")
            sBuilder.Replace("<br ", vbLf & "<br ")
            sBuilder.Replace("<p ", vbLf & "<p ")
            ' html new line split
            HTMLCode = StringHelper.ReplaceBRToNewline(sBuilder.ToString())
            ' Remove any remaining HTML tags using Regex
            HTMLCode = Regex.Replace(HTMLCode, "<\/?(?=i|b|u|sup|sub|ol|ul|li|br|h2|h3|h4|h5|span|div|p|a|img|blockquote|I|B|U|SUP|SUB|OL|UL|LI|BR|H2|H3|H4|H5|SPAN|DIV|P|A|IMG|BLOCKQUOTE)[^>]*\>", "", RegexOptions.Compiled)

            ' Return the converted text
            Return HTMLCode
        Catch ex As Exception
            ' On an exception the error is logged and the function returns Nothing.
            LogData(ex)
        End Try
    End Function

    Private Sub mnuCopyLastMessage_Click(sender As Object, e As EventArgs) Handles mnuCopyLastMessage.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim textNode As HtmlElement = ICHAT_DESIGN.GetLastMessageElement(Me, xArg)
            If (textNode Is Nothing) Then Return
            ' Markdown data on the first pre tag wins over InnerText. An empty result copies
            ' nothing and highlights nothing.
            Dim preTagDataMd As String = StringHelper.GetFirstPreTagDataMd(textNode)
            Dim txt As String = If([String].IsNullOrEmpty(preTagDataMd), textNode.InnerText, StringHelper.DataMdToPlainText(preTagDataMd))
            If ([String].IsNullOrEmpty(txt)) Then Return
            Clipboard.SetText(txt)
            SelectElemntText(textNode.DomElement)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuPrintSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrint.Click
        Try
            Dim viewedUnsend As String
            Dim mshtml As IHTMLTxtRange
            With webChat
                Dim xArg As ExtendsChatArgs = GetXArg()
                ' The whole chat body HTML for this key is fetched up front, but it is printed
                ' only when nothing is selected in the browser. With neither selection nor body,
                ' the browser's own print dialog opens.
                viewedUnsend = webChat.Document.InvokeScript("getbodychathtml", {xArg.Key})
                mshtml = .Document.DomDocument.selection.createRange()
                If Not mshtml.text Is Nothing Then
                    frmMain.PrintMessage(mshtml.htmlText)
                ElseIf Not viewedUnsend Is Nothing AndAlso Not viewedUnsend.Equals("") Then
                    frmMain.PrintMessage(viewedUnsend)
                Else
                    .ShowPrintDialog()
                    Return
                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    '-----------------------------------------------------------------------

    Private Sub UnCheckHistoryMenu()
        ' Clears the check on every period item in both the unsuffixed menu set and the
        ' "1"-suffixed set.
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

    Public Sub CloseChatBottomForms()
        Try
            ' Each entry is removed before its form is closed, so the next pass reads a fresh
            ' first key and the loop ends when the collection is empty. Errors are swallowed, and
            ' a failing Close leaves the remaining forms open.
            If ChatBottomForms IsNot Nothing Then
                Do While ChatBottomForms.Keys.Count > 0
                    Dim key As String = CType(ChatBottomForms.Keys(0), String)
                    Dim f As MessageNotification = CType(ChatBottomForms.Item(key), MessageNotification)
                    ChatBottomForms.Remove(key)
                    f.Close()
                Loop
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MoveScroll(xArg As ExtendsChatArgs)
        Try
            ' The script answers "n" when the view is not at the bottom, and the saved ScrollBot
            ' position is then restored. Any other answer, including Nothing (which CStr turns
            ' into an empty string), scrolls to the bottom.
            If CStr(webChat.Document.InvokeScript("checkscrollwindowatbottom", {xArg.Key})) = "n" Then
                SetScrollTopToXrg(xArg, xArg.ScrollBot)
            Else
                ScrollToBottom(xArg, False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


End Class
