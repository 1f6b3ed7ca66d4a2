Imports System.Globalization
Imports OM.Common
Imports OM.User

''' <summary>
''' Chat log summary of the All Chats and My Chat tabs: for the chosen month, one row per user or
''' room with its sent, received and file counts. A user row expands into the people it chatted
''' with and those into days; a room row expands into its members. A room, member or day row opens
''' the chat history log (CentralLog) in place of the list; its Back arrow returns here.
''' </summary>
Public Class ChatLogReport
    Inherits Form

    Friend WithEvents lblTitle As New Label()
    Private WithEvents ctlReportTab As New ReportTab()
    Private WithEvents cboMonth As New ComboBox()
    Private WithEvents cboType As New ComboBox()
    Private WithEvents cboDepartment As New ComboBox()
    Private WithEvents dgvSummary As New DataGridView()
    Private ReadOnly lblLoading As New Label()
    Private ReadOnly lblNoRecords As New Label()
    Private ReadOnly pnlTab As New Panel()
    Private ReadOnly pnlFilter As New FlowLayoutPanel()
    Private _groupsRooms As ReportGroupsRooms
    ''' <summary>The top-level request as the server last returned it; scroll loads send it again.</summary>
    Private _summary As ChatSummaryDetails
    Private _topMode As String
    Private _isScrollSending As Boolean
    Private _hoverRow As Integer = -1
    Private _centralLog As CentralLog

    ''' <summary>Hidden cells of each row, read by the painter and the clicks.</summary>
    Friend Enum GridEnum
        Key
        Name
        Sent
        Received
        Files
        Level
        Kind
        ParentKey
        Expanded
    End Enum

    ''' <summary>Row kind of a day under a conversation (users are "U", rooms "C").</summary>
    Private Const DAY_ROW As String = "DT"

    Public Sub New(groupsRooms As ReportGroupsRooms, Optional isMyTabSelected As Boolean = False)
        Try
            InitializeComponent()
            _groupsRooms = groupsRooms
            If isMyTabSelected Then
                ctlReportTab.IsMyChatTabSelected = True
            Else
                ctlReportTab.IsAllChatsTabSelected = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub InitializeComponent()
        FormBorderStyle = FormBorderStyle.None
        Text = "ChatLogReport"
        ClientSize = New Size(900, 560)
        lblTitle.AutoSize = True
        lblTitle.Font = ReportCardPainter.PageTitleFont
        lblTitle.Location = New Point(12, 8)
        lblTitle.Text = "Chat Report"
        ctlReportTab.Dock = DockStyle.Bottom
        pnlTab.Dock = DockStyle.Top
        pnlTab.Height = 78
        pnlTab.Controls.Add(ctlReportTab)
        pnlTab.Controls.Add(lblTitle)
        For Each cbo As ComboBox In {cboMonth, cboType, cboDepartment}
            cbo.DropDownStyle = ComboBoxStyle.DropDownList
            cbo.Width = 170
            pnlFilter.Controls.Add(cbo)
        Next
        pnlFilter.Dock = DockStyle.Top
        pnlFilter.Height = 36
        pnlFilter.Padding = New Padding(8, 6, 8, 0)
        lblLoading.Text = "Loading..."
        lblLoading.AutoSize = True
        lblLoading.Visible = False
        pnlFilter.Controls.Add(lblLoading)
        lblNoRecords.Text = "There is no information to display."
        lblNoRecords.Dock = DockStyle.Fill
        lblNoRecords.TextAlign = ContentAlignment.MiddleCenter
        lblNoRecords.Visible = False
        dgvSummary.Dock = DockStyle.Fill
        dgvSummary.AllowUserToAddRows = False
        dgvSummary.AllowUserToDeleteRows = False
        dgvSummary.AllowUserToResizeRows = False
        dgvSummary.ReadOnly = True
        dgvSummary.RowHeadersVisible = False
        dgvSummary.ColumnHeadersVisible = False
        dgvSummary.CellBorderStyle = DataGridViewCellBorderStyle.None
        dgvSummary.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvSummary.MultiSelect = False
        dgvSummary.BorderStyle = BorderStyle.None
        For Each name As String In [Enum].GetNames(GetType(GridEnum))
            ' Only the first column shows; the painter draws the whole row into it.
            Dim col As New DataGridViewTextBoxColumn() With {.Name = name, .Visible = (name = GridEnum.Key.ToString()), .SortMode = DataGridViewColumnSortMode.NotSortable}
            dgvSummary.Columns.Add(col)
        Next
        dgvSummary.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Controls.Add(dgvSummary)
        Controls.Add(lblNoRecords)
        Controls.Add(pnlFilter)
        Controls.Add(pnlTab)
    End Sub

    Private Sub ChatLogReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            If Not PLUGIN_HOST.IsAmAdmin AndAlso Not PLUGIN_HOST.IsAmManager Then ctlReportTab.IsMyChatTabSelected = True
            ctlReportTab.AuthorizeTabs()
            ApplyTheme()
            LoadMonths()
            LoadTypes()
            If _groupsRooms IsNot Nothing Then LoadDepartments()
            AddHandlers()
            RequestSummary()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount = 0 Then Exit Sub
            lblTitle.Text = ChangeLanguageForText("Chat Report")
            lblLoading.Text = ChangeLanguageForText("Loading...")
            lblNoRecords.Text = ChangeLanguageForText("There is no information to display.")
            ctlReportTab.lblAllChats.Text = ChangeLanguageForText("All Chats")
            ctlReportTab.lblMyChat.Text = ChangeLanguageForText("My Chat")
            ctlReportTab.lblAllWorkTime.Text = ChangeLanguageForText("All WorkTime")
            ctlReportTab.lblMyWorkTime.Text = ChangeLanguageForText("My WorkTime")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ApplyTheme()
        Try
            BackColor = Template.LEFT_BG_COLOR
            pnlTab.BackColor = Template.LEFT_BG_COLOR
            pnlFilter.BackColor = Template.LEFT_BG_COLOR
            lblTitle.ForeColor = Template.FORE_COLOR
            lblLoading.ForeColor = Template.FORE_COLOR
            lblNoRecords.ForeColor = Template.FORE_COLOR
            ctlReportTab.ApplyTheme()
            dgvSummary.BackgroundColor = Template.LEFT_BG_COLOR
            dgvSummary.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvSummary.DefaultCellStyle.ForeColor = Template.FORE_COLOR
            dgvSummary.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvSummary.DefaultCellStyle.SelectionForeColor = Template.FORE_COLOR
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>This month and the eleven before it, newest first, as "MMMM yyyy" with the value "yyyy-MM".</summary>
    Private Sub LoadMonths()
        Dim months As New List(Of ReportValueDetails)
        Dim first As New Date(Now.Year, Now.Month, 1)
        For i As Integer = 0 To 11
            Dim m As Date = first.AddMonths(-i)
            months.Add(New ReportValueDetails With {.Key = m.ToString("yyyy-MM", CultureInfo.InvariantCulture), .Value = m.ToString("MMMM yyyy")})
        Next
        cboMonth.DisplayMember = "Value"
        cboMonth.ValueMember = "Key"
        cboMonth.DataSource = months
    End Sub

    ''' <summary>All Chats lists departments' users or all rooms; My Chat lists the people or rooms of the current user.</summary>
    Private Sub LoadTypes()
        Dim types As New List(Of ReportValueDetails)
        If ctlReportTab.IsMyChatTabSelected Then
            types.Add(New ReportValueDetails With {.Key = ChatSummaryType.USER, .Value = ChangeLanguageForText("Users")})
            types.Add(New ReportValueDetails With {.Key = ChatSummaryType.MY_CHATROOM, .Value = ChangeLanguageForText("Chat Rooms")})
        Else
            types.Add(New ReportValueDetails With {.Key = ChatSummaryType.DEPARTMENT, .Value = ChangeLanguageForText("Departments")})
            types.Add(New ReportValueDetails With {.Key = ChatSummaryType.CHATROOM, .Value = ChangeLanguageForText("Chat Rooms")})
        End If
        cboType.DisplayMember = "Value"
        cboType.ValueMember = "Key"
        cboType.DataSource = types
        ToggleDepartment()
    End Sub

    Private Sub LoadDepartments()
        Try
            Dim departs As List(Of ReportValueDetails) = _groupsRooms.Departments.Select(Function(t) New ReportValueDetails With {.Key = t, .Value = t}).ToList()
            ' The empty key stands for all departments.
            departs.Insert(0, New ReportValueDetails With {.Key = "", .Value = "-- All Departments --"})
            cboDepartment.DisplayMember = "Value"
            cboDepartment.ValueMember = "Key"
            cboDepartment.DataSource = departs
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnReceivedGroupsRooms(groupsRooms As ReportGroupsRooms)
        Try
            _groupsRooms = groupsRooms
            LoadDepartments()
            If SelectedType() = ChatSummaryType.DEPARTMENT Then RequestSummary()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleDepartment()
        cboDepartment.Visible = (SelectedType() = ChatSummaryType.DEPARTMENT)
    End Sub

    Private Function SelectedType() As String
        Return CStr(cboType.SelectedValue)
    End Function

    Private Sub AddHandlers()
        Try
            AddHandler EventHandlers.ReceivedChatLogSummary, AddressOf OnThreadReceivedChatLogSummary
            AddHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
            AddHandler cboMonth.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
            AddHandler cboType.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
            AddHandler cboDepartment.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.ReceivedChatLogSummary, AddressOf OnThreadReceivedChatLogSummary
            RemoveHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
            RemoveHandler cboMonth.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
            RemoveHandler cboType.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
            RemoveHandler cboDepartment.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Filter_SelectedValueChanged(sender As Object, e As EventArgs)
        Try
            ToggleDepartment()
            RequestSummary()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnReportTabChanged(tabName As String)
        Try
            Select Case tabName
                Case ReportTabNames.CENTRAL_LOG, ReportTabNames.MY_LOG
                    CloseCentralLog()
                    RemoveHandler cboType.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
                    LoadTypes()
                    AddHandler cboType.SelectedValueChanged, AddressOf Filter_SelectedValueChanged
                    RequestSummary()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>First and last day of the chosen month; the current month ends today.</summary>
    Private Sub GetMonthRange(ByRef sDate As Date, ByRef eDate As Date)
        sDate = Date.ParseExact(CStr(cboMonth.SelectedValue), "yyyy-MM", CultureInfo.InvariantCulture)
        eDate = sDate.AddMonths(1).AddDays(-1)
        If eDate > Today Then eDate = Today
    End Sub

    ''' <summary>
    ''' A new query clears the list; a scroll load sends back the server's last reply so it goes on
    ''' after LastKey. The My Chat users list is the current user's partners (USERWISECHATSUMMARY).
    ''' </summary>
    Private Sub RequestSummary(Optional isScrollLoad As Boolean = False)
        Try
            If cboMonth.SelectedValue Is Nothing OrElse cboType.SelectedValue Is Nothing Then Exit Sub
            If Not isScrollLoad OrElse _summary Is Nothing Then
                dgvSummary.Rows.Clear()
                lblNoRecords.Visible = False
                _summary = New ChatSummaryDetails With {.Month = CStr(cboMonth.SelectedValue), .Type = SelectedType()}
                _topMode = ReportMode.CHAT_SUMMARY
                Select Case _summary.Type
                    Case ChatSummaryType.DEPARTMENT
                        _summary.Value = CStr(cboDepartment.SelectedValue)
                    Case ChatSummaryType.USER
                        _summary.Value = CStr(UserServices.GetCurrentUserID())
                        _topMode = ReportMode.USER_WISE_CHAT_SUMMARY
                    Case ChatSummaryType.MY_CHATROOM
                        _summary.Value = CStr(UserServices.GetCurrentUserID())
                End Select
            End If
            _summary.TotalVisible = Math.Max(8, dgvSummary.Height \ ReportCardPainter.TABLE_ROW_HEIGHT)
            _summary.ChatLogReports = Nothing
            _isScrollSending = True
            lblLoading.Visible = True
            Actions.RequestChatLogSummary(_summary, _topMode)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Asks for the rows under a user (people), a partner (days) or a room (members).</summary>
    Private Sub RequestChildRows(row As DataGridViewRow)
        Dim details As New ChatSummaryDetails With {.Month = _summary.Month, .Type = CStr(row.Cells(GridEnum.Kind).Value), .IsFullLoad = True}
        Dim mode As String
        If CStr(row.Cells(GridEnum.Kind).Value) = ChatSummaryType.CHATROOM Then
            mode = ReportMode.ROOM_USERS_CHAT_SUMMARY
            details.Value = CStr(row.Cells(GridEnum.Key).Value)
        ElseIf String.IsNullOrEmpty(CStr(row.Cells(GridEnum.ParentKey).Value)) Then
            mode = ReportMode.USER_WISE_CHAT_SUMMARY
            details.Value = CStr(row.Cells(GridEnum.Key).Value)
        Else
            mode = ReportMode.USER_DATE_CHAT_SUMMARY
            details.Value = CStr(row.Cells(GridEnum.ParentKey).Value)
            details.ChildValue = CStr(row.Cells(GridEnum.Key).Value)
        End If
        lblLoading.Visible = True
        Actions.RequestChatLogSummary(details, mode)
    End Sub

    Private Sub OnThreadReceivedChatLogSummary(mode As String, summaryDetails As ChatSummaryDetails)
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            BeginInvoke(Sub() OnReceivedChatLogSummary(mode, summaryDetails))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The reply to the top-level request appends rows at the end; a reply for a row's children
    ''' goes in under that row, which is then shown expanded.
    ''' </summary>
    Friend Sub OnReceivedChatLogSummary(mode As String, summary As ChatSummaryDetails)
        Try
            lblLoading.Visible = False
            Dim rows As List(Of ChatLogReportDetails) = If(summary.ChatLogReports, New List(Of ChatLogReportDetails))
            If mode = _topMode AndAlso _summary IsNot Nothing AndAlso summary.Type = _summary.Type AndAlso summary.Value = _summary.Value AndAlso String.IsNullOrEmpty(summary.ChildValue) Then
                _summary = summary
                Dim kind As String = If(summary.Type = ChatSummaryType.DEPARTMENT OrElse summary.Type = ChatSummaryType.USER, ChatSummaryType.USER, ChatSummaryType.CHATROOM)
                ' The current user's partners hang under the current user.
                Dim parentKey As String = If(summary.Type = ChatSummaryType.USER, summary.Value, "")
                For Each r As ChatLogReportDetails In rows
                    dgvSummary.Rows.Add(NewRow(r, 0, kind, parentKey))
                Next
                _summary.ChatLogReports = Nothing
                _isScrollSending = False
                lblNoRecords.Visible = (dgvSummary.Rows.Count = 0)
                Exit Sub
            End If

            Dim parent As DataGridViewRow = FindParentRow(mode, summary)
            If parent Is Nothing Then Exit Sub
            Dim level As Integer = CInt(parent.Cells(GridEnum.Level).Value) + 1
            Dim childKind As String = If(mode = ReportMode.USER_DATE_CHAT_SUMMARY, DAY_ROW, ChatSummaryType.USER)
            Dim childParent As String = If(mode = ReportMode.USER_DATE_CHAT_SUMMARY, summary.ChildValue, summary.Value)
            Dim index As Integer = parent.Index + 1
            For Each r As ChatLogReportDetails In rows
                dgvSummary.Rows.Insert(index, NewRow(r, level, childKind, childParent))
                index += 1
            Next
            parent.Cells(GridEnum.Expanded).Value = True
            dgvSummary.InvalidateRow(parent.Index)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function FindParentRow(mode As String, summary As ChatSummaryDetails) As DataGridViewRow
        For Each row As DataGridViewRow In dgvSummary.Rows
            Dim key As String = CStr(row.Cells(GridEnum.Key).Value)
            Dim parentKey As String = CStr(row.Cells(GridEnum.ParentKey).Value)
            Select Case mode
                Case ReportMode.USER_DATE_CHAT_SUMMARY
                    If key = summary.ChildValue AndAlso parentKey = summary.Value Then Return row
                Case ReportMode.ROOM_USERS_CHAT_SUMMARY, ReportMode.USER_WISE_CHAT_SUMMARY
                    If key = summary.Value AndAlso String.IsNullOrEmpty(parentKey) AndAlso CInt(row.Cells(GridEnum.Level).Value) = 0 Then Return row
            End Select
        Next
        Return Nothing
    End Function

    Private Function NewRow(r As ChatLogReportDetails, level As Integer, kind As String, parentKey As String) As DataGridViewRow
        Dim row As New DataGridViewRow()
        row.CreateCells(dgvSummary, r.K, r.N, r.SC, r.RC, r.FC, level, kind, parentKey, False)
        row.Height = If(level = 0, ReportCardPainter.TABLE_ROW_HEIGHT, ReportCardPainter.CHILD_ROW_HEIGHT)
        Return row
    End Function

    ''' <summary>
    ''' Users and partners expand or collapse; rooms expand on the chevron and open on the rest of
    ''' the row; members and days open the log.
    ''' </summary>
    Private Sub dgvSummary_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvSummary.CellClick
        Try
            If e.RowIndex < 0 Then Exit Sub
            Dim row As DataGridViewRow = dgvSummary.Rows(e.RowIndex)
            Dim kind As String = CStr(row.Cells(GridEnum.Kind).Value)
            Dim level As Integer = CInt(row.Cells(GridEnum.Level).Value)
            Dim onChevron As Boolean = dgvSummary.PointToClient(Cursor.Position).X < ReportCardPainter.ChildTextLeft(Rectangle.Empty, level + 1)
            Dim canExpand As Boolean = (kind = ChatSummaryType.USER AndAlso level < 2) OrElse (kind = ChatSummaryType.CHATROOM AndAlso level = 0)
            If canExpand AndAlso (kind <> ChatSummaryType.CHATROOM OrElse onChevron) AndAlso Not IsLeafMember(row) Then
                ToggleRow(row)
            Else
                OpenLog(row)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A room member has nothing under it.</summary>
    Private Function IsLeafMember(row As DataGridViewRow) As Boolean
        Dim parent As DataGridViewRow = ParentRow(row)
        Return parent IsNot Nothing AndAlso CStr(parent.Cells(GridEnum.Kind).Value) = ChatSummaryType.CHATROOM
    End Function

    Private Function ParentRow(row As DataGridViewRow) As DataGridViewRow
        Dim level As Integer = CInt(row.Cells(GridEnum.Level).Value)
        For i As Integer = row.Index - 1 To 0 Step -1
            If CInt(dgvSummary.Rows(i).Cells(GridEnum.Level).Value) < level Then Return dgvSummary.Rows(i)
        Next
        Return Nothing
    End Function

    Private Sub ToggleRow(row As DataGridViewRow)
        If CBool(row.Cells(GridEnum.Expanded).Value) Then
            Dim level As Integer = CInt(row.Cells(GridEnum.Level).Value)
            While row.Index + 1 < dgvSummary.Rows.Count AndAlso CInt(dgvSummary.Rows(row.Index + 1).Cells(GridEnum.Level).Value) > level
                dgvSummary.Rows.RemoveAt(row.Index + 1)
            End While
            row.Cells(GridEnum.Expanded).Value = False
            dgvSummary.InvalidateRow(row.Index)
        Else
            RequestChildRows(row)
        End If
    End Sub

    ''' <summary>
    ''' Opens the chat history log over the list: a room for the month (a member row filters it to
    ''' that member), a user's conversation with one partner for the month, or one day of it.
    ''' </summary>
    Private Sub OpenLog(row As DataGridViewRow)
        Dim sDate, eDate As Date
        GetMonthRange(sDate, eDate)
        Dim kind As String = CStr(row.Cells(GridEnum.Kind).Value)
        Dim name As String = CStr(row.Cells(GridEnum.Name).Value)
        Dim isMyLog As Boolean = ctlReportTab.IsMyChatTabSelected
        Dim log As CentralLog
        Dim parent As DataGridViewRow = ParentRow(row)
        If kind = ChatSummaryType.CHATROOM Then
            log = New CentralLog(0, sDate, eDate, CStr(row.Cells(GridEnum.Key).Value), True, False, "", name, isMyLog:=isMyLog)
        ElseIf IsLeafMember(row) Then
            log = New CentralLog(0, sDate, eDate, CStr(parent.Cells(GridEnum.Key).Value), True, False, name, CStr(parent.Cells(GridEnum.Name).Value), isMyLog:=isMyLog)
        Else
            Dim partner As DataGridViewRow = row
            If kind = DAY_ROW Then
                partner = parent
                sDate = Date.ParseExact(CStr(row.Cells(GridEnum.Key).Value), "yyyy-MM-dd", CultureInfo.InvariantCulture)
                eDate = sDate
            End If
            Dim userID As Long = CLng(partner.Cells(GridEnum.ParentKey).Value)
            Dim partnerID As Long = CLng(partner.Cells(GridEnum.Key).Value)
            log = New CentralLog(userID, sDate, eDate, "", False, False, "", CStr(partner.Cells(GridEnum.Name).Value), partnerID, partnerID, isMyLog)
        End If
        ShowCentralLog(log)
    End Sub

    Private Sub ShowCentralLog(log As CentralLog)
        CloseCentralLog()
        _centralLog = log
        log.TopLevel = False
        log.Dock = DockStyle.Fill
        AddHandler log.FormClosed, AddressOf CentralLog_FormClosed
        Controls.Add(log)
        log.BringToFront()
        log.ToggleBackArrow(True)
        log.Show()
    End Sub

    Private Sub CloseCentralLog()
        If _centralLog IsNot Nothing AndAlso Not _centralLog.IsDisposed Then _centralLog.Close()
    End Sub

    ''' <summary>The log's Back or Close puts the list back.</summary>
    Private Sub CentralLog_FormClosed(sender As Object, e As FormClosedEventArgs)
        Try
            Dim log As CentralLog = DirectCast(sender, CentralLog)
            RemoveHandler log.FormClosed, AddressOf CentralLog_FormClosed
            Controls.Remove(log)
            log.Dispose()
            If log Is _centralLog Then _centralLog = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Near the end of the list the next page is asked for, until the server says IsDone.</summary>
    Private Sub dgvSummary_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvSummary.Scroll
        Try
            If _summary Is Nothing OrElse _summary.IsDone OrElse _isScrollSending Then Exit Sub
            If dgvSummary.FirstDisplayedScrollingRowIndex + dgvSummary.DisplayedRowCount(False) >= dgvSummary.Rows.Count Then RequestSummary(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Painting"
    Private Sub dgvSummary_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvSummary.CellPainting
        Try
            If e.RowIndex < 0 OrElse e.ColumnIndex <> 0 Then Exit Sub
            Dim row As DataGridViewRow = dgvSummary.Rows(e.RowIndex)
            Dim g As Graphics = e.Graphics
            Dim bounds As Rectangle = e.CellBounds
            Dim level As Integer = CInt(row.Cells(GridEnum.Level).Value)
            Dim kind As String = CStr(row.Cells(GridEnum.Kind).Value)
            Dim hover As Boolean = (e.RowIndex = _hoverRow)
            If level = 0 Then
                ReportCardPainter.DrawTableRow(g, bounds, row.Selected, hover)
            Else
                ReportCardPainter.DrawChildRow(g, bounds, level, row.Selected, hover)
            End If
            Dim x As Integer = ReportCardPainter.ChildTextLeft(bounds, level + 1)
            Dim centerY As Integer = bounds.Top + bounds.Height \ 2
            If (kind = ChatSummaryType.USER AndAlso level < 2 AndAlso Not IsLeafMember(row)) OrElse (kind = ChatSummaryType.CHATROOM AndAlso level = 0) Then
                ReportCardPainter.DrawChevron(g, New Point(x - 10, centerY), CBool(row.Cells(GridEnum.Expanded).Value), ReportCardStyle.CaptionColor)
            End If
            Dim name As String = CStr(row.Cells(GridEnum.Name).Value)
            If kind <> DAY_ROW Then
                Dim avatar As New Rectangle(x, centerY - ReportCardPainter.TABLE_AVATAR_SIZE \ 2, ReportCardPainter.TABLE_AVATAR_SIZE, ReportCardPainter.TABLE_AVATAR_SIZE)
                ReportCardPainter.DrawAvatar(g, avatar, Nothing, name, ReportCardPainter.AvatarSmallFont)
                x = avatar.Right + ReportCardPainter.TABLE_CELL_PAD
            End If
            ' Files, received and sent counts from the right edge inward, each in its colour.
            Dim right As Integer = bounds.Right - ReportCardPainter.TABLE_PAD_RIGHT
            For Each count As Tuple(Of Object, String, Color) In {Tuple.Create(row.Cells(GridEnum.Files).Value, "Files", ReportCardStyle.FilesColor),
                                                                 Tuple.Create(row.Cells(GridEnum.Received).Value, "Received", ReportCardStyle.ReceivedColor),
                                                                 Tuple.Create(row.Cells(GridEnum.Sent).Value, "Sent", ReportCardStyle.SentColor)}
                Dim text As String = String.Format("{0} {1}", count.Item1, ChangeLanguageForText(count.Item2))
                Dim width As Integer = TextRenderer.MeasureText(g, text, ReportCardPainter.RowFont).Width
                TextRenderer.DrawText(g, text, ReportCardPainter.RowFont, New Rectangle(right - width, bounds.Top, width, bounds.Height), count.Item3, ReportCardPainter.FLAGS_RIGHT)
                right -= width + ReportCardPainter.TABLE_CELL_PAD
            Next
            Dim textBox As New Rectangle(x, bounds.Top, Math.Max(0, right - x), bounds.Height)
            TextRenderer.DrawText(g, HttpHtmlDecode(name), If(level = 0, ReportCardPainter.RowBoldFont, ReportCardPainter.RowFont), textBox, ReportCardStyle.TitleColor, ReportCardPainter.FLAGS)
            e.Handled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvSummary_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvSummary.CellMouseMove
        If e.RowIndex = _hoverRow Then Exit Sub
        Dim old As Integer = _hoverRow
        _hoverRow = e.RowIndex
        If old >= 0 AndAlso old < dgvSummary.Rows.Count Then dgvSummary.InvalidateRow(old)
        If _hoverRow >= 0 Then dgvSummary.InvalidateRow(_hoverRow)
    End Sub
#End Region

    Private Sub ChatLogReport_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            RemoveHandlers()
            CloseCentralLog()
            dgvSummary.Rows.Clear()
            _summary = Nothing
            _groupsRooms = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
