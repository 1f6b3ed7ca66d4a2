' Builds the chat-log viewer's query text and fills its browser views with log content or
' empty-state placeholders, and handles the form's title-bar dragging, in-page find box, shortcuts
' and panel layout. ShowSearchLog copies its filter arguments into form state (UserKey, LogDays,
' SearchMsg, _displayName and the media flags) and arranges the panels. It then calls ShowLog,
' which turns LogDays into a date range and hands off to ShowLogforDays or ShowLogforAllDays. The
' empty-state text is assembled by GetNoMessageDetail from that same state, so that state must be
' set before any placeholder is built. Most methods catch exceptions and pass them to Func.LogData
' instead of letting them reach the caller.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.User
Imports BELREDOR.RDPro
Imports System.Text
Imports System.Web


Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Composes a query string and passes it to AssignSearchKeyword. For example, searchText
    ''' "hello", a group key whose room name is "Sales Team", isStarredMessage True and no dates
    ''' give "hello @(Sales Team) is:Starred". The days:30 part is left out there because searchText
    ''' is not empty. A year of 1900 in either date means that date was not supplied.
    ''' </summary>
    Sub ShowLogforUserChat(Optional key As String = "", Optional searchText As String = "", Optional isGroupChat As Boolean = False, Optional isStarredMessage As Boolean = False, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#, Optional messageID As String = "")
        ' Stays Nothing when key is empty or the room or user lookup finds nothing, and then the
        ' @name part is skipped.
        Dim displayName As String
        Try
            Dim stringBuilder As StringBuilder = New StringBuilder

            If Not String.IsNullOrEmpty(searchText) Then
                stringBuilder.Append(searchText)
            End If

            If Not String.IsNullOrEmpty(key) Then
                If isGroupChat Then
                    Dim room As OM.OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(key)
                    If room IsNot Nothing Then displayName = room.GetRoomName
                Else
                    Dim user As LUser = UserCollection.GetUser(Modcommon.UserID(key))
                    If user IsNot Nothing Then displayName = user.Name
                End If

                If Not String.IsNullOrEmpty(displayName) Then
                    ' A name with a space is wrapped in parentheses, so "Ann Lee" becomes "@(Ann
                    ' Lee)". A single-word name stays bare.
                    If displayName.Split(" "c).Count > 1 Then displayName = String.Format("({0})", displayName)
                    stringBuilder.AppendFormat(" @{0}", displayName)
                End If
            End If

            If isStarredMessage Then
                ' " days:30" is added only when there is no search text, before the starred
                ' marker.
                If String.IsNullOrEmpty(searchText) Then stringBuilder.AppendFormat(" days:30")
                stringBuilder.AppendFormat(" is:{0}", "Starred")
            End If

            ' A range is added if at least one date is set. When only one is set, it is copied
            ' into the other, which gives a single-day range.
            If startDate.Year > 1900 OrElse endDate.Year > 1900 Then
                If startDate.Year = 1900 Then startDate = endDate
                If endDate.Year = 1900 Then endDate = startDate
                ' The two replacements force a four-digit year whatever the culture pattern uses.
                ' "M/d/yy" becomes "M/d/yyyy". "dd.MM.yyyy" goes to "dd.MM.yy" and then back to
                ' "dd.MM.yyyy".
                Dim dateFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.Replace("yyyy", "yy").Replace("yy", "yyyy")
                stringBuilder.AppendFormat(" days:({0}{2}{1})", startDate.ToString(dateFormat), endDate.ToString(dateFormat), Func.GetDateSeparator())
            End If

            ' Trim removes the leading space left when searchText was empty, for example " @Ann"
            ' becomes "@Ann".
            AssignSearchKeyword(stringBuilder.ToString.Trim, False)

            If Not String.IsNullOrEmpty(messageID) Then
                ' The target element id is "c_" followed by messageID. The other arguments are
                ' passed to the page script as fixed values.
                webViewLog.Document.InvokeScript("scrolltoelement", New String() {String.Format("c_{0}", messageID), "", "1", "", "", "0", "1"})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblPrintLog_Click(sender As Object, e As EventArgs) Handles lblPrintLog.Click
        PrintLog()
    End Sub

    ''' <summary>
    ''' Sets the browser document title to the product name and then calls HideFooter.
    ''' </summary>
    Private Sub PrintLog()
        Try
            webViewLog.Document.Title = PRODUCT_NAME
            HideFooter()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the cursor's offset from the form's top-left corner so the grip point stays under
    ''' the pointer. With the cursor at X 500 and Left 300, _mousex is 200, and moving the cursor to
    ''' 600 later sets Left to 400.
    ''' </summary>
    Private Sub lblTitle_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseDown
        _drag = True
        _mousex = Cursor.Position.X - Left
        _mousey = Cursor.Position.Y - Top
    End Sub

    ''' <summary>
    ''' Leaving the label ends the drag, so the form stops following once the pointer slips off the
    ''' title.
    ''' </summary>
    Private Sub lblTitle_MouseLeave(sender As Object, e As EventArgs) Handles lblTitle.MouseLeave
        _drag = False
    End Sub

    Private Sub lblTitle_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseMove
        If _drag Then
            Top = Cursor.Position.Y - _mousey
            Left = Cursor.Position.X - _mousex
        End If
    End Sub

    Private Sub lblTitle_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseUp
        _drag = False
    End Sub

    ''' <summary>
    ''' When no pill control exists, the plain label is shown or hidden. Otherwise the pill takes
    ''' the label's text and is positioned against the label's current parent before it is made
    ''' visible.
    ''' </summary>
    Private Sub ToggleLoadingLabel(ByVal val As Boolean)
        Try
            If _loadingPill Is Nothing Then
                lblLoading.Visible = val
                Exit Sub
            End If

            If val Then
                _loadingPill.Text = lblLoading.Text
                MoveLoadingPill(lblLoading.Parent)
            End If

            _loadingPill.Visible = val
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowLog()
        Dim fromDate As DateTime
        Dim toDate As DateTime
        Try
            ' When log storage is off, the notice replaces the body and the method returns before
            ' the loading indicator is ever shown.
            If Not CHATLOG_SAVE Then
                _htmlDocument.body.innerHTML = GetStoredChatLogDisabledHtml()
                Exit Sub
            End If
            ToggleLoadingLabel(True)
            ' Resets the room key and user id on each call so a previous selection does not carry
            ' over.
            _roomkey = String.Empty
            _suid = 0

            If Not String.IsNullOrEmpty(UserKey) Then
                ' A key containing "conference" is treated as a room key. Any other non-empty key
                ' is converted to a numeric user id.
                If UserKey.ToString.Contains("conference") Then
                    _roomkey = UserKey
                Else
                    _suid = Modcommon.UserID(UserKey)
                End If
            End If
            Cursor = Cursors.AppStarting
            ClearLogWindow()
            Try
                ' Rebinds _htmlDocument to the browser's current DOM. A failure here is logged in
                ' the inner Catch so loading still continues.
                _htmlDocument = TryCast(webViewLog.Document.DomDocument, mshtml.IHTMLDocument2)
                _htmlDocument.body.innerHTML = String.Empty
            Catch ex As Exception
                Func.LogData("ShowLog", ex)
            End Try

            ' Ranges are inclusive of today. "3" starts two days back, giving three calendar days,
            ' while "30" and "90" go back whole calendar months rather than day counts.
            Select Case LogDays.ToLower()
                Case "1"
                    ShowLogforDays(Date.Today, Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "3"
                    ShowLogforDays(Date.Today.AddDays(-2), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "7"
                    ShowLogforDays(Date.Today.AddDays(-6), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "30"
                    ShowLogforDays(Date.Today.AddMonths(-1), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "90"
                    ShowLogforDays(Date.Today.AddMonths(-3), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "all", ""
                    ShowLogforAllDays(_suid, _roomkey, 0, "")
                Case Else
                    ' A value with both parentheses is a custom range that StringHelper parses
                    ' into fromDate and toDate.
                    If LogDays.Contains("(") AndAlso LogDays.Contains(")") Then
                        StringHelper.GetCustomDateRange(LogDays, fromDate, toDate)
                        ShowLogforDays(fromDate, toDate, _suid, False, _roomkey, False, False, 0, "")
                    Else
                        ' A plain number N covers N days ending today, so "14" gives today minus
                        ' 13 through today. Text that fails to parse leaves 0, which becomes -1
                        ' and is clamped to 1, so it covers yesterday and today.
                        Dim val As Integer
                        Integer.TryParse(LogDays, val)
                        val -= 1
                        If val < 1 Then val = 1
                        ShowLogforDays(Date.Today.AddDays(-val), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                    End If
            End Select

            Cursor = Cursors.Default

            ' With the central log tab selected, no empty-state placeholder is written.
            If _isCentralLogTabSelected Then Exit Sub

            DisplayNoMessageHistory()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' Runs after the Try whether it completed normally or an exception was caught.
        ToggleLoadingLabel(False)
    End Sub

    ''' <summary>
    ''' The placeholder is written only when the body content reads as Nothing, so rendered messages
    ''' are never overwritten.
    ''' </summary>
    Private Sub DisplayNoMessageHistory()
        Try
            If _htmlDocument.body.innerHTML Is Nothing Then
                _htmlDocument.body.innerHTML = GetNoMessageHistory()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike DisplayNoMessageHistory, this overwrites the body without checking it, and it goes
    ''' through the WinForms document wrapper.
    ''' </summary>
    Public Sub ShowNoMessageHistory()
        Try
            webViewLog.Document.Body.InnerHtml = GetNoMessageHistory()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when the HTML is Nothing or contains NO_MESSAGE_CLASS, ignoring case.
    ''' </summary>
    Private Function IsNoMessageHistoryShown(ByVal html As String) As Boolean
        Return html Is Nothing OrElse html.IndexOf(NO_MESSAGE_CLASS, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Sub EllipsizeText()
        Try
            webViewLog.Document.InvokeScript("ellipsizetext", New String() {"reply_message"})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the narrow placeholder in the search results view and collapses the message panel.
    ''' </summary>
    Private Sub SearchDisplayNoMessageHistory()
        Try
            If WebFilterText.Document.Body.InnerHtml Is Nothing Then
                WebFilterText.Document.Body.InnerHtml = GetNoMessageHistory(True)
                ToggltOpenMessagePanel(False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes placeholders into the log view and, when a keyword is typed, into the search view. It
    ''' then hides the loading indicator and asks the page script to hide its previous-message
    ''' loaders.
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
    ''' Stores every argument in form state before calling ShowLog, because ShowLog and the
    ''' empty-state text helpers read that state rather than parameters.
    ''' </summary>
    Private Sub ShowSearchLog(ByVal from As String, ByVal days As String, ByVal isFile As Boolean,
                              ByVal isAnnouncement As Boolean, ByVal searchText As String,
                              ByVal isGroupChat As Boolean, ByVal messageType As String,
                              ByVal isStar As Boolean, Optional isOnlyWordExcelPDF As Boolean = False,
                              Optional isOnlyImage As Boolean = False, Optional isOnlyLink As Boolean = False,
                              Optional isOnlyVideo As Boolean = False, Optional isPoll As Boolean = False,
                              Optional isOnlyOthers As Boolean = False, Optional displayName As String = "")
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

            ' A non-empty search uses the Panel2 results layout with the message panel open.
            ' Otherwise Panel1 fills the form. lblLoading is re-parented into whichever panel is
            ' active.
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
            ' The pill is positioned only after lblLoading has moved, so it lines up with the new
            ' parent.
            MoveLoadingPill(lblLoading.Parent)
            ShowLog()
            ' Runs after ShowLog so the first search result exists in WebFilterText before it is
            ' opened.
            OpenFirstMessage()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OpenFirstMessage()
        Try
            ' Does nothing unless a search text is stored.
            If Not String.IsNullOrEmpty(SearchMsg) Then WebFilterText.Document.InvokeScript("openfirstmessage")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblDeleteLog_Click(sender As Object, e As EventArgs) Handles lblDeleteLog.Click
        DeleteLog()
    End Sub

    ''' <summary>
    ''' Centres the clear-history form over this one. With this form at X 100 and width 800 and the
    ''' dialog 400 wide, Left = 100 + 400 - 200 = 300. The form is shown without blocking.
    ''' </summary>
    Private Sub DeleteLog()
        Try
            Dim _settForm As New frmClearHistory
            _settForm.Left = CInt(Location.X + (Width / 2) - (_settForm.Width / 2))
            _settForm.Top = CInt(Location.Y + (Height / 2) - (_settForm.Height / 2))
            _settForm.Show()
            _settForm.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_GotFocus(sender As Object, e As EventArgs) Handles txtSearchLog.GotFocus
        ' Clears the "Search" placeholder on first focus and shows the close button.
        If txtSearchLog.Text = "Search" Then
            txtSearchLog.Text = String.Empty
            lblCloseSearch.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' _nextfind holds the current search direction. When a search in that direction returns False,
    ''' the opposite direction is tried. If it succeeds, it is called once more and _nextfind is
    ''' flipped, so later Enter presses continue the other way.
    ''' </summary>
    Private Sub txtSearchLog_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchLog.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            If _nextfind Then
                If Not FindNext(txtSearchLog.Text) Then
                    If FindPrevious(txtSearchLog.Text) = True Then
                        FindPrevious(txtSearchLog.Text)
                        _nextfind = False
                    End If
                End If
            Else
                If Not FindPrevious(txtSearchLog.Text) Then
                    If FindNext(txtSearchLog.Text) = True Then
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
        ' The dark theme uses the template split colour and the light theme a fixed grey. Width
        ' and height are reduced by 1 so the right and bottom edges are drawn inside the client
        ' area.
        Using pen = New Pen(If(Template.IS_DARK_THEME, Template.PANEL_SPLIT_COLOR, ColorTranslator.FromHtml("#e0e0e0")))
            Dim rectangle As New Rectangle(pnlSearch.ClientRectangle.X, pnlSearch.ClientRectangle.Y, pnlSearch.ClientRectangle.Width - 1, pnlSearch.ClientRectangle.Height - 1)
            e.Graphics.DrawRectangle(pen, rectangle)
        End Using
    End Sub

    Private Sub pnlEdge_Paint(sender As Object, e As PaintEventArgs) Handles pnlEdge.Paint
        Using pen = New Pen(If(Template.IS_DARK_THEME, Template.LINE_SEP_COLOR, ColorTranslator.FromHtml("#aacbe8")))
            e.Graphics.DrawLine(pen, 0, 0, pnlEdge.Width, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Alt+A acts only while lblarrow still shows an image. Clearing the image keeps the chevron in
    ''' sync before the advanced search opens.
    ''' </summary>
    Private Sub webViewLog_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webViewLog.PreviewKeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        If lblarrow.Image Is Nothing Then Exit Sub
                        lblarrow.Image = Nothing
                        SyncAdvancedChevron()
                        ShowAdvancedSearch()
                End Select
            End If
            ' Ctrl shortcuts are ignored when Alt is also held, so they do not overlap the Alt+A
            ' branch.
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
                        ShowGalleryMenu()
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
            ElseIf e.KeyCode = Keys.Escape Then
                ' Escape is marked as not an input key for the browser, and the form is closed.
                e.IsInputKey = False
                CloseForm()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_TextChanged(sender As Object, e As EventArgs) Handles txtSearchLog.TextChanged
        ' The match count is cleared only when the box text differs from stext.
        If Not stext.Equals(txtSearchLog.Text) Then lblSearchCount.Text = String.Empty
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        CloseSearchPanel()
    End Sub

    ''' <summary>
    ''' Empties the find box, hides the find bar and removes the page's match highlighting.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try
            txtSearchLog.Text = String.Empty
            pnlBottom.Visible = False
            lblCloseSearch.Visible = False
            webViewLog.Document.InvokeScript("unhighlight")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetNoMessageHistory(Optional narrow As Boolean = False) As String
        Return HtmlHelper.GetEmptyStateHtml(ChangeLanguageForText("There is no message history to display"), GetNoMessageDetail(), narrow)
    End Function

    ''' <summary>
    ''' Joins the parts that are present with a spaced dot. For example, _displayName "Ann", search
    ''' "report", the checked gallery item "Images" and LogDays "7" give Ann · “report” · Images · 7
    ''' Days, with the fixed texts translated. On error it returns an empty string.
    ''' </summary>
    Private Function GetNoMessageDetail() As String
        Try
            Dim items As New List(Of String)
            If Not String.IsNullOrEmpty(_displayName) Then
                items.Add(_displayName.Trim)
            End If
            If IsSearchByText() Then items.Add(ChrW(&H201C) & SearchMsg.Trim & ChrW(&H201D))
            Dim galleryFilterText As String = GetGalleryFilterText()
            If Not String.IsNullOrEmpty(galleryFilterText) Then items.Add(galleryFilterText)
            Dim logPeriodText As String = GetLogPeriodText()
            If Not String.IsNullOrEmpty(logPeriodText) Then items.Add(logPeriodText)

            Return String.Join("  ·  ", items.ToArray)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the text of the first checked menu item, or an empty string when none is checked.
    ''' </summary>
    Private Function GetGalleryFilterText() As String
        Try
            For Each item As ToolStripItem In mnuGallery.Items
                Dim mnuItem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
                If mnuItem IsNot Nothing AndAlso mnuItem.Checked Then
                    Return mnuItem.Text
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Follows the same LogDays values as ShowLog. A custom range loses its parentheses, while a
    ''' plain number such as "14" falls through and returns an empty string.
    ''' </summary>
    Private Function GetLogPeriodText() As String
        Try
            Select Case LogDays.ToLower
                Case "1"
                    Return ChangeLanguageForText("Today")
                Case "3"
                    Return ChangeLanguageForText("3 Days")
                Case "7"
                    Return ChangeLanguageForText("7 Days")
                Case "30"
                    Return ChangeLanguageForText("1 Month")
                Case "90"
                    Return ChangeLanguageForText("3 Months")
                Case "all", ""
                    Return ChangeLanguageForText("All")
                Case Else
                    If LogDays.Contains("(") AndAlso LogDays.Contains(")") Then
                        Return LogDays.Replace("(", String.Empty).Replace(")", String.Empty).Trim
                    End If
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the notice markup only while log storage is off, and an empty string otherwise.
    ''' </summary>
    Private Function GetStoredChatLogDisabledHtml() As String
        If Not CHATLOG_SAVE Then
            Return String.Format("<div class='user-notification'><div class='radius_box'>{0}</div></div>", ChangeLanguageForText("Store chat logs is disabled. Please enable it !!!"))
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' True only when the filter box holds real text rather than the translated placeholder and
    ''' SearchMsg is also non-empty. IsSearchTextAvailable checks only the box.
    ''' </summary>
    Private Function IsSearchByText() As Boolean
        Return Not String.IsNullOrEmpty(txtFilterSearch.TBox.Text.Trim) AndAlso
               Not txtFilterSearch.TBox.Text.Equals(ChangeLanguageForText("Keyword...")) AndAlso
               Not SearchMsg.Equals("")
    End Function

    Private Function IsSearchTextAvailable() As Boolean
        Return Not String.IsNullOrEmpty(txtFilterSearch.TBox.Text.Trim) AndAlso
               Not txtFilterSearch.TBox.Text.Equals(ChangeLanguageForText("Keyword..."))
    End Function

    Private Sub cboFilterType_DrawItem(sender As Object, e As DrawItemEventArgs)

        ' Index -1 arrives when there is no item to draw. Otherwise the image at the same position
        ' as the item is drawn at the item's top-left corner.
        If (e.Index <> -1) Then
            e.Graphics.DrawImage(FilterImageList.Images(e.Index), e.Bounds.Left, e.Bounds.Top)
        End If
    End Sub

    Private Sub cboFilterType_MeasureItem(sender As Object, e As MeasureItemEventArgs)
        e.ItemHeight = FilterImageList.ImageSize.Height
        e.ItemWidth = FilterImageList.ImageSize.Width
    End Sub

    ''' <summary>
    ''' Forces a full repaint so custom-painted areas are redrawn at the new size.
    ''' </summary>
    Private Sub frmViewLog_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            Invalidate()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves displayName to a user key by exact name match. If no user matches, UserKey keeps
    ''' its previous value. The empty days argument maps to "all" in ShowLog.
    ''' </summary>
    Public Sub ShowLog(displayName As String, searchText As String)
        SearchMsg = searchText
        txtFilterSearch.TBox.Text = searchText
        If String.IsNullOrEmpty(displayName) Then
            UserKey = String.Empty
        Else
            Dim users As List(Of UserInfo) = UserServices.GetUserList()
            If users IsNot Nothing Then
                Dim foundUser As UserInfo = users.Where(Function(u) u.GetName.Equals(displayName)).Select(Function(u) u).FirstOrDefault
                If foundUser IsNot Nothing Then
                    UserKey = foundUser.Key
                End If
            End If
        End If

        ShowSearchLog(UserKey, "", False, False, searchText, False, "", False)
    End Sub

    ''' <summary>
    ''' True moves lblnotifyRemind and webViewLog into Panelw beside the results and fixes
    ''' WebFilterText at 300 pixels wide. False moves both back into Panel1. Adding a control to
    ''' another collection re-parents it.
    ''' </summary>
    Private Sub ToggltOpenMessagePanel(val As Boolean)
        spl.Visible = val
        Panelw.Visible = val
        If val Then
            Panel1.Controls.Remove(lblnotifyRemind)
            Panelw.Controls.Clear()
            Panelw.Controls.Add(lblnotifyRemind)
            Panelw.Controls.Add(webViewLog)
            WebFilterText.Width = 300
            Exit Sub
        End If

        Panelw.Controls.Clear()
        Panelw.Controls.Remove(lblnotifyRemind)
        Panel1.Controls.Add(lblnotifyRemind)
        Panel1.Controls.Add(webViewLog)
    End Sub

End Class
