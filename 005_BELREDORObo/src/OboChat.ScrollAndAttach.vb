' Drives the chat window's embedded browser view and its input area: scrolling, loading and
' notification markers, and finalizing streamed replies all go through page-script calls on
' webChat.Document. Most scroll calls name this chat's container as "cb_" plus Key, and single
' messages are looked up as elements with id "c_" plus the message ID. The same part handles
' copying messages to the clipboard, resizing the input box, slash-agent and @-mention
' suggestions, the stop button, and the attachment panel. The attachment path, _selFileDetails,
' the CurveItem controls in pnlItems and _streamMessageID are shared between these handlers. Most
' methods catch exceptions and pass them to LogData instead of letting them reach the caller.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports mshtml
Imports OM.Common
Imports OM.Client
Imports OM.User
Imports System.Text.RegularExpressions
Imports OM.Packet

Partial Public Class OboChat
    Inherits OM.Plugin.Details

#Region "Private Variables"

#End Region

#Region "Java Script Methods"
    ''' <summary>
    ''' Asks the page script to add the dots loading animation at the top of the chat, using the
    ''' image source the host resolves from the given name pairs; nothing is done once the form is
    ''' disposed.
    ''' </summary>
    Private Sub InsertTopLoadingImage()
        Try

            If Me.IsDisposed Then Exit Sub
            Dim loadimage As String = PLUGIN_HOST.GetEmbedImageToSourcePath("dots_loading", "dots_loading_g3", "dots_loading.gif", "dots_loading_g3.gif")
            Me.webChat.Document.InvokeScript("addloadimageinwebtab", New String() {loadimage})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps only the first message ID and date it is given: once _historyLatestMessageID is
    ''' non-empty, later calls are ignored. For example, calls with "A" and then "B" leave "A"
    ''' stored.
    ''' </summary>
    Private Sub SetHistoryLatestMessageIDs(messageID As String, dt As DateTime)
        Try
            If Not String.IsNullOrEmpty(_historyLatestMessageID) Then Exit Sub
            _historyLatestMessageID = messageID
            _historyLatestMessageDate = dt
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the body scroll offset, stores it in _scrollTop, and sets the tab scroll to 65 pixels
    ''' above it, plus xHeight. For example, scrollTop 500 and xHeight 20 give 500 - 65 - 0 + 20 =
    ''' 455.
    ''' </summary>
    Private Sub ScrollForSmoothLoad(Optional xHeight As Short = 0)
        Try
            Dim scrollTop As Integer = CInt(GetBodyScrollTop())
            _scrollTop = scrollTop
            Dim customDecrease As Short = 0
            SetTabScrollTop((_scrollTop - 65 - customDecrease) + xHeight)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' top travels inside a String array, so the Long is converted to its text form before the page
    ''' script receives it.
    ''' </summary>
    Private Sub SetTabScrollTop(top As Long)
        Try
            If Me.IsDisposed Then Exit Sub
            Dim tabKey As String = String.Format("cb_{0}", Me.Key)
            Me.webChat.Document.InvokeScript("setscrolltop", New String() {tabKey, top})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ScrollToBottom()
        Try
            Me.webChat.Document.InvokeScript("scrolltobottombody", New String() {String.Format("cb_{0}", Me.Key)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Scrolls to the message element "c_" plus the ID when it exists, and otherwise falls back to
    ''' the top of the chat; nothing happens when the browser is disposed.
    ''' </summary>
    Public Sub ScrollMessage(lastID As String)
        Try
            Dim messageID As String = lastID
            If Not IsWebBrowserDisposed() Then
                Dim messageElement As HtmlElement = Me.webChat.Document.GetElementById(String.Format("c_{0}", messageID))
                If messageElement IsNot Nothing Then
                    ScrollToElement(messageElement)
                Else
                    ScrollToTop()
                End If
            End If

        Catch ex As Exception
            LogData("ScrollMessage", ex)
        End Try
    End Sub
    Public Sub ScrollToTop()
        Try
            Me.webChat.Document.InvokeScript("scrolltotop", New String() {String.Format("cb_{0}", Me.Key)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Script is invoked only when the document has a body containing at least one element. The
    ''' element is passed by its Id, so it needs one, and Key is passed without the "cb_" prefix the
    ''' other scroll calls use.
    ''' </summary>
    Public Sub ScrollToElement(elem As HtmlElement, Optional increaseHeight As Short = 0)
        Try
            If Me.webChat.Document IsNot Nothing AndAlso _
                Me.webChat.Document.Body IsNot Nothing AndAlso _
                Me.webChat.Document.Body.All.Count > 0 Then
                Me.webChat.Document.InvokeScript("smoothscrolltoelement", New String() {elem.Id, Me.Key})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Closes and disposes the form first; the tab is closed afterwards, and only when _defaultView
    ''' is set.
    ''' </summary>
    Public Sub CloseForm()
        Try

            Close()
            Dispose(True)
            If _defaultView Then CloseTab()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The cursor and menu state are restored after the Try block, so they reset even when deleting
    ''' the logs or clearing the view fails; DoEvents lets pending UI messages run before that.
    ''' </summary>
    Private Sub mnuClearHistory_Click(sender As System.Object, e As System.EventArgs) Handles mnuClearHistory.Click
        Try
            Me.mnuClearHistory.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            DBHelper.DeleteOboLogs()
            ClearDatas()
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.Cursor = Cursors.Default
        Me.mnuClearHistory.Enabled = True
    End Sub
    Private Sub mnuCopyReceive_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopyReceive.Click
        Try
            CopyReceive()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Two paths. With no text selection, it copies the first pre tag under _activeElement:
    ''' "match-log" rows are formatted from their outer HTML, other rows use their trimmed inner
    ''' text, and the pre is also selected on screen. With a selection, the formatted selection is
    ''' written from a 50 ms timer tick instead.
    ''' </summary>
    Private Sub CopyReceive()
        Try
            Dim txtRange As IHTMLTxtRange = CType(Me.webChat.Document.DomDocument, IHTMLDocument2).selection.createRange()
            If txtRange.text Is Nothing Then
                If _activeElement Is Nothing Then Exit Sub
                Dim preElement As HtmlElement = HtmlHelper.GetFirstPreTag(_activeElement)
                If preElement Is Nothing Then Exit Sub
                Dim messageRow As String
                Dim classname As String = preElement.GetAttribute("className")
                If Not String.IsNullOrEmpty(classname) AndAlso classname.Contains("match-log") Then
                    messageRow = Actions.FormatMessageRow(preElement.OuterHtml)
                Else
                    messageRow = preElement.InnerText.Trim
                End If
                If Not String.IsNullOrEmpty(messageRow) Then
                    SelectElemntText(preElement.DomElement)
                    Clipboard.Clear()
                    messageRow = messageRow?.Trim
                    Clipboard.SetText(messageRow, TextDataFormat.UnicodeText)
                    ShowUserNotify("Message Copied")
                End If
            Else
                Dim msg As String = ICHAT_DESIGN.FormatCopyMessage(txtRange.htmlText, txtRange.text.Trim)
                If Not String.IsNullOrEmpty(msg) Then
                    Dim timer As New Timer With {.Interval = 50}
                    ' The timer stops itself on its first tick, so the clipboard write and notice
                    ' happen once, after the current key or menu handling has returned.
                    AddHandler timer.Tick, Sub(s, ev)
                                               If s IsNot Nothing Then CType(s, Timer).Stop()
                                               If Not String.IsNullOrEmpty(msg) Then
                                                   Clipboard.Clear()
                                                   Dim _text As String = msg
                                                   _text = _text.Trim
                                                   Clipboard.SetText(_text, TextDataFormat.UnicodeText)
                                               End If
                                               ShowUserNotify("Message Copied")
                                           End Sub
                    timer.Start()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Scans every element in the document, comparing the underlying DOM objects, so the cost grows
    ''' with document size; it returns Nothing when nothing matches or on error.
    ''' </summary>
    Private Function ConvertToHtmlElement(ByVal ihtmlElement As IHTMLElement) As HtmlElement
        Try
            For Each htmlElement As HtmlElement In Me.webChat.Document.All
                If htmlElement.DomElement.Equals(ihtmlElement) Then
                    Return htmlElement
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The text passes through ChangeLanguageForText before display, so callers pass source text
    ''' such as "Message Copied".
    ''' </summary>
    Public Sub ShowUserNotify(msg As String)
        Try
            Me.webChat.Document.InvokeScript("showjustnotify", New String() {ChangeLanguageForText(msg)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Measures the text wrapped at the box width, adds 10 pixels, and shows a vertical scroll bar
    ''' only when that exceeds the box height. The caret position is saved before the scroll bar
    ''' change and deselect, then restored, so typing continues at the same place.
    ''' </summary>
    Private Sub CheckLength()
        Try
            Dim requiredHeight As Integer = TextRenderer.MeasureText(txtSend.Text, txtSend.Font, New Size(txtSend.Width, Int32.MaxValue), TextFormatFlags.TextBoxControl Or TextFormatFlags.WordBreak).Height + 10
            If requiredHeight > txtSend.Height Then
                Dim pos As Integer = txtSend.SelectionStart
                txtSend.ScrollBars = ScrollBars.Vertical
                txtSend.DeselectAll()
                txtSend.SelectionStart = pos
            Else
                txtSend.ScrollBars = ScrollBars.None
            End If
            txtSend.ScrollToCaret()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' CheckLength is posted with BeginInvoke so it runs after this handler returns, while
    ''' suggestions update at once. Blank input resets the host's recent grid entry for this key.
    ''' </summary>
    Private Sub txtSend_TextChanged(sender As Object, e As EventArgs) Handles txtSend.TextChanged
        Try
            BeginInvoke(DirectCast(Sub()
                                       CheckLength()
                                       Return
                                   End Sub, MethodInvoker))
            UpdateAgentSuggest()
            If String.IsNullOrEmpty(txtSend.Text.Trim) AndAlso Not Me.Disposing AndAlso Not Me.IsDisposed Then PLUGIN_HOST.ChangeAIChatRecentGrid(Me.Key, "", False, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "WebBrowser"

    ''' <summary>
    ''' Ctrl+C inside the browser is routed to CopyReceive; Ctrl+Alt+C is left alone.
    ''' </summary>
    Private Sub webChat_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webChat.PreviewKeyDown
        Try
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.C
                        CopyReceive()
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Takes the current user's message class, with the "message " prefix removed, and walks divs
    ''' of that class from the last index down, loading the first one found into the input box. For
    ''' example, with a count of 5 it tries index 4 and then 3. It returns True even when nothing is
    ''' found and False only on an exception.
    ''' </summary>
    Private Function EditLastMessage() As Boolean
        Try
            Dim sender As String = OM.User.UserServices.GetCurrentUserDisplayName
            Dim messageClass As String = ICHAT_DESIGN.GetMessageCSS(sender).Replace("message ", "").Trim

            For i = GetClassNameDivCount(messageClass) - 1 To 0 Step -1
                Dim elem As HtmlElement = GetClassNameDivElementByIndex(messageClass, i)
                If elem Is Nothing Then Continue For
                Dim message As String = HtmlHelper.GetFirstPreTag(elem).InnerText.Trim
                txtSend.Text = String.Empty
                txtSend.AppendText(message)
                Exit For
            Next
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The script result is converted to Int16. On error, Nothing becomes 0, so the backward loop
    ''' in EditLastMessage does not run.
    ''' </summary>
    Private Function GetClassNameDivCount(ByVal className As String) As Int16
        Try
            Return Me.webChat.Document.InvokeScript("getclassnamedivcount", New String() {className})
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' indx is sent as text inside the String array; the script returns an element id, which is
    ''' then resolved with GetElementById.
    ''' </summary>
    Private Function GetClassNameDivElementByIndex(ByVal className As String, ByVal indx As Int16) As HtmlElement
        Try
            Dim idVal As String = Me.webChat.Document.InvokeScript("getclassnamediv", New String() {className, indx})
            If idVal Is Nothing Then Return Nothing
            Return Me.webChat.Document.GetElementById(idVal)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function
#Region "Stop Button"
    Private Sub lblStop_Click(sender As Object, e As EventArgs) Handles lblStop.Click
        Try
            StopAction()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends STOP_SEARCH with the current stream ID before ToggleStopButton clears
    ''' _streamMessageID; reversing the order would send an empty ID. It then hides the loading
    ''' marker and re-enables sending.
    ''' </summary>
    Private Sub StopAction()
        Try
            _chatProvider.SendMessage(CInt(OboCAD.STOP_SEARCH), "", "", "", "", _streamMessageID, Agent)
            Me.webChat.Document?.InvokeScript("hideloading")
            ToggleStopButton(False)
            ToggleCanSend(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The help label is shown opposite to the stop button only for Obo providers. Every call
    ''' clears _streamMessageID, whether the button is being shown or hidden.
    ''' </summary>
    Public Sub ToggleStopButton(ByVal val As Boolean)
        Try
            Me.lblStop.Visible = val
            If _chatProvider IsNot Nothing AndAlso _chatProvider.IsObo Then Me.lblHelp.Visible = Not val
            _streamMessageID = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Any exception during the lookup yields False.
    ''' </summary>
    Public Function CheckMessageExistsInWebbrowser(ByVal messageID As String) As Boolean
        Try
            If Me.webChat.Document.GetElementById(String.Format("c_{0}", messageID)) IsNot Nothing Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
#End Region
#Region "Attachment"
    Private Sub lblAttach_Click(sender As Object, e As EventArgs) Handles lblAttach.Click
        ShowAttachDialog()
    End Sub
    Private Sub lblHelp_Click(sender As Object, e As EventArgs) Handles lblHelp.Click
        SendHelpRequest()
    End Sub
    Private Sub btnRemoveFile_Click(sender As Object, e As EventArgs) Handles btnRemoveFile.Click
        ClearAttachment()
    End Sub
    ''' <summary>
    ''' Image types are detected by a lower-cased extension, and an unreadable image simply leaves
    ''' the preview empty. The old image is disposed only after the new one is assigned, so the
    ''' picture box never holds a disposed image. Any CurveItem entries are then removed, which also
    ''' clears _selFileDetails.
    ''' </summary>
    Public Sub AttachFile(filePath As String)
        Try
            _attachedFilePath = filePath
            Dim fileName As String = IO.Path.GetFileName(filePath)
            Dim ext As String = IO.Path.GetExtension(filePath).ToLower()

            ' Check if it's an image or we should show icon
            Dim isImage As Boolean = (ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".gif" OrElse ext = ".bmp" OrElse ext = ".webp")

            Me.lblFileName.Visible = True
            Me.picPreview.Visible = True
            Me.btnRemoveFile.Visible = True

            Me.lblFileName.Text = fileName

            Dim oldImage As Image = Me.picPreview.Image
            If isImage Then
                Try
                    Me.picPreview.Image = Image.FromFile(filePath)
                Catch
                    Me.picPreview.Image = Nothing
                End Try
            Else
                Me.picPreview.Image = Nothing
            End If
            If oldImage IsNot Nothing Then oldImage.Dispose()

            Me.pnlItems.Visible = True

            ' Clear other attachments
            ClearAllFiles()

            ' Clear LLM history - starting new file would create conflicting context
            ClearLLMHistory()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike most methods here, this one has no Try block, so exceptions propagate to the click
    ''' handler. It hides the whole pnlItems panel rather than its individual controls.
    ''' </summary>
    Private Sub ClearAttachment()
        _attachedFilePath = String.Empty
        Me.lblFileName.Text = String.Empty
        If Me.picPreview.Image IsNot Nothing Then
            Me.picPreview.Image.Dispose()
            Me.picPreview.Image = Nothing
        End If
        Me.pnlItems.Visible = False

        ' Clear LLM history when attachment removed
        ClearLLMHistory()
    End Sub

    ''' <summary>
    ''' Only a non-Obo provider that is an ApiChatProvider has its service history cleared; other
    ''' providers are untouched.
    ''' </summary>
    Private Sub ClearLLMHistory()
        Try
            If _chatProvider IsNot Nothing AndAlso Not _chatProvider.IsObo Then
                Dim apiProvider = TryCast(_chatProvider, ApiChatProvider)
                If apiProvider IsNot Nothing Then apiProvider.Service.ClearHistory()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowAttachDialog()
        Try
            Using fileDialog As New OpenFileDialog
                fileDialog.Title = "Attach File"
                'Format: "Description|*.ext1;*.ext2|Description2|*.ext3"
                fileDialog.Filter = "All Files (*.*)|*.*" & _
                                    "|Images (*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp)|*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp" & _
                                    "|Documents (*.txt;*.csv;*.json;*.xml;*.log;*.md)|*.txt;*.csv;*.json;*.xml;*.log;*.md"
                ' FilterIndex is 1-based, so 1 selects the "All Files" entry.
                fileDialog.FilterIndex = 1
                If fileDialog.ShowDialog(Me) = DialogResult.OK Then
                    Me.AttachFile(fileDialog.FileName)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces any existing CurveItem with a single new one docked left and hides the local file
    ''' name, preview and remove controls. _selFileDetails becomes "name||key" using the name as
    ''' given.
    ''' </summary>
    Public Sub AddFile(key As String, name As String, imgPath As String)
        Try
            ClearAllFiles()
            Me.lblFileName.Visible = False
            Me.picPreview.Visible = False
            Me.btnRemoveFile.Visible = False
            Dim curveItem As New CurveItem(key, name, imgPath)
            AddHandler curveItem.RemoveItem, AddressOf OnRemoveItem
            Me.pnlItems.Controls.Add(curveItem)
            Me.pnlItems.Visible = True
            Me.txtSend.Focus()
            Dim fname = IO.Path.GetFileName(name)
            Dim ext = IO.Path.GetExtension(name)
            Dim isimg As Boolean = String.IsNullOrEmpty(ext)
            curveItem.Dock = DockStyle.Left
            _selFileDetails = $"{name}||{key}"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Walks backwards so removing a control does not shift the indexes still to be visited. The
    ''' panel is hidden only when no controls of any kind remain, and _selFileDetails is cleared
    ''' even when no key matched.
    ''' </summary>
    Private Sub OnRemoveItem(key As String)
        Try
            For i = pnlItems.Controls.Count - 1 To 0 Step -1
                If TypeOf (pnlItems.Controls(i)) Is CurveItem AndAlso _
                CType(pnlItems.Controls(i), CurveItem).ItemKey = key Then
                    pnlItems.Controls.Remove(pnlItems.Controls(i))
                End If
            Next
            If pnlItems.Controls.Count = 0 Then pnlItems.Visible = False
            _selFileDetails = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The backward loop lets controls be removed during the walk; only CurveItem controls are
    ''' removed, and other panel controls stay.
    ''' </summary>
    Private Sub ClearAllFiles()
        Try
            For i = pnlItems.Controls.Count - 1 To 0 Step -1
                If TypeOf (pnlItems.Controls(i)) Is CurveItem Then
                    pnlItems.Controls.Remove(pnlItems.Controls(i))
                End If
            Next
            _selFileDetails = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "filename||key" for the first CurveItem in panel order, stripping directories from
    ''' the item name. For example, "C:\docs\a.txt" with key "k1" gives "a.txt||k1". It returns an
    ''' empty string when there is no item and Nothing after an exception.
    ''' </summary>
    Private Function GetSelectedFileDetails() As String
        Try
            Dim result As String = String.Empty
            If pnlItems.Controls.Count > 0 Then
                For i As Integer = 0 To pnlItems.Controls.Count - 1
                    Dim myControl As Control = pnlItems.Controls(i)
                    If TypeOf (myControl) Is CurveItem Then
                        Dim item As CurveItem = CType(myControl, CurveItem)
                        result = $"{IO.Path.GetFileName(item.ItemName)}||{item.ItemKey}"
                        Exit For
                    End If
                Next
            End If
            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Only carriage returns are removed; every other character passes through unchanged, and empty
    ''' or Nothing input yields an empty string.
    ''' </summary>
    Private Shared Function EscapeForJs(text As String) As String
        If String.IsNullOrEmpty(text) Then Return String.Empty
        Return text.Replace(vbCr, "")
    End Function
    ''' <summary>
    ''' Renders the accumulated _message as Markdown HTML and hands it to finalizestreammsg with
    ''' flag "1"; it does nothing when no text was streamed.
    ''' </summary>
    Private Sub FinalizeStreamWithMarkdown(messageID As String)
        Try
            If String.IsNullOrEmpty(_message) Then Return
            Dim html As String = EscapeForJs(FormatMarkdown(_message))
            Me.webChat.Document.InvokeScript("finalizestreammsg", New String() {Me.Key, messageID, html, "1"})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The token is the text between the leading "/" and the first space, tab or newline, and it
    ''' counts only while the caret is inside or at the end of that word. For example, "/summ text"
    ''' has endPos 5 and token "summ"; a caret at 7 returns False, and "/" alone gives an empty
    ''' token.
    ''' </summary>
    Private Function TryGetSlashToken(ByRef token As String) As Boolean
        token = String.Empty
        Dim text As String = Me.txtSend.Text
        If String.IsNullOrEmpty(text) Then Return False
        If Not text.StartsWith("/") Then Return False

        Dim endPos As Int32 = text.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr})
        Dim newEnd As Int32
        If endPos < 0 Then
            newEnd = text.Length
        Else
            newEnd = endPos
        End If
        If Me.txtSend.SelectionStart > newEnd Then Return False
        token = text.Substring(1, newEnd - 1)
        Return True
    End Function

    Private Function TryGetMentionToken(ByRef token As String, ByRef atIndex As Int32) As Boolean
        token = String.Empty
        atIndex = -1
        Dim text As String = Me.txtSend.Text
        If String.IsNullOrEmpty(text) Then Return False

        Dim caret As Int32 = Me.txtSend.SelectionStart
        If caret <= 0 OrElse caret > text.Length Then Return False

        Dim i As Int32
        For i = caret - 1 To 0 Step -1
            Dim c As Char = text(i)
            If c = "@"c Then
                If i = 0 OrElse Not Char.IsLetterOrDigit(text(i - 1)) Then
                    atIndex = i
                    token = text.Substring(i + 1, caret - (i + 1))
                    Return True
                Else
                    Return False
                End If
            End If
            If Char.IsWhiteSpace(c) Then Return False
        Next
        Return False
    End Function

    ''' <summary>
    ''' Slash-agent matches take priority (mode 1). If none match, @-mentions are tried (mode 2,
    ''' which also stores the "@" position for later replacement); otherwise the suggestion list is
    ''' hidden.
    ''' </summary>
    Private Sub UpdateAgentSuggest()
        Try
            If _suppressAgentSuggest Then Return

            Dim slashToken As String = Nothing
            If _agents IsNot Nothing AndAlso _agents.Count > 0 AndAlso TryGetSlashToken(slashToken) Then
                ' Uses a case-insensitive prefix match, so a bare "/" with an empty token lists
                ' every agent.
                Dim agentMatches = _agents.Where(Function(a) a.StartsWith(slashToken, StringComparison.OrdinalIgnoreCase)). _
                                        Select(Of SuggestItem)(Function(a) New SuggestItem(a, a, Nothing)). _
                                        ToList()
                If agentMatches.Count > 0 Then
                    _suggestMode = 1
                    ShowSuggest(agentMatches)
                    Return
                End If
            End If

            Dim mention As String = Nothing
            Dim mentionStart As Int32 = -1
            If TryGetMentionToken(mention, mentionStart) Then
                Dim userMatches = BuildMentionItems(mention)
                If userMatches.Count > 0 Then
                    _suggestMode = 2
                    _mentionStart = mentionStart
                    ShowSuggest(userMatches)
                    Return
                End If
            End If

            HideAgentSuggest()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
