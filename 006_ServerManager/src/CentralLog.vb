' A Windows Forms viewer that queries chat logs for one user or for chat rooms over a date range
' and shows the returned HTML in an embedded browser. The constructor stores the id in Tag. On
' Load, the blank page gets a style sheet and script, then the user and room lists are filled, and
' a matching id selects an entry and shows its log at once. ShowLog collects HTML from ViewLog and
' switches between the browser and the failure label. A search panel finds text forwards or
' backwards through the MSHTML selection, keeping the range in shared fields, and shortcuts and a
' context menu copy, select all and print.
Imports System.Runtime.InteropServices
Imports mshtml
Imports OM
Imports OM.Infrastructure

Public Class CentralLog
    ''' <summary>
    ''' Selects room mode: Escape closes the form, the user list gets a blank first entry, the room
    ''' list is loaded, and ShowLog queries room logs instead of one user's log.
    ''' </summary>
    Dim _isChatRoom As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ToolTip1.SetToolTip(lblPrintLog, "Print Log")
        AddHandler Me.Load, AddressOf CentralLog_Load
    End Sub

    ''' <summary>
    ''' The id kept in Tag is matched against ChatRoomID in room mode and against UserID otherwise;
    ''' 0 or an unmatched id leaves nothing selected and loads no log.
    ''' </summary>
    Public Sub New(id As Long, isChatRoom As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ToolTip1.SetToolTip(lblPrintLog, "Print Log")

        _isChatRoom = isChatRoom
        Me.Tag = id
        AddHandler Me.Load, AddressOf CentralLog_Load
    End Sub

    Private Sub CentralLog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Escape closes only in room mode, while Ctrl+F opens the search panel in either mode.
        If e.KeyCode = Keys.Escape AndAlso _isChatRoom Then
            e.Handled = True
            Me.Close()
            Me.Dispose()
        ElseIf e.Control AndAlso e.KeyCode = Keys.F Then
            ShowSearchLog()
        End If
    End Sub

#Region "Load Data"

    ''' <summary>
    ''' Writes the blank page and attaches the style sheet and script ShowLog needs, then fills the
    ''' user list (with a blank "all users" entry for rooms) and, for rooms, the room list.
    ''' </summary>
    Private Sub CentralLog_Load(sender As Object, e As EventArgs)
        Try
            ' The check below still guards the document, since it may not be available yet after
            ' DocumentText is set.
            If webLog.Document Is Nothing Then
                webLog.DocumentText = "<html><head></head><body></body></html>"
            End If
            If webLog.Document IsNot Nothing Then LoadStyleSheet(CType(webLog.Document.DomDocument, IHTMLDocument2))
            ' Users are loaded before rooms so that cboCLUser already has text when LoadChatRoom
            ' calls ShowLog, which reads cboCLUser.Text.
            LoadUsers(_isChatRoom)
            If _isChatRoom Then LoadChatRoom()
        Catch ex As Exception
            AppendFile("CentralLog_Load", ex)
        End Try
    End Sub

    Private Sub LoadChatRoom()
        Try
            Dim myList = gLS.GetChatRoomList(COMPANY_ID)
            ' Sorting happens before the blank entry is inserted, so that entry stays at index 0.
            Dim _data = myList.OrderBy(Function(u) u.RoomName).ToList
            Dim _id As Long
            ' Tag is Nothing after the parameterless constructor, so the parse fails and _id stays
            ' 0, which matches no room.
            Long.TryParse(Me.Tag, _id)
            Dim sel = _data.Where(Function(u) u.ChatRoomID = _id).Select(Function(u) u.RoomKey).FirstOrDefault

            ' The blank entry has an empty RoomKey, so selecting it makes ShowLog loop over every
            ' item, this entry included.
            _data.Insert(0, New OMLSDB.DTO.ChatRoom With {.RoomKey = "", .RoomName = " "})

            ' Unbinding first lets Items be cleared, since a data-bound ComboBox rejects changes
            ' to Items.
            cboChatRooms.DataSource = Nothing
            cboChatRooms.Items.Clear()

            cboChatRooms.DisplayMember = "RoomName"
            cboChatRooms.ValueMember = "RoomKey"
            cboChatRooms.DataSource = _data

            If Not String.IsNullOrEmpty(sel) Then
                cboChatRooms.SelectedValue = sel
                ShowLog()
            End If
        Catch ex As Exception
            AppendFile("LoadChatRoomForViewLog", ex)
        End Try
    End Sub

    Private Sub LoadUsers(Optional isAll As Boolean = False)
        If gLS IsNot Nothing Then
            Dim myList = gLS.GetUserList(COMPANY_ID)
            Dim _data As List(Of OMLSDB.DTO.User) = myList.OrderBy(Function(u) u.DisplayName).ToList()

            cboCLUser.DataSource = Nothing
            cboCLUser.Items.Clear()

            If isAll Then
                ' In room mode ShowLog passes cboCLUser.Text, so this entry passes " " as the user
                ' filter.
                _data.Insert(0, New OMLSDB.DTO.User() With {.UserID = 0, .DisplayName = " "})
            End If

            cboCLUser.DisplayMember = "DisplayName"
            cboCLUser.ValueMember = "UserID"
            cboCLUser.DataSource = _data

            ' With an empty list and no blank entry this throws, and the exception reaches the
            ' handler in CentralLog_Load.
            cboCLUser.SelectedIndex = 0

            If Not _isChatRoom Then
                Dim id As Long
                Long.TryParse(Me.Tag, id)
                ' Only a positive user id selects a user and shows that log at once.
                If id > 0 Then
                    cboCLUser.SelectedValue = id
                    ShowLog()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the styles and the script that defines the ellipsizetext function called by ShowLog,
    ''' and exposes _chatScript to page script; it needs the head element that the blank page
    ''' supplies.
    ''' </summary>
    Public Sub LoadStyleSheet(doc As IHTMLDocument2)
        Try
            With doc
                Dim style As Object = CType(.createStyleSheet("", 0), IHTMLStyleSheet2)
                style.cssText = HtmlHelper.GetStyles
                Dim head As IHTMLHeadElement = .getElementsByTagName("head")(0)
                Dim script As IHTMLScriptElement2 = .createElement("script")
                script.text = HtmlHelper.GetJavascript
                head.appendChild(script)
            End With
            webLog.ObjectForScripting = _chatScript
        Catch thr As Exception
            AppendFile("LoadStyleSheet", thr)
        End Try
    End Sub

    Private Sub ShowLog()
        Dim objViewLog As New ViewLog
        Try
            pnlBottom.Visible = False
            webLog.Document.Body.InnerHtml = String.Empty
            webLog.Visible = False
            lblCLFailure.Visible = False
            lblCLLoading.Visible = True
            ' Lets the loading label paint before the query blocks the UI thread.
            Application.DoEvents()

            ' Both picker values are converted to UTC and then cut to a date; at UTC+5, 03:00
            ' local becomes 22:00 UTC on the previous day, so the previous day is used.
            Dim dtFrom As Date = dtpCLFrom.Value.ToUniversalTime.Date
            Dim dtEnd As Date = dtpCLTo.Value.ToUniversalTime.Date
            Dim strTrans As String

            If _isChatRoom Then
                ' SelectedValue is a RoomKey, and it is empty when the blank "all rooms" entry is
                ' selected.
                If Not String.IsNullOrEmpty(cboChatRooms.SelectedValue) Then
                    objViewLog.AppendChatRoomLog(dtFrom, dtEnd, cboChatRooms.SelectedValue, String.Empty, cboCLUser.Text, chkFileOnly.Checked)
                Else
                    For i As Int16 = 0 To cboChatRooms.Items.Count - 1
                        objViewLog.AppendChatRoomLog(dtFrom, dtEnd, cboChatRooms.Items(i).RoomKey, cboChatRooms.Items(i).RoomName, cboCLUser.Text, chkFileOnly.Checked)
                    Next
                End If
            Else
                ' SelectedValue here is the UserID of the selected user.
                objViewLog.AppendLog(dtFrom, dtEnd, cboCLUser.SelectedValue, chkFileOnly.Checked)
            End If

            strTrans = objViewLog.GetLogList

            ' An empty result shows the failure label instead of the browser.
            If String.IsNullOrEmpty(strTrans) Then
                ToggleLog(False)
            Else
                ToggleLog(True)
                webLog.Document.Body.InnerHtml = strTrans
                webLog.Document.Window.ScrollTo(0, 0)
                webLog.Document.Focus()
                ' Calls the script function added by LoadStyleSheet, passing "reply_message" as
                ' its argument.
                webLog.Document.InvokeScript("ellipsizetext", {"reply_message"})
            End If
        Catch thr As Exception
            AppendFile("ShowLog", thr)
            ' Errors also show the failure label, and the Finally block always hides the loading
            ' label.
            ToggleLog(False)
        Finally
            lblCLLoading.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' The failure label is always shown opposite the browser and print label, and WebLog_mousedown
    ''' reads it to decide whether the context menu may open.
    ''' </summary>
    Private Sub ToggleLog(bol As Boolean)
        lblCLFailure.Visible = Not bol
        lblPrintLog.Visible = bol
        webLog.Visible = bol
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnCLGo.Click
        ShowLog()
    End Sub

#End Region

#Region "Search Log"

    Private Sub txtSearchLog_GotFocus(sender As Object, e As EventArgs) Handles txtSearchLog.GotFocus
        ' Clears the "Search" placeholder text on the first focus.
        If txtSearchLog.Text = "Search" Then
            txtSearchLog.Text = String.Empty
        End If
    End Sub

    Private Sub txtSearchLog_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchLog.KeyDown

        If e.Alt Then
            Select Case e.KeyCode
            End Select
        End If
        If e.Control Then
            Select Case e.KeyCode
            End Select
        End If
        Select Case e.KeyCode
            ' SuppressKeyPress keeps Enter and Escape from also reaching the text box.
            Case Keys.Enter
                FindLog()
                e.SuppressKeyPress = True
            Case Keys.Escape
                HideSearchLog()
                e.SuppressKeyPress = True
        End Select
    End Sub

    Dim _htmlDocument As IHTMLDocument2
    Dim _chatScript As New ChatScriptHelper
    Dim _rng As IHTMLTxtRange
    Dim _sel As IHTMLSelectionObject
    Dim _doc As IHTMLDocument2
    ''' <summary>
    ''' Remembers the direction that last succeeded, starting with forward.
    ''' </summary>
    Dim _nextFind As Boolean = True
    ''' <summary>
    ''' Searches in the remembered direction first and falls back to the other one, which flips the
    ''' direction if it succeeds. For example, if no match lies after the current one but an earlier
    ''' one exists, the next Enter also searches backward. If both fail, the text turns orange-red.
    ''' </summary>
    Private Sub FindLog()

        If _nextFind Then
            If Not FindNext(txtSearchLog.Text) Then
                If Not FindPrevious(txtSearchLog.Text) Then
                    txtSearchLog.ForeColor = Color.OrangeRed
                Else
                    _nextFind = False
                End If
            End If
        Else
            If Not _nextFind Then
                If Not FindPrevious(txtSearchLog.Text) Then
                    If Not FindNext(txtSearchLog.Text) Then
                        txtSearchLog.ForeColor = Color.OrangeRed
                    Else
                        _nextFind = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Function FindNext(text As String) As Boolean
        Try
            _doc = webLog.Document.DomDocument
            _sel = _doc.selection
            _rng = _sel.createRange()
            ' Collapsing to the end of the current selection makes the search start after the
            ' current hit instead of finding it again, and the very large count searches to the
            ' end of the document.
            _rng.collapse(False)
            If _rng.findText(text, 1000000000, 0) Then
                _rng.select()
                ' Restores the normal grey after an earlier failed search turned the text
                ' orange-red.
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                _rng.scrollIntoView(True)
                Return True
            Else
                Return False
            End If
        Catch thr As Exception
            ' Any exception, such as no loaded document, counts as no match.
            Return False
        End Try
    End Function

    Private Function FindPrevious(text As String) As Boolean
        Try
            _doc = webLog.Document.DomDocument
            _sel = _doc.selection
            _rng = _sel.createRange()
            ' Collapses to the start of the selection, and the negative count searches backward
            ' from there.
            _rng.collapse(True)
            If _rng.findText(text, -1, 0) Then
                _rng.select()
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                _rng.scrollIntoView(True)
                Return True
            Else
                Return False
            End If
        Catch thr As Exception
            Return False
        End Try
    End Function

    Private Sub lblSearchUp_Click(sender As Object, e As EventArgs) Handles lblSearchUp.Click
        FindPrevious(txtSearchLog.Text)
    End Sub

    Private Sub lblSearchDown_Click(sender As Object, e As EventArgs) Handles lblSearchDown.Click
        FindNext(txtSearchLog.Text)
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        HideSearchLog()
    End Sub

    Private Sub webLog_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webLog.PreviewKeyDown
        ' Exceptions are swallowed, so a shortcut pressed while no document is loaded does
        ' nothing.
        Try
            If e.Control AndAlso e.KeyCode = Keys.F Then
                ShowSearchLog()
            End If
            If e.Control AndAlso e.KeyCode = Keys.C Then
                webLog.Document.ExecCommand("copy", False, Nothing)
            End If
            If e.Control AndAlso e.KeyCode = Keys.A Then
                webLog.Document.ExecCommand("SelectAll", False, Nothing)
            End If
            If e.Control AndAlso e.KeyCode = Keys.P Then
                mnuPrint.PerformClick()
            End If
        Catch thr As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the context menu only on the right button (2), and only while a log is shown and the
    ''' body has text; clientX/clientY are relative to the browser, which matches webLog as the
    ''' reference control.
    ''' </summary>
    Private Sub WebLog_mousedown(ByVal pEvtObj As IHTMLEventObj)
        Try
            With pEvtObj
                If .button = 2 AndAlso Not lblCLFailure.Visible AndAlso webLog.Document.Body.InnerText <> Nothing Then
                    mnuViewLog.Show(webLog, New Point(.clientX, .clientY))
                End If
            End With
        Catch thr As Exception
        End Try
    End Sub

    Private Sub ShowSearchLog()
        pnlBottom.Visible = True
        ' Each time it opens, the search box starts empty.
        txtSearchLog.Text = String.Empty
        txtSearchLog.Focus()
    End Sub

    Private Sub HideSearchLog()
        pnlBottom.Visible = False
        txtSearchLog.Text = String.Empty
    End Sub

    ''' <summary>
    ''' This label is visible only after ToggleLog(True), that is, when a log is shown.
    ''' </summary>
    Private Sub lblPrintLog_Click(sender As Object, e As EventArgs) Handles lblPrintLog.Click
        webLog.Document.Title = "PrivoRio"
        webLog.ShowPrintDialog()
    End Sub

    Private Sub mnuCopyViewLog_Click(sender As Object, e As EventArgs) Handles mnuCopyViewLog.Click
        ' Copies the current selection, which may be a range selected by FindNext or FindPrevious.
        webLog.Document.ExecCommand("copy", False, Nothing)
    End Sub

    Private Sub mnuPrint_Click(sender As Object, e As EventArgs) Handles mnuPrint.Click
        webLog.Document.Title = "PrivoRio"
        webLog.ShowPrintDialog()
    End Sub

    Private Sub mnuSelectAllViewLog_Click(sender As Object, e As EventArgs) Handles mnuSelectAllViewLog.Click
        webLog.Document.ExecCommand("SelectAll", False, Nothing)
    End Sub

#End Region

End Class
