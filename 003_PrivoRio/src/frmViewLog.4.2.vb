' Builds the chat-log window's view and search behaviour: it turns caller filters into a search
' keyword string, chooses the date range for the log, and switches the layout between the plain
' log view and the search-results view. Filter state such as UserKey, LogDays, SearchMsg and the
' Is*Search flags is stored by ShowSearchLog and read back by ShowLog, so ShowSearchLog must set
' them before it calls ShowLog. Two browser controls share the work: WebFilterText lists search
' hits, and webViewLog shows the full conversation. Both are driven through script calls and
' MSHTML. Most handlers log exceptions through Func.LogData instead of letting them reach the UI.
Imports System.ComponentModel
Imports System.Globalization
Imports mshtml
Imports OM
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.Common.Resources.My.Resources
Imports OM.Controller.ViewController
Imports OM.Controller.ViewController.ViewLogController
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.User

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Display "Load more" loader in view log search
    ''' </summary>
    ''' <param name="lastMessageId">Last loaded message id</param>
    Private Sub VisibleLoadMoreLoader(lastMessageId As String)
        ' The loader element id is the message id with a prefix, so message 42 gives
        ' "loadmore_42". DoEvents lets the browser paint the loader before the caller begins a
        ' long load.
        Dim id As String = $"loadmore_{lastMessageId}"
        WebFilterText.Document.InvokeScript("showloadmoreloader", New String() {id})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Hide/remove "Load more" loader from view log search
    ''' </summary>
    ''' <param name="lastMessageId">Last loaded message id</param>
    Private Sub HideLoadMoreLoader(lastMessageId As String)
        ' Uses the same "loadmore_" id scheme as VisibleLoadMoreLoader, so both must be called
        ' with the same message id to remove the loader that was shown.
        Dim id As String = $"loadmore_{lastMessageId}"
        WebFilterText.Document.InvokeScript("hideloadmoreloader", New String() {id})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Dates of 1900 act as "not given" sentinels for startDate and endDate. An empty key,
    ''' searchText or messageID means that part is skipped.
    ''' </summary>
    Public Sub ShowLogforUserChat(Optional key As String = "", Optional searchText As String = "", Optional isGroupChat As Boolean = False, Optional isStarredMessage As Boolean = False, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional messageID As String = "")
        Try
            ' Builds a keyword query such as "hello @(Sales Team) is:Starred days:(start/end)".
            ' AssignSearchKeyword then parses and runs it.
            Dim importSearch As New Text.StringBuilder
            Dim displayName As String
            If Not String.IsNullOrEmpty(searchText) Then
            importSearch.Append(searchText)
            End If
            If Not String.IsNullOrEmpty(key) Then
            ' A group key is resolved through the chat-room store and a person key through
            ' UserCollection. If neither lookup finds anything, displayName stays Nothing and no @
            ' term is added.
            If isGroupChat Then
                Dim grp As ChatRoom = Modcommon.OMDB.GetChatRoom(key)
                If grp IsNot Nothing Then
                    displayName = grp.GetRoomName
                End If
            Else
                Dim userdetails As LUser = UserCollection.GetUser(CInt(UserID(key)))
                If userdetails IsNot Nothing Then
                    displayName = userdetails.Name
                End If
            End If
            If Not String.IsNullOrEmpty(displayName) Then
                ' A name with a space is wrapped in parentheses so it stays one @ term. For
                ' example, "Sales Team" becomes "@(Sales Team)", while "Admin" stays "@Admin".
                If displayName.Split(" ").Count() > 1 Then
                    displayName = $"({displayName})"
                End If
                importSearch.AppendFormat(" @{0}", displayName)
            End If
            End If
            If isStarredMessage Then
                ' A starred search with no text is limited to the last 30 days. When text is
                ' present, no day limit is added.
                If String.IsNullOrEmpty(searchText) Then
                    importSearch.Append(" days:30")
                End If
                importSearch.AppendFormat(" is:{0}", "Starred")
            End If
            ' If only one date is given, it is copied to the other, so the range becomes that
            ' single day.
            If startDate.Year > 1900 OrElse endDate.Year > 1900 Then
                If startDate.Year = 1900 Then startDate = endDate
                If endDate.Year = 1900 Then endDate = startDate
                ' Forces a four-digit year whatever the culture's short pattern is. "M/d/yyyy"
                ' becomes "M/d/yy" and then "M/d/yyyy", and "dd/MM/yy" becomes "dd/MM/yyyy".
                ' Writing only the second Replace would have turned "yyyy" into "yyyyyyyy".
                Dim displayFormat As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.Replace("yyyy", "yy").Replace("yy", "yyyy")
                importSearch.AppendFormat(" days:({0}{2}{1})", startDate.ToString(displayFormat), endDate.ToString(displayFormat), Func.GetDateSeparator)
            End If
            AssignSearchKeyword(importSearch.ToString.Trim, False)
            ' The keyword search runs first, and only then is the given message scrolled into view
            ' in webViewLog. Message elements there carry the "c_" id prefix.
            If String.IsNullOrEmpty(messageID) Then Exit Sub
            webViewLog.Document.InvokeScript("scrolltoelement", New String() {$"c_{messageID}", "", "1", "", "", "0", "1"})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblPrintLog_Click(sender As Object, e As EventArgs) Handles lblPrintLog.Click
        PrintLog()
    End Sub

    Private Sub PrintLog()
        Try
            ' The log document's title is set to the product name before the footer is hidden.
            webViewLog.Document.Title = PRODUCT_NAME
            HideFooter()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Title Bar"

    Private Sub lblTitle_MouseDown(sender As Object, e As MouseEventArgs) Handles lblTitle.MouseDown
        ' Stores the cursor's offset from the form's corner, so MouseMove can keep that offset
        ' while the form follows the cursor.
        _drag = True
        _mousex = Windows.Forms.Cursor.Position.X - Left
        _mousey = Windows.Forms.Cursor.Position.Y - Top
    End Sub

    ''' <summary>
    ''' Leaving the label ends the drag, so the form does not jump when the mouse comes back with
    ''' the button already released.
    ''' </summary>
    Private Sub lblTitle_MouseLeave(sender As Object, e As EventArgs) Handles lblTitle.MouseLeave
        _drag = False
    End Sub

    Private Sub lblTitle_MouseMove(sender As Object, e As MouseEventArgs) Handles lblTitle.MouseMove
        If _drag Then
            Top = Windows.Forms.Cursor.Position.Y - _mousey
            Left = Windows.Forms.Cursor.Position.X - _mousex
        End If
    End Sub

    Private Sub lblTitle_MouseUp(sender As Object, e As MouseEventArgs) Handles lblTitle.MouseUp
        _drag = False
    End Sub

#End Region

    Private Sub ToggleLoadingLabel(val As Boolean)
        lblLoading.Visible = val
    End Sub

    Private Sub ShowLog()
        Try
            ' When chat-log saving is off, only a notice is shown and no log is loaded.
            If Not CHATLOG_SAVE Then
                _htmlDocument.body.innerHTML = GetStoredChatLogDisabledHtml()
                Exit Sub
            End If
            ToggleLoadingLabel(True)
            _roomkey = String.Empty
            _suid = 0
            ' A key containing "conference" is treated as a group room key. Any other key is
            ' converted to a numeric user id. An empty key leaves both as "all chats" defaults.
            If Not String.IsNullOrEmpty(UserKey) Then
                If UserKey.ToString().Contains("conference") Then
                    _roomkey = UserKey
                Else
                    _suid = CInt(UserID(UserKey))
                End If
            End If
            Cursor = Cursors.AppStarting

            ClearLogWindow()
            Dim fromdate, todate As Date

            Try
                ' The MSHTML document is fetched again after ClearLogWindow and its body emptied,
                ' so DisplayNoMessageHistory can later detect that nothing was rendered.
                _htmlDocument = TryCast(webViewLog.Document.DomDocument, IHTMLDocument2)
                _htmlDocument.body.innerHTML = String.Empty
            Catch ex As Exception
                Func.LogData("ShowLog", ex)
            End Try

            ' Each range ends today and includes both ends. "3" covers today and the two days
            ' before it. "30" and "90" go back whole calendar months rather than day counts. "all"
            ' and an empty LogDays load everything.
            Select Case LogDays.ToLower()
                Case "1"
                    ShowLogforDays(DateTime.Today, DateTime.Today, _suid, False, _roomkey, False, False, 0, "")

                Case "3"
                    ShowLogforDays(DateTime.Today.AddDays(-2), DateTime.Today, _suid, False, _roomkey, False, False, 0, "")

                Case "7"
                    ShowLogforDays(DateTime.Today.AddDays(-6), DateTime.Today, _suid, False, _roomkey, False, False, 0, "")

                Case "30"
                    ShowLogforDays(DateTime.Today.AddMonths(-1), DateTime.Today, _suid, False, _roomkey, False, False, 0, "")

                Case "90"
                    ShowLogforDays(DateTime.Today.AddMonths(-3), DateTime.Today, _suid, False, _roomkey, False, False, 0, "")

                Case "all", ""
                    ShowLogforAllDays(_suid, _roomkey, 0, "")

                Case Else
                    ' A value with parentheses is a custom range that StringHelper parses into
                    ' fromdate and todate.
                    If LogDays.Contains("(") AndAlso LogDays.Contains(")") Then
                        StringHelper.GetCustomDateRange(LogDays, fromdate, todate)
                        ShowLogforDays(fromdate, todate, _suid, False, _roomkey, False, False, 0, "")
                    Else
                        Dim cal As Integer
                        ' Any other value is read as a day count, minus one for today, with a
                        ' floor of one. "14" starts 13 days back. "2", "0" and text that does not
                        ' parse all start yesterday.
                        Integer.TryParse(LogDays, cal)
                        cal -= 1
                        If cal < 1 Then cal = 1
                        ShowLogforDays(DateTime.Today.AddDays(-cal), DateTime.Today, _suid, False, _roomkey, False, False, 0, "")
                    End If

            End Select

            Cursor = Cursors.Default
            ' The central log tab skips the "no history" fallback and leaves the loading label
            ' on until ShowCentralLogforDays shows the downloaded log.
            If _isCentralLogTabSelected Then Exit Sub
            DisplayNoMessageHistory()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ToggleLoadingLabel(False)
    End Sub

    Private Sub DisplayNoMessageHistory()
        Try
            ' The no-history text is written only when the body's innerHTML is Nothing, so a log
            ' that was already rendered is never replaced.
            If IsNothing(_htmlDocument.body.innerHTML) Then
                _htmlDocument.body.innerHTML = GetNoMessageHistory()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Truncate long text by adding ellipsis for all the reply message in search
    ''' </summary>
    Private Sub EllipsizeText()
        Try
            webViewLog.Document.InvokeScript("ellipsizetext", New String() {"reply_message"})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SearchDisplayNoMessageHistory()
        Try
            ' The search-results browser gets the same empty check. When it has no hits, the side
            ' message panel is closed as well.
            If IsNothing(WebFilterText.Document.Body.InnerHtml) Then
                WebFilterText.Document.Body.InnerHtml = GetNoMessageHistory()
                ToggltOpenMessagePanel(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for when the server returns no log. It clears every loading indicator and shows
    ''' the empty-history text in the main view, and in the results view too when a search keyword
    ''' is present.
    ''' </summary>
    Public Sub ServerNoLogResponse()
        Try

            DisplayNoMessageHistory()
            If IsSearchTextAvailable() Then SearchDisplayNoMessageHistory()
            ToggleLoadingLabel(False)
            webViewLog.Document.InvokeScript("hideallprevmsgloader")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores every filter in the form's state first, because ShowLog and later paging read those
    ''' fields and not these parameters.
    ''' </summary>
    Private Sub ShowSearchLog(from As String, days As String, isFile As Boolean, isAnnouncement As Boolean, searchText As String, isGroupChat As Boolean, messageType As String, isStar As Boolean, Optional isOnlyWordExcelPDF As Boolean = False, Optional isOnlyImage As Boolean = False, Optional isOnlyLink As Boolean = False, Optional isOnlyVideo As Boolean = False, Optional isPoll As Boolean = False, Optional isOnlyOthers As Boolean = False, Optional displayName As String = "")
        Try
            IsImagesOnly = isOnlyImage
            IsWordExcelPDFOnly = isOnlyWordExcelPDF
            IsOthersOnly = isOnlyOthers
            IsLinkOnly = isOnlyLink
            IsVideoOnly = isOnlyVideo

            UserKey = from
            LogDays = days
            SearchMsg = searchText
            IsFileSearch = isFile
            IsAnnouncementSearch = isAnnouncement
            IsGroupChatSearch = isGroupChat
            MsgType = messageType
            IsStarSearch = isStar
            IsPollOnly = isPoll
            _displayName = displayName
            ' When search text is present, the layout switches to Panel2 (results list plus
            ' opened-message panel). Otherwise Panel1 shows the plain log. lblLoading is moved
            ' into whichever panel becomes visible so it stays on screen.
            If Not SearchMsg.Equals("") Then
                Panel2.Controls.Add(lblLoading)
                Panel1.Visible = False
                Panel2.Visible = True
                ToggltOpenMessagePanel(True)
                Panel2.Dock = DockStyle.Fill
                ClearwebFilterText()

            Else
                Panel1.Controls.Add(lblLoading)
                Panel1.Visible = True
                Panel2.Visible = False
                Panel1.Dock = DockStyle.Fill
                ToggltOpenMessagePanel(False)

            End If
            lblLoading.BringToFront()
            ShowLog()
            ' Runs after ShowLog so the first search hit is opened once the results have loaded.
            ' It does nothing when there is no search text.
            OpenFirstMessage()
        Catch ex As Exception
            Func.LogData(ex)

        End Try

    End Sub


    Private Sub OpenFirstMessage()
        Try
            If Not String.IsNullOrEmpty(SearchMsg) Then
                WebFilterText.Document.InvokeScript("openfirstmessage")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Private Sub lblDeleteLog_Click(sender As Object, e As EventArgs) Handles lblDeleteLog.Click
        DeleteLog()
    End Sub

    Private Sub DeleteLog()
        Try
            Dim clr As New frmClearHistory
            ' Centres the dialog over this form. With X=100, Width=800 and a dialog width of 400,
            ' Left = 100 + 400 - 200 = 300.
            clr.Left = (Location.X + (Width / 2)) - (clr.Width / 2)
            clr.Top = (Location.Y + (Height / 2)) - (clr.Height / 2)
            clr.Show()
            clr.BringToFront()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_GotFocus(sender As Object, e As EventArgs) Handles txtSearchLog.GotFocus

        ' "Search" is the box's placeholder. It is cleared on focus, and the close button is
        ' shown.
        If txtSearchLog.Text = "Search" Then
            txtSearchLog.Text = String.Empty
            lblCloseSearch.Visible = True
        End If
    End Sub

    Private Sub txtSearchLog_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchLog.KeyDown

        ' Enter keeps stepping in the last direction used, which _nextfind tracks. When no match
        ' remains that way but one exists the other way, it steps that way and flips _nextfind, so
        ' later Enters move in reverse.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            If _nextfind Then
                If Not FindNext(txtSearchLog.Text) Then
                    If FindPrevious(txtSearchLog.Text) Then
                        FindPrevious(txtSearchLog.Text)
                        _nextfind = False
                    End If
                End If
            Else
                If Not FindPrevious(txtSearchLog.Text) Then
                    If FindNext(txtSearchLog.Text) Then
                        FindNext(txtSearchLog.Text)
                        _nextfind = True
                    End If
                End If
            End If
        ElseIf e.KeyCode = Keys.Down Then
            FindNext(txtSearchLog.Text)
        ElseIf e.KeyCode = Keys.Up Then
            FindPrevious(txtSearchLog.Text)
        ElseIf e.KeyCode = Keys.Escape Then
            CloseSearchPanel()
            e.SuppressKeyPress = True
        End If
    End Sub


    Private Sub lblSearchUp_Click(sender As Object, e As EventArgs) Handles lblSearchUp.Click
        FindPrevious(txtSearchLog.Text)
    End Sub

    Private Sub lblSearchDown_Click(sender As Object, e As EventArgs) Handles lblSearchDown.Click
        FindNext(txtSearchLog.Text)
    End Sub


    Private Sub pnlSearch_Paint(sender As Object, e As PaintEventArgs) Handles pnlSearch.Paint
        Using borderPen As New Pen(ColorTranslator.FromHtml("#e0e0e0"))
            ' Width and height are reduced by one so the right and bottom border lines fall inside
            ' the client area and are not clipped.
            Dim rec As New Rectangle(pnlSearch.ClientRectangle.X, pnlSearch.ClientRectangle.Y, pnlSearch.ClientRectangle.Width - 1, pnlSearch.ClientRectangle.Height - 1)
            e.Graphics.DrawRectangle(borderPen, rec)
        End Using
    End Sub

    Private Sub pnlEdge_Paint(sender As Object, e As PaintEventArgs) Handles pnlEdge.Paint
        Using borderPen As New Pen(ColorTranslator.FromHtml("#aacbe8"))
            e.Graphics.DrawLine(borderPen, 0, 0, pnlEdge.Width, 0)
        End Using
    End Sub


    Private Sub webViewLog_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webViewLog.PreviewKeyDown
        Try
            ' Alt+A opens advanced search only while lblarrow shows an image. Clearing the image
            ' means a repeated Alt+A does nothing until the image is set again.
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        If lblarrow.Image Is Nothing Then
                            Exit Sub
                        End If
                        lblarrow.Image = Nothing
                        ShowAdvancedSearch()
                End Select
            End If

            ' Ctrl shortcuts end the handler with Exit Sub, so Ctrl+Escape never reaches the
            ' close-form branch below.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        webViewLog.Document.ExecCommand("SelectAll", False, Nothing)

                    Case Keys.K
                        txtFilterSearch.Focus()

                    Case Keys.P
                        PrintLog()


                    Case Keys.H
                        DeleteLog()

                    Case Keys.L
                        mnuGallery.Show(lblGallery, New Point(0, 30))

                    Case Keys.C
                        CopyReceive(webViewLog)

                    Case Keys.V
                        webViewLog.Document.ExecCommand("paste", False, Nothing)

                    Case Keys.F
                        pnlBottom.Visible = True
                        lblCloseSearch.Visible = True
                        txtSearchLog.Text = String.Empty
                        txtSearchLog.Focus()
                End Select
                Exit Sub
            End If
            If e.KeyCode = Keys.Escape Then
                e.IsInputKey = False
                CloseForm()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub txtSearchLog_TextChanged(sender As Object, e As EventArgs) Handles txtSearchLog.TextChanged
        ' The hit count is cleared only when the text no longer equals stext, so a count for the
        ' current term stays visible.
        If Not stext.Equals(txtSearchLog.Text) Then lblSearchCount.Text = String.Empty
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        CloseSearchPanel()
    End Sub

    ''' <summary>
    ''' Close the rich search field and remove the highlighted search message
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try
            txtSearchLog.Text = String.Empty
            pnlBottom.Visible = False
            lblCloseSearch.Visible = False
            ' Also removes the find highlighting from the log document, so no stale matches remain
            ' after the panel closes.
            webViewLog.Document.InvokeScript("unhighlight")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetNoMessageHistory() As String
        Return ChangeLanguageForText("There is no message history to display")
    End Function

    Private Function GetStoredChatLogDisabledHtml() As String
        Dim noMessageText As String
        ' Returns markup only while log saving is disabled and an empty string otherwise, so a
        ' caller can assign the result without checking first.
        If Not CHATLOG_SAVE Then
            noMessageText = $"<div class='user-notification'><div class='radius_box'>{ChangeLanguageForText("Store chat logs is disabled. Please enable it !!!")}</div></div>"
        Else
            noMessageText = String.Empty
        End If
        Return noMessageText
    End Function

    Private Function IsSearchByText() As Boolean

        ' Differs from IsSearchTextAvailable only by also requiring that a search has been applied
        ' (SearchMsg is not empty). The box text must be non-blank and not the localized
        ' "Keyword..." placeholder.
        Return Not String.IsNullOrEmpty(txtFilterSearch.TBox.Text.Trim()) AndAlso Not txtFilterSearch.TBox.Text.Equals(ChangeLanguageForText("Keyword...")) AndAlso Not SearchMsg.Equals("")

    End Function
    Private Function IsSearchTextAvailable() As Boolean
        Return (Not String.IsNullOrEmpty(txtFilterSearch.TBox.Text.Trim()) AndAlso Not txtFilterSearch.TBox.Text.Equals(ChangeLanguageForText("Keyword...")))

    End Function
    Private Sub cboFilterType_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' An index of -1 means there is no item to draw. Each item is drawn as the image at the
        ' same index in FilterImageList.
        If e.Index <> -1 Then
            e.Graphics.DrawImage(FilterImageList.Images(e.Index), e.Bounds.Left, e.Bounds.Top)
        End If
    End Sub

    Private Sub cboFilterType_MeasureItem(sender As Object, e As MeasureItemEventArgs)
        e.ItemHeight = FilterImageList.ImageSize.Height
        e.ItemWidth = FilterImageList.ImageSize.Width
    End Sub
    Private Sub frmViewLog_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try

            ' Invalidate repaints the whole form after a resize so the custom border is redrawn.
            Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Public search entry point. When no user has the given display name, UserKey keeps its
    ''' previous value. The empty days value makes ShowLog load all days.
    ''' </summary>
    Public Sub ShowLog(displayName As String, searchText As String)
        SearchMsg = searchText
        txtFilterSearch.TBox.Text = searchText
        If String.IsNullOrEmpty(displayName) Then
            UserKey = String.Empty
        Else
            Dim userList As List(Of UserInfo) = UserServices.GetUserList()
            If userList IsNot Nothing Then
                Dim user As UserInfo = userList.Where(Function(u) u.GetDisplayName = displayName).Select(Function(u) u).FirstOrDefault()
                If user IsNot Nothing Then UserKey = user.Key
            End If
        End If
        ShowSearchLog(UserKey, "", False, False, searchText, False, "", False, False, False, False, False, False, False, "")
    End Sub

    Private Sub ToggltOpenMessagePanel(val As Boolean)
        ' true places webViewLog beside the results list in Panelw and narrows the list to 300
        ' pixels. false returns webViewLog and the reminder label to Panel1. Panelw is cleared
        ' first so these controls are only added to one panel at a time.
        spl.Visible = val
        Panelw.Visible = val
        If val Then
            Panel1.Controls.Remove(lblnotifyRemind)
            Panelw.Controls.Clear()
            Panelw.Controls.Add(lblnotifyRemind)
            Panelw.Controls.Add(webViewLog)
            WebFilterText.Width = 300
        Else
            Panelw.Controls.Clear()
            Panelw.Controls.Remove(lblnotifyRemind)
            Panel1.Controls.Add(lblnotifyRemind)
            Panel1.Controls.Add(webViewLog)
        End If
    End Sub

    Public Sub OpenMessage(msgid As String)
        Try
            ' Reads the date, sender id and row index from the first div whose classname is
            ' "userphoto" inside the clicked hit. If no such div exists, userid stays Nothing and
            ' the method returns before the layout changes.
            Dim objdiv As HtmlElement = WebFilterText.Document.GetElementById(msgid)
            Dim userdisplaydate As String
            Dim userid As String
            For Each o As HtmlElement In objdiv.GetElementsByTagName("div")
                If o.GetAttribute("classname") = "userphoto" Then
                    userdisplaydate = o.GetAttribute("dt")
                    userid = o.GetAttribute("uid")
                    _rowindex = CInt(o.GetAttribute("rowid"))
                    Exit For
                End If

            Next
            If userid Is Nothing Then
                Exit Sub
            End If
            _svalue = msgid
            ToggltOpenMessagePanel(True)

            ' Loads only the day the message was sent, for either the room or the user, and passes
            ' msgid so that message can be located. Reply texts are then shortened by
            ' EllipsizeText.
            If Not String.IsNullOrEmpty(userid) Then
                If userid.ToString().Contains("conference") Then
                    _roomkey = userid
                    ShowLogforSearchDays(ToDateTime(userdisplaydate), ToDateTime(userdisplaydate), 0, _roomkey, msgid)
                Else
                    _suid = CInt(userid)
                    ShowLogforSearchDays(ToDateTime(userdisplaydate), ToDateTime(userdisplaydate), _suid, "", msgid)
                End If
            End If
            EllipsizeText()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SearchFilter()
        Try
            ' An empty or placeholder keyword resets every filter to its default (today only, no
            ' user, no type) and reloads the plain log. Otherwise the typed text is parsed as a
            ' keyword query.
            If Not IsSearchTextAvailable() Then
                UnCheckGalleryMenu(False)
                SearchMsg = String.Empty
                LogDays = "1"
                IsFileSearch = False
                IsGroupChatSearch = False
                IsStarSearch = False
                IsPollOnly = False
                UserKey = String.Empty
                IsAnnouncementSearch = False
                MsgType = String.Empty
                ShowSearchLog(UserKey, LogDays, IsFileSearch, IsAnnouncementSearch, SearchMsg, IsGroupChatSearch, MsgType, IsStarSearch, False, False, False, False, IsPollOnly, False, "")
                Exit Sub
            End If
            AssignSearchKeyword(txtFilterSearch.TBox.Text, False)
            FocusSearchBox()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub txtFilterSearch_KeyDown(sender As Object, e As KeyEventArgs)
        Try
            If e.KeyCode = Keys.Enter Then
                ' Enter is ignored while the user-suggestion dropdown is open, so choosing a
                ' suggestion does not start a search.
                If Not cboSearchUser.Visible Then SearchFilter()
            End If
            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                ProcessEscKey()
            End If

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        If lblarrow.Image Is Nothing Then
                            Exit Sub
                        End If
                        lblarrow.Image = Nothing
                        ShowAdvancedSearch()
                End Select
            End If

            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    ' Ctrl+K normally moves focus to this box, so here it is swallowed.
                    Case Keys.K
                        Exit Sub

                    Case Keys.P
                        PrintLog()


                    Case Keys.H
                        DeleteLog()

                    Case Keys.L
                        mnuGallery.Show(lblGallery, New Point(0, 30))

                End Select
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub FocusSearchBox()
        Try
            ' Puts the caret at the end with no selection, so typing continues the query rather
            ' than replacing it.
            txtFilterSearch.TBox.SelectionStart = txtFilterSearch.TBox.Text.Length
            txtFilterSearch.TBox.SelectionLength = 0
            txtFilterSearch.TBox.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowAdvancedSearch()
        Try

            ' Acts as a toggle. A new advanced-search panel is created when there is none, when it
            ' is hidden, or when the keyword box is empty or holds "Keyword...". Otherwise the
            ' open panel is closed. Text-change handling on cboSearchUser is paused before the
            ' panel is created.
            If _ads Is Nothing OrElse Not _ads.Visible OrElse txtFilterSearch.TBox.Text.Trim().Equals("") OrElse txtFilterSearch.TBox.Text.Trim().Equals("Keyword...") Then
                cboSearchUser.IsPauseTextChange = True
                _ads = New Advanced_Search(Me)
                _ads.Size = New Point(pnlTop3.Width, _ads.Height)
                _ads.Show()
                _ads.BringToFront()

            Else
                _ads.CloseAdvancedSearch()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
End Class
