' Wires the embedded Internet Explorer WebBrowser that shows the chat log to the form: mouse and
' selection events, a context menu, clipboard copy, printing, in-page find and a timed reminder
' label. The DOM handlers share the _doc, _sel and _rng fields, reading the current selection into
' them before they act on it. The double-click handler records time and position in
' _isDoubleClicked, _doubleClickTime and _mousePosition, and the next single click reads them to
' detect a triple click. Mousedown stores the clicked message in _activeElement, which the Copy
' menu later reads. The find routines keep the previous match index in txtSearchLog.Tag between
' calls.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Threading
Imports mshtml
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.Plugin
Imports OM.Control

Imports NHunspell
Imports OM.User
Imports OM.ChatCommands
Imports OM.RD
Imports OM.OMDB.DTO
Imports System.Web
Imports OM.Snip
Imports System.Timers
Imports System.Text.RegularExpressions.Regex
Imports Newtonsoft.Json


Partial Public Class frmViewLog
    Inherits frmBorder

#Region "Variables"

#End Region

#Region "Web ViewLog Events"

    Private Function WebViewLog_mousedoubleclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            ' Records when and where the double-click happened, so that Webviewlog_mouseclick can
            ' tell whether the next click lands at the same point within 600 ms.
            _isDoubleClicked = True
            _doubleClickTime = CDate(Now)
            _mousePosition = New Point(pEvtObj.clientX, pEvtObj.clientY)
            _doc = DirectCast(webViewLog.Document.DomDocument, IHTMLDocument2)
            _sel = _doc.selection
            _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)

            ' With no selected text, the range is first moved to the clicked point so that
            ' expanding to a word picks the word under the cursor. Otherwise the existing
            ' selection is widened to whole words.
            If _rng.text Is Nothing Then
                _rng.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
                _rng.expand("word")
                _rng.select()
            Else
                _rng.expand("word")
                _rng.select()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    Private Sub StopRemindNotificationTimer()
        ' Stops the timer, detaches Elapsed and drops the reference, so
        ' StartRemindNotificationTimer builds a fresh timer on its next call.
        If _rnotificationTimer IsNot Nothing Then
            _rnotificationTimer.Stop()
            _rnotificationTimer.Enabled = False
            RemoveHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
            _rnotificationTimer = Nothing
        End If
    End Sub

    Protected Sub StartRemindNotificationTimer()
        ' Starts at most one timer at a time. It fires after 5000 ms on a thread-pool thread, and
        ' its handler stops it, so the reminder label stays up for about five seconds.
        If _rnotificationTimer Is Nothing Then
            _rnotificationTimer = New System.Timers.Timer()
            _rnotificationTimer.Enabled = True
            _rnotificationTimer.Interval = 5000
            AddHandler _rnotificationTimer.Elapsed, AddressOf ThreadRemindNotificationTimerElapsed
        End If
    End Sub

    Private Sub lblnotifyRemind_Paint(sender As Object, e As PaintEventArgs) Handles lblnotifyRemind.Paint
        Try
            ' Custom drawing is done only while the Tag contains "Reminder". Setting both colours
            ' to Transparent keeps the label's own drawing invisible, so only the rounded box and
            ' the text drawn below show.
            If lblnotifyRemind.Tag.Contains("Reminder") Then
                lblnotifyRemind.BackColor = Color.Transparent
                lblnotifyRemind.ForeColor = Color.Transparent

                Dim stringRectangleBody As New RectangleF(6, 1, lblnotifyRemind.Width, lblnotifyRemind.Height)
                ' An alpha of 75 makes the rounded background a translucent light grey. The text
                ' brush is opaque mid-grey and is drawn 6 px in from the left edge.
                Dim bodybrush As New SolidBrush(Color.FromArgb(75, 215, 215, 215))
                Dim SolidBodyBrush As New SolidBrush(Color.FromArgb(255, 170, 170, 170))
                Dim stringFormatBody As New StringFormat()
                stringFormatBody.Alignment = StringAlignment.Near
                Dim drawFontBody As New Font(lblnotifyRemind.Font.Name, lblnotifyRemind.Font.Size, FontStyle.Regular)

                Using myPen As New Pen(Color.LightYellow, 1)
                    GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(lblnotifyRemind.ClientRectangle.X, lblnotifyRemind.ClientRectangle.Y, lblnotifyRemind.ClientRectangle.Width, lblnotifyRemind.ClientRectangle.Height), bodybrush, 10)
                    e.Graphics.DrawString(lblnotifyRemind.Text, lblnotifyRemind.Font, SolidBodyBrush, stringRectangleBody, stringFormatBody)
                End Using
                bodybrush.Dispose()
                SolidBodyBrush.Dispose()
                stringFormatBody.Dispose()
                drawFontBody.Dispose()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub NotificationReminderTimerElapsed()
        Try
            StopRemindNotificationTimer()
            ' Clearing the Tag also ends the custom drawing in lblnotifyRemind_Paint, because the
            ' Tag no longer contains "Reminder".
            lblnotifyRemind.Text = ""
            lblnotifyRemind.Tag = ""
            lblnotifyRemind.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the timer's worker thread. BeginInvoke moves the label changes onto the UI thread,
    ''' and the IsDisposed check avoids invoking on a form that has already closed.
    ''' </summary>
    Private Sub ThreadRemindNotificationTimerElapsed()
        Try
            If IsDisposed Then Return
            BeginInvoke(New MethodInvoker(Sub() NotificationReminderTimerElapsed()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function WebViewLog_onselectionchange(ByVal pEvtObj As IHTMLEventObj) As Boolean

        Try
            ' Auto-copy runs only when CHAT_AUTOCOPY is on. The selection is passed through
            ' FormatCopyMessage together with its HTML before it reaches the clipboard.
            If CHAT_AUTOCOPY Then
                _doc = DirectCast(webViewLog.Document.DomDocument, IHTMLDocument2)
                _sel = _doc.selection
                _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)
                Dim selectionText As String = String.Empty
                If _rng.text IsNot Nothing OrElse _rng.htmlText IsNot Nothing Then

                    If _rng.text IsNot Nothing Then selectionText = _rng.text.Trim

                    selectionText = ICHAT_DESIGN.FormatCopyMessage(_rng.htmlText, selectionText)

                End If
                If Not String.IsNullOrEmpty(selectionText) Then
                    ' The body title acts as a tooltip confirming the copy. TmrAutoCopy clears the
                    ' tooltip again on its first tick.
                    webViewLog.Document.Body.SetAttribute("title", "Copied the selected text")
                    TmrAutoCopy.Enabled = True
                    Clipboard.Clear()
                    Clipboard.SetText(Modcommon.TrimSpaces(selectionText), TextDataFormat.UnicodeText)
                End If
            End If


            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub TmrAutoCopy_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmrAutoCopy.Tick
        Try
            If Not webViewLog.IsDisposed Then
                webViewLog.Document.Body.SetAttribute("title", "")
            End If

            ' The timer disables itself, so each auto-copy shows the tooltip for a single
            ' interval.
            TmrAutoCopy.Enabled = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmViewLog_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' The advanced search is closed and the wheel redirection detached before both
            ' browsers are disposed, so no handler is left pointing at a disposed control. The
            ' three search flags are reset for the next use.
            RemoveHandlers()
            If Not _ads Is Nothing Then
                _ads.CloseAdvancedSearch()
            End If
            MouseWheelRedirector.Detach("VLog", webViewLog)
            MouseWheelRedirector.Detach("VLog3", WebFilterText)

            IsFileSearch = False
            IsAnnouncementSearch = False
            IsGroupChatSearch = False

            webViewLog.Dispose()
            WebFilterText.Dispose()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses an HTML fragment in a temporary WebBrowser and returns the DOM element of the first
    ''' div whose id is not empty, "greybk" or "whitebk". On any exception it returns Nothing.
    ''' </summary>
    Function GetIHtmlDocument(ByVal html As String) As IHTMLElement
        Try
            Dim al_webv As WebBrowser
            Dim descIID As Object
            al_webv = New WebBrowser
            al_webv.ScriptErrorsSuppressed = True
            al_webv.DocumentText = html
            al_webv.Document.OpenNew(True)
            al_webv.Document.Write(html)
            al_webv.Refresh()
            descIID = al_webv.Document.GetElementsByTagName("div")(0).GetAttribute("id")
            ' The first div is used unless its id is empty or one of the two background wrappers.
            ' In that case the loop takes the first div whose id is set and is neither wrapper.
            If descIID.ToString().Equals("") OrElse descIID.Equals("greybk") OrElse descIID.Equals("whitebk") Then
                For Each ele As HtmlElement In al_webv.Document.GetElementsByTagName("div")
                    'Here i am getting all divtags name(id) into the element variable
                    If ele.Id Is Nothing Then Continue For
                    If ele.Id.Equals("greybk") OrElse ele.Id.Equals("whitebk") Then Continue For
                    descIID = ele.Id
                    Exit For
                Next
            End If
            Return DirectCast(al_webv.Document.GetElementById(descIID.ToString()).DomElement, IHTMLElement)
        Catch ex As Exception
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Hides every message-specific menu item, so each right-click starts from a clean menu and
    ''' ShowViewLogCURDMenu can show only the items that fit the clicked message.
    ''' </summary>
    Private Sub ResetMenus()
        Try
            mnustarredmessage.Visible = False
            mnuSepForward.Visible = False
            mnuForward.Visible = False
            mnuQuoteSelection.Visible = False
            mnuReplyMessage.Visible = False
            mnuReactMessage.Visible = False
            mnuReplyPrivateMessage.Visible = False
            mnuOpenFileFolder.Visible = False
            mnuMoveFile.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Webviewlog_mousedown(ByVal pEvtObj As IHTMLEventObj)
        Try
            Dim messageID As String
            ResetMenus()

            ' When ShowViewLogCURDMenu returns False the handler stops and no menu appears.
            ' Otherwise _activeElement becomes the element with id "c_" plus the message ID, which
            ' CopyReceive later reads.
            If ICHAT_DESIGN.ShowViewLogCURDMenu(Me, pEvtObj, messageID) Then
                If Not String.IsNullOrEmpty(messageID) Then
                    _activeElement = webViewLog.Document.GetElementById(String.Format("c_{0}", messageID))
                End If
            Else
                Return
            End If

            ' Only the right button (2) opens the context menu, placed at the click point. On the
            ' central log tab the message ID is cleared, so Copy and its separator are hidden
            ' there.
            If pEvtObj.button = 2 Then
                If _isCentralLogTabSelected Then
                    messageID = String.Empty
                End If

                CheckFavoriteMessage(messageID)
                If Not String.IsNullOrEmpty(messageID) Then
                    mnuCopyViewLog.Visible = True
                    tsSepStar.Visible = True
                Else
                    mnuCopyViewLog.Visible = False
                    tsSepStar.Visible = False
                End If

                mnuViewLog1.Show(webViewLog, New Point(pEvtObj.clientX, pEvtObj.clientY))
            Else
                Return
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the star item between Star and Unstar, with the matching icon, depending on whether
    ''' the message is already stored as starred.
    ''' </summary>
    Sub CheckFavoriteMessage(ByVal messageID As String)
        Try
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                mnustarredmessage.Text = ChangeLanguageForText("Unstar this Message")
                mnustarredmessage.Image = My.Resources.grey_cross
            Else
                mnustarredmessage.Text = ChangeLanguageForText("Star this Message")
                mnustarredmessage.Image = My.Resources.stary
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SelectElemntText(ByVal pEvtObj As IHTMLEventObj)
        Try
            ' Takes the element that raised the DOM event. It returns early when there is none.
            Dim ele As IHTMLElement = pEvtObj.srcElement
            If ele Is Nothing Then
                Exit Sub
            End If

            SelectElemntText(ele)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a text range from the document selection, moves it onto the element's text and
    ''' selects it. Exceptions are silently ignored.
    ''' </summary>
    Private Sub SelectElemntText(ByVal element As IHTMLElement)
        Try
            Dim rng As IHTMLTxtRange = DirectCast(DirectCast(webViewLog.Document.DomDocument, IHTMLDocument2).selection.createRange(), IHTMLTxtRange)
            rng.moveToElementText(element)
            rng.select()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A click within 600 ms of a double-click, at the same client point, counts as a third click
    ''' and selects the whole element. The flag is cleared after every click, so only the first
    ''' click after a double-click is tested.
    ''' </summary>
    Private Function Webviewlog_mouseclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            If _isDoubleClicked Then
                Dim timeSpan As TimeSpan = Now - _doubleClickTime
                If timeSpan.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then

                    SelectElemntText(pEvtObj)
                End If
            End If
            ' Cleared on every click, so a triple click can only be detected on the first click
            ' after a double-click.
            _isDoubleClicked = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub mnuCopyReceive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopyViewLog.Click
        CopyReceive(webViewLog)
    End Sub

    ''' <summary>
    ''' With no text selected, copies the message under _activeElement. With a selection, copies the
    ''' formatted selection instead.
    ''' </summary>
    Private Sub CopyReceive(ByVal webb As WebBrowser)
        Try
            Dim findrowIndex As Boolean = False
            Dim className As String
            Dim outputString As String
            Dim element As HtmlElement

            _doc = DirectCast(webb.Document.DomDocument, IHTMLDocument2)
            _sel = _doc.selection
            _rng = DirectCast(_sel.createRange(), IHTMLTxtRange)
            ' Reset at the start so an emoji flag left by an earlier copy does not carry over.
            _isEmojiMessage = False

            If _rng.text Is Nothing Then

                If _activeElement Is Nothing Then Return

                className = _activeElement.GetAttribute("classname").ToLower()
                If className Is Nothing Then className = String.Empty

                className = className.Trim

                ' Only message bodies, file names, notification containers, or links two levels
                ' inside a msg_body count as copyable. Any other element copies nothing.
                If className.Contains("message") OrElse className = "msg_body" OrElse className = "filename" OrElse className.Contains("notify_container") OrElse (_activeElement.TagName.Equals("A") AndAlso _activeElement.Parent.Parent.GetAttribute("classname").ToLower() = "msg_body") Then
                    element = StringHelper.GetFirstPreTag(_activeElement)

                    ' Outside chat rooms, drive file links are converted into a link string.
                    ' element is cleared so that no element text gets selected afterwards.
                    If Not IsChatRoom AndAlso RegexHelper.IsDriveFileLink(_activeElement.InnerHtml) Then
                        outputString = HtmlHelper.GetAndConvertDriveFileToLink(_activeElement.InnerHtml)
                        element = Nothing
                    Else

                        Dim objMessageDtl As SelectMessageArg = GetSelectMessageDetails(True)

                        ' For a valid file message with content, the file itself goes to the
                        ' clipboard when CopyFileToClipboard succeeds, and the text copy is
                        ' skipped.
                        If objMessageDtl.IsValid AndAlso objMessageDtl.IsFile AndAlso Not String.IsNullOrEmpty(objMessageDtl.Content) AndAlso Actions.CopyFileToClipboard(webb, objMessageDtl.Content) Then
                            Exit Sub
                        End If

                        If Not element.InnerText Is Nothing Then
                            outputString = element.InnerText.Trim()
                        End If

                        ' For emoji messages the stored content replaces the element's inner text,
                        ' which may not hold the emoji itself.
                        If _isEmojiMessage Then
                            outputString = objMessageDtl.Content
                        End If
                    End If

                    If Not String.IsNullOrEmpty(outputString) Then

                        Clipboard.Clear()
                        If findrowIndex = False Then

                            Clipboard.SetText(outputString, TextDataFormat.UnicodeText)
                            If Not element Is Nothing Then
                                ' After copying, the copied text is also selected on screen, so
                                ' the user can see what went to the clipboard.
                                SelectElemntText(DirectCast(element.DomElement, IHTMLElement))
                            End If

                        Else
                            SelectElemntText(DirectCast(element.DomElement, IHTMLElement))
                            Clipboard.SetText(outputString, TextDataFormat.UnicodeText)

                        End If
                    End If

                End If
            Else
                ' FormatCopyMessage receives both the selected HTML and the trimmed plain text.
                ' Nothing is copied when it returns an empty string.
                Dim htmlLink As String = ICHAT_DESIGN.FormatCopyMessage(_rng.htmlText, _rng.text.Trim())
                If Not String.IsNullOrEmpty(htmlLink) Then

                    Clipboard.Clear()
                    Clipboard.SetText(htmlLink, TextDataFormat.UnicodeText)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSelectAllChat_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSelectAllViewLog.Click

        webViewLog.Document.ExecCommand("SelectAll", False, Nothing)
    End Sub

    Private Sub mnuPrintSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPrint.Click
        Try
            Dim rng As IHTMLTxtRange

            With webViewLog
                rng = DirectCast(DirectCast(.Document.DomDocument, IHTMLDocument2).selection.createRange(), IHTMLTxtRange)
                ' With no selection, the standard print dialog prints the whole log. Otherwise
                ' only the selected HTML goes to frmMain.PrintMessage.
                If rng.text Is Nothing Then
                    .ShowPrintDialog()
                Else
                    frmMain.PrintMessage(rng.htmlText)
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ClearLogWindow()
        Try
            ' Runs only when no document is loaded yet. A blank page is opened and written with an
            ' IE=edge meta tag so the browser uses its newest document mode, and the stylesheet is
            ' loaded before the body is emptied.
            If webViewLog.Document Is Nothing Then
                webViewLog.Navigate("about:blank")
                webViewLog.Document.OpenNew(True)
                webViewLog.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
                LoadStyleSheet(webViewLog)
                Try
                    _htmlDocument = TryCast(webViewLog.Document.DomDocument, IHTMLDocument2)
                    _htmlDocument.body.innerHTML = String.Empty
                Catch ex As Exception
                    LogData("ClearLogWindow", ex)
                End Try

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function FindNext(ByVal text As String) As Boolean
        Try
            Dim findIndex As Short = -1
            If Not String.IsNullOrEmpty(text) Then
                ' Calls the page's findit script with direction 1. A result of -1 means no match,
                ' which turns the search box text OrangeRed.
                Short.TryParse(webViewLog.Document.InvokeScript("findit", New String() {text, 1}).ToString(), findIndex)
            End If

            If findIndex = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                ' Colour (148, 148, 147) restores the normal grey after an OrangeRed no-match
                ' state.
                txtSearchLog.ForeColor = Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
                ' The first search seeds the Tag with findIndex - 1 so the step check below
                ' succeeds. Example: the Tag holds 3 and findit returns 4, so 3 + 1 = 4 and the
                ' result is True with the Tag set to 4. If findit returns 0 instead, the Tag is
                ' cleared and the result is False.
                If txtSearchLog.Tag Is Nothing Then
                    txtSearchLog.Tag = findIndex - 1
                End If

                Dim indexres As Short
                Short.TryParse(txtSearchLog.Tag, indexres)
                txtSearchLog.Tag = findIndex
                If indexres + 1 = findIndex Then
                    Return True
                Else
                    txtSearchLog.Tag = Nothing
                    Return False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    Private Function FindPrevious(ByVal text As String) As Boolean
        Try
            Dim findIndex As Short = -1
            If Not String.IsNullOrEmpty(text) Then
                ' Mirrors FindNext with direction 0. Success here means the new index is exactly
                ' one less than the stored one, for example 5 then 4.
                Short.TryParse(webViewLog.Document.InvokeScript("findit", New String() {text, 0}).ToString(), findIndex)
            End If

            If findIndex = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                txtSearchLog.ForeColor = Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
                If txtSearchLog.Tag Is Nothing Then
                    txtSearchLog.Tag = findIndex + 1
                End If

                Dim indexres As Short
                Short.TryParse(txtSearchLog.Tag, indexres)
                txtSearchLog.Tag = findIndex
                If indexres - 1 = findIndex Then
                    Return True
                Else
                    txtSearchLog.Tag = Nothing
                    Return False
                End If

            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the next occurance of the repective filter message
    ''' </summary>
    Private Function FindFilterNext(ByVal text As String, ByVal rowindex As Integer, Optional ByVal searchMessageID As String = "") As Boolean
        Try
            ' Existing highlights are removed before searching, so only the new match stays
            ' marked.
            webViewLog.Document.InvokeScript("unhighlight")
            Dim findIndex As Short = -1
            Dim findStr As String = "-1"

            If Not String.IsNullOrEmpty(text) Then
                If Not String.IsNullOrEmpty(searchMessageID) Then
                    ' Message element ids carry a "c_" prefix, so the ID is prefixed before findit
                    ' uses it to limit the search to that message.
                    searchMessageID = String.Format("c_{0}", searchMessageID)
                End If
                Dim findresult As Object = webViewLog.Document.InvokeScript("findit", New String() {text, 0, "", "", searchMessageID})
                ' A Nothing result from the script leaves findStr as "-1", which is treated as no
                ' match. Empty search text also returns False.
                If findresult IsNot Nothing Then
                    findStr = findresult.ToString()
                End If
                Short.TryParse(findStr, findIndex)
            Else
                webViewLog.Document.InvokeScript("unhighlight")
                Return False
            End If


            If findIndex = -1 Then
                Return False
            Else

                ' Uses the same txtSearchLog.Tag step check as FindNext: True only when the index
                ' is one more than the stored one.
                If txtSearchLog.Tag Is Nothing Then
                    txtSearchLog.Tag = findIndex - 1
                End If

                Dim indexres As Short
                Short.TryParse(txtSearchLog.Tag, indexres)

                txtSearchLog.Tag = findIndex
                If indexres + 1 = findIndex Then
                    Return True
                Else
                    txtSearchLog.Tag = Nothing
                    Return False
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub RemoveStarredMessage(ByVal messageID As String)
        Try
            ' Only removes messages that are starred. The stored record supplies the user ID and
            ' group chat key needed to delete it, then the hidestarredmessage script hides the
            ' message in the page.
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                Dim limitedStarredMessages As LimitedStarredMessages = StarredMessagesHelper.GetStarredMessage(messageID)
                StarredMessagesHelper.DeleteMessage(limitedStarredMessages.UserID, limitedStarredMessages.GroupchatKey, messageID, False, Nothing)
                webViewLog.Document.InvokeScript("hidestarredmessage", New String() {messageID})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
