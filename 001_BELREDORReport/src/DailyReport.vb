' Shows a work-time report: it asks the server for per-user daily login, logout, working and break
' figures for a date preset or custom range, filtered to the current user or to a department. The
' figures appear in a grid with a summary strip above it. Requests go out through
' RequestDailyReport. Replies arrive on a shared event, are marshalled to the UI thread, checked
' against the current filter, and appended page by page as the user scrolls or resizes. Only one
' grid column is visible, and each row is painted into it by hand as either a card or a day
' caption; the hidden columns hold the values that painting, the summary tiles and the CSV export
' read. Tag values on the two combos keep their change handlers idle until the lists are filled,
' and the handlers added in Load are removed when the form closes.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text
Imports OM.Common
Imports OM.Plugin.PluginHost
Imports OM.User

Public Class DailyReport

    ''' <summary>
    ''' Runs before Load and sends no request; it only sets the layout and which tab starts
    ''' selected, which ToggleDepartment reads straight away and LoadDates reads later. A title
    ''' width larger than the label's own turns AutoSize off so the label takes that width.
    ''' </summary>
    Public Sub New(groupsRooms As ReportGroupsRooms, Optional isMyTabSelected As Boolean = False, Optional centralLogTitleWidth As Integer = 0)
        Try
            InitializeComponent()
            ' Load checks this to decide whether departments are loaded at once or only after
            ' OnReceivedGroupsRooms supplies them.
            _groupsRooms = groupsRooms
            If centralLogTitleWidth > lblTitle.Width Then
                lblTitle.AutoSize = False
                lblTitle.Width = centralLogTitleWidth
            End If
            If isMyTabSelected Then
                ctlReportTab.IsMyWorkTimeTabSelected = True
            Else
                ctlReportTab.IsAllWorkTimeTabSelected = True
            End If
            ToggleDepartment()
            EnforceFilterRowHeights()
            ' The clip region is built from the picker's current pixel size, so the SizeChanged
            ' hooks below rebuild it whenever the picker is resized.
            ApplyInsetRoundedRegion(dtpCustomDate1, 4)
            ApplyInsetRoundedRegion(dtpCustomDate2, 4)
            AddHandler dtpCustomDate1.SizeChanged, Sub() ApplyInsetRoundedRegion(dtpCustomDate1, 4)
            AddHandler dtpCustomDate2.SizeChanged, Sub() ApplyInsetRoundedRegion(dtpCustomDate2, 4)
            ThemedDateTimePicker.HookFocusBorder(dtpCustomDate1, pnlDateFrom)
            ThemedDateTimePicker.HookFocusBorder(dtpCustomDate2, pnlDateTo)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The shared EventHandlers events are unhooked first, so replies raised after close no longer
    ''' reach this form. The cached photos are disposed here because GetUserPhoto creates its own
    ''' Bitmap copies for the cache.
    ''' </summary>
    Private Sub DailyReport_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            RemoveHandlers()
            If _slimScrollDaily IsNot Nothing Then
                _slimScrollDaily.Detach()
                _slimScrollDaily.Dispose()
                _slimScrollDaily = Nothing
            End If
            dgvDailyReport.Rows.Clear()
            For Each img As Image In _photoCache.Values
                If img IsNot Nothing Then img.Dispose()
            Next
            _photoCache.Clear()
            _dailySummary = Nothing
            _groupsRooms = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Grid column indexes, in column order. Cells are read and written by these values, and
    ''' DoExport walks them in this order to lay out its totals row, so the order has to match the
    ''' grid's columns.
    ''' </summary>
    Friend Enum GridEnum
        [Date]
        UserName
        LoginTime
        LogoutTime
        WorkingDuration
        BreakDuration
    End Enum

    Friend Enum CsvStatusHistoryEnum
        UserID
        StatusHistoryDate
        DisplayName
        Status
        Network
        Device
        IsMobile
    End Enum

    ''' <summary>
    ''' The order matters. Language, tab state and grid setup run before LoadDates, so the presets
    ''' are translated and picked per tab. AddHandlers runs after LoadDates, so filling the date
    ''' combo sends no request. With no groups data, only users who are neither admin nor manager
    ''' get a request here; the others get their first report from LoadDepartments once
    ''' OnReceivedGroupsRooms delivers the groups.
    ''' </summary>
    Private Sub StatusHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ToggleCustomRange()
            ChangeLanguage()
            ToggleReportTab()
            InitSlimScrollBar()
            SetupTableList()
            SetupHeadStrip()
            lblNoRecords.Glyph = ReportEmptyState.EmptyGlyph.Clock
            lblNoRecords.AttachTo(dgvDailyReport)
            LoadDates()
            AddHandlers()

            If _groupsRooms IsNot Nothing Then
                LoadDepartments()
            Else
                If Not PLUGIN_HOST.IsAmAdmin AndAlso Not PLUGIN_HOST.IsAmManager Then
                    RequestDailyReport()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, the designer texts stay as they are.
            If PLUGIN_HOST.LanguageCount = 0 Then Exit Sub
            lblTitle.Text = ChangeLanguageForText("WorkTime Report")
            lblNoRecords.Text = ChangeLanguageForText("There is no information to display.")
            lblLoading.Text = ChangeLanguageForText("Loading...")
            btnGo.Text = ChangeLanguageForText("Apply")
            ToolTip1.SetToolTip(lblExport, ChangeLanguageForText("Export to CSV"))
            ctlReportTab.lblAllChats.Text = ChangeLanguageForText("All Chats")
            ctlReportTab.lblMyChat.Text = ChangeLanguageForText("My Chat")
            ctlReportTab.lblAllWorkTime.Text = ChangeLanguageForText("All WorkTime")
            ctlReportTab.lblMyWorkTime.Text = ChangeLanguageForText("My WorkTime")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleReportTab()
        Try
            ' A user who is neither admin nor manager is moved to the My WorkTime tab before
            ' AuthorizeTabs runs.
            If Not PLUGIN_HOST.IsAmAdmin AndAlso Not PLUGIN_HOST.IsAmManager Then ctlReportTab.IsMyWorkTimeTabSelected = True
            ctlReportTab.AuthorizeTabs()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub InitSlimScrollBar()
        Try
            ' One scrollbar is created per Load; FormClosed detaches and disposes it.
            Me._slimScrollDaily = New OM.Common.SlimGridScrollBar()
            Me._slimScrollDaily.UseTheme = OM.Common.Template.IS_DARK_THEME
            Me._slimScrollDaily.AutoHide = True
            Me._slimScrollDaily.ThumbWidth = 8
            Me._slimScrollDaily.Attach(Me.dgvDailyReport)
        Catch ex As Exception
            LogData("InitSlimScrollBar", ex)
        End Try
    End Sub

    Private Sub SetupTableList()
        Try
            dgvDailyReport.EnableHeadersVisualStyles = False

            dgvDailyReport.ColumnHeadersVisible = True
            dgvDailyReport.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            dgvDailyReport.ColumnHeadersHeight = 30
            dgvDailyReport.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None

            dgvDailyReport.RowTemplate.Height = 34
            dgvDailyReport.AllowUserToResizeColumns = False
            dgvDailyReport.AllowUserToResizeRows = False
            dgvDailyReport.CellBorderStyle = DataGridViewCellBorderStyle.None

            dgvDailyReport.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgvDailyReport.MultiSelect = False
            ' Only column 0 stays visible and fills the width. dgvDailyReport_CellPainting draws
            ' the whole row inside it, so the other columns only carry values.
            For Each col As DataGridViewColumn In dgvDailyReport.Columns
                col.Visible = col.Index = 0
                col.SortMode = DataGridViewColumnSortMode.NotSortable
            Next

            dgvDailyReport.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Moddoublebuffer.DoubleBuffered(dgvDailyReport)
            ApplyTheme()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The selection colours equal the normal colours, so the grid's built-in highlight never
    ''' shows; DrawTableRow is given row.Selected and draws the selected look itself.
    ''' </summary>
    Private Sub ApplyTheme()
        Try
            Me.BackColor = Template.LEFT_BG_COLOR

            pnlStatus.BackColor = Template.LEFT_BG_COLOR
            pnlUserSearch.BackColor = Template.LEFT_BG_COLOR
            pnlTab.BackColor = Template.LEFT_BG_COLOR
            lblTitle.ForeColor = Template.FORE_COLOR

            lblNoRecords.ApplyTheme()
            ctlReportTab.ApplyTheme()

            ' On the first call this creates the pill filters; on later theme passes it only
            ' re-themes them.
            StyleFilterRow()

            dgvDailyReport.BackgroundColor = Template.LEFT_BG_COLOR
            dgvDailyReport.GridColor = Template.LEFT_BG_COLOR
            dgvDailyReport.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvDailyReport.DefaultCellStyle.ForeColor = Template.FORE_COLOR
            dgvDailyReport.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvDailyReport.DefaultCellStyle.SelectionForeColor = Template.FORE_COLOR
            dgvDailyReport.ColumnHeadersDefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvDailyReport.ColumnHeadersDefaultCellStyle.ForeColor = ReportCardStyle.CaptionColor
            dgvDailyReport.ColumnHeadersDefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvDailyReport.ColumnHeadersDefaultCellStyle.SelectionForeColor = ReportCardStyle.CaptionColor

            If _slimScrollDaily IsNot Nothing Then
                _slimScrollDaily.UseTheme = Template.IS_DARK_THEME
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private _groupsRooms As ReportGroupsRooms
    ''' <summary>
    ''' Builds the department list with a leading "All Departments" entry, binds it, then sets Tag
    ''' to "1" and sends one request for the bound selection. On the first call Tag is not yet "1",
    ''' so the selection changes caused by binding send no request of their own. Once Tag is "1",
    ''' cboDepartment_SelectedValueChanged and the resize paging in DailyReport_SizeChanged become
    ''' active.
    ''' </summary>
    Private Sub LoadDepartments()
        Try
            Dim departs = _groupsRooms.Departments
            Dim valueDetails As List(Of ReportValueDetails) = departs.Select(Function(t) New ReportValueDetails With {.Key = t, .Value = t}).ToList()
            valueDetails.Insert(0, New ReportValueDetails With {.Key = "", .Value = "-- All Departments --"})

            cboDepartment.CBox.DataSource = Nothing
            cboDepartment.CBox.Items.Clear()
            cboDepartment.CBox.DisplayMember = "Value"
            cboDepartment.CBox.ValueMember = "Key"
            cboDepartment.CBox.DataSource = valueDetails

            cboDepartment.Tag = "1"
            RequestDailyReport()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for groups data that arrives after the form is built. It replaces the stored
    ''' groups and rebuilds the department list, which also sends a fresh request.
    ''' </summary>
    Public Sub OnReceivedGroupsRooms(groupsRooms As ReportGroupsRooms)
        Try
            _groupsRooms = groupsRooms
            LoadDepartments()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the presets in a fixed order with Today at index 0; OnReportTabChanged and WiderPreset
    ''' depend on that order. The My WorkTime tab starts on Last 7 Days and the other tab on Today.
    ''' Tag is set last because cboDate_SelectedValueChanged does nothing while Tag is empty.
    ''' </summary>
    Private Sub LoadDates()
        Try
            Dim daysText As New List(Of String)
            daysText.AddRange(New String() {ChangeLanguageForText(DaysTextType.TODAY), ChangeLanguageForText(DaysTextType.YESTERDAY), ChangeLanguageForText(DaysTextType.LAST_7_DAYS)})
            daysText.AddRange(New String() {ChangeLanguageForText(DaysTextType.LAST_30_DAYS), ChangeLanguageForText(DaysTextType.THIS_MONTH), ChangeLanguageForText(DaysTextType.LAST_MONTH)})
            daysText.Add(ChangeLanguageForText(DaysTextType.CUSTOM_RANGE))

            cboDate.CBox.Items.Clear()
            For Each dayText In daysText
                cboDate.CBox.Items.Add(dayText)
            Next
            If ctlReportTab.IsMyWorkTimeTabSelected Then
                Set7DaysToMyTab()
            Else
                cboDate.CBox.SelectedIndex = 0
            End If
            cboDate.Tag = "1"
        Catch ex As Exception
            MsgBox(ex.Message)
            LogData("LoadUsers", ex)
        End Try
    End Sub

    Private Sub Set7DaysToMyTab()
        Try
            ' Selection works by matching the translated text, so this needs the same
            ' ChangeLanguageForText result that LoadDates added. The selection change fires
            ' cboDate_SelectedValueChanged once handlers are attached.
            cboDate.CBox.SelectedItem = ChangeLanguageForText(DaysTextType.LAST_7_DAYS)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every reply. When the server's summary sets IsMaxUsers, it drops the three
    ''' longest presets, matching the seven-day limit that dtpCustomDate1_ValueChanged puts on
    ''' custom ranges.
    ''' </summary>
    Private Sub RemoveMaxDates()
        Try
            ' Tag "2" records that the presets are already gone, so the removal happens only once
            ' per form.
            If Not _dailySummary.IsMaxUsers OrElse cboDate.Tag = "2" Then Exit Sub
            ' A selected range that is about to be removed is replaced by Last 7 Days first.
            If cboDate.CBox.SelectedIndex >= 0 AndAlso {ChangeLanguageForText(DaysTextType.LAST_30_DAYS), ChangeLanguageForText(DaysTextType.THIS_MONTH), ChangeLanguageForText(DaysTextType.LAST_MONTH)}.Contains(CStr(cboDate.CBox.SelectedItem)) Then Set7DaysToMyTab()
            cboDate.CBox.Items.Remove(ChangeLanguageForText(DaysTextType.LAST_30_DAYS))
            cboDate.CBox.Items.Remove(ChangeLanguageForText(DaysTextType.THIS_MONTH))
            cboDate.CBox.Items.Remove(ChangeLanguageForText(DaysTextType.LAST_MONTH))
            ' "2" is not empty, so cboDate_SelectedValueChanged keeps handling changes after the
            ' trim.
            cboDate.Tag = "2"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pairs with RemoveHandlers, which FormClosed calls; each subscription added here has to be
    ''' removed there.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler EventHandlers.ReceivedDailyReportSummary, AddressOf OnThreadReceivedDailyReportSummary
            AddHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
            AddHandler cboDate.CBox.SelectedValueChanged, AddressOf cboDate_SelectedValueChanged
            AddHandler cboDepartment.CBox.SelectedValueChanged, AddressOf cboDepartment_SelectedValueChanged
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.ReceivedDailyReportSummary, AddressOf OnThreadReceivedDailyReportSummary
            RemoveHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
            RemoveHandler cboDate.CBox.SelectedValueChanged, AddressOf cboDate_SelectedValueChanged
            RemoveHandler cboDepartment.CBox.SelectedValueChanged, AddressOf cboDepartment_SelectedValueChanged
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the handling onto the form's UI thread, so grid and label changes happen
    ''' there and the code raising the event is not blocked.
    ''' </summary>
    Private Sub OnThreadReceivedDailyReportSummary(mode As String, summaryDetails As DailySummaryDetails)
        Try
            Me.BeginInvoke(Sub()
                               OnReceivedDailyReportSummary(mode, summaryDetails)
                           End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private _isWhiteBg As Boolean
    ''' <summary>
    ''' True while a page request is outstanding. Scroll and resize paging stay off until
    ''' OnReceivedDailyReportSummary clears it.
    ''' </summary>
    Private _isScrollSending As Boolean
    ''' <summary>
    ''' Date of the last card row added. It carries over between pages, so a day split across two
    ''' pages gets only one caption row.
    ''' </summary>
    Private _prevDate As Date
    ''' <summary>
    ''' Holds the current request. After a reply it is replaced by the server's object, whose
    ''' IsDone, IsMaxUsers and IsFullLoad flags drive paging, preset trimming and export.
    ''' </summary>
    Private _dailySummary As DailySummaryDetails
    ''' <summary>
    ''' Set after the first reply; DailyReport_SizeChanged sends no paging request before that.
    ''' </summary>
    Private _isReceivedFromServer As Boolean
    Private _slimScrollDaily As SlimGridScrollBar
    ''' <summary>
    ''' After the filter check, the reply replaces _dailySummary. Its report list is then cleared so
    ''' it is not kept after the rows are built. Clearing _isScrollSending lets the next scroll or
    ''' resize ask for another page.
    ''' </summary>
    Private Sub OnReceivedDailyReportSummary(mode As String, summaryDetails As DailySummaryDetails)
        Try
            ' A late reply for an earlier filter is dropped, so it does not reach the grid cleared
            ' for the new one.
            If _dailySummary IsNot Nothing AndAlso (summaryDetails.StartDate <> _dailySummary.StartDate OrElse summaryDetails.EndDate <> _dailySummary.EndDate OrElse summaryDetails.Department <> _dailySummary.Department OrElse summaryDetails.UserID <> _dailySummary.UserID) Then Return
            _dailySummary = summaryDetails

            lblLoading.Visible = False
            Me.Cursor = Cursors.Default
            LoadStatusHistoryToGrid(summaryDetails.DailyReports)
            _dailySummary.DailyReports = Nothing
            _isScrollSending = False
            RemoveMaxDates()
            _isReceivedFromServer = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns one page of reports into grid rows and appends them. A caption row goes before the
    ''' first report of each new date. All rows are built first and added in one AddRange while the
    ''' grid is hidden. Visibility, cursor and focus are restored in Finally even if building fails.
    ''' </summary>
    Private Sub LoadStatusHistoryToGrid(dReports As List(Of DailyReportDetails))
        Dim wasVisible As Boolean = dgvDailyReport.Visible
        Dim hadFocus As Boolean = dgvDailyReport.ContainsFocus
        Try
            dgvDailyReport.SuspendLayout()
            dgvDailyReport.Visible = False
            If dReports IsNot Nothing AndAlso dReports.Count > 0 Then
                Dim rows As New List(Of DataGridViewRow)(dReports.Count)
                For Each report As DailyReportDetails In dReports
                    ' DT is parsed, moved to local time and cut to its date; that date groups the
                    ' rows and fills the Date cell.
                    Dim statusDate As Date = OM.Common.Modcommon.ConvertDateString(report.DT).ToLocalTime().Date
                    If _prevDate <> statusDate Then
                        rows.Add(BuildCaptionRow(statusDate))
                    End If

                    Dim row As New DataGridViewRow()
                    row.CreateCells(dgvDailyReport)
                    ' Card rows are 34 px high, the same figure GetScrollLimit uses to work out
                    ' how many rows fit.
                    row.Height = 34
                    row.Tag = RowKind.CARD
                    row.Cells(GridEnum.Date).Value = statusDate.ToShortDateString()
                    row.Cells(GridEnum.UserName).Value = report.UN
                    If Not String.IsNullOrEmpty(report.LT) Then
                        row.Cells(GridEnum.LoginTime).Value = ToHourMinuteString(OM.Common.Modcommon.ConvertDateString(report.LT).ToLocalTime())
                    End If
                    If Not String.IsNullOrEmpty(report.OT) Then
                        row.Cells(GridEnum.LogoutTime).Value = ToHourMinuteString(OM.Common.Modcommon.ConvertDateString(report.OT).ToLocalTime())
                    End If
                    row.Cells(GridEnum.WorkingDuration).Value = report.WD
                    row.Cells(GridEnum.BreakDuration).Value = report.BD
                    rows.Add(row)
                    ' Example: reports dated Mon, Mon, Tue give caption(Mon), card, card,
                    ' caption(Tue), card.
                    _prevDate = statusDate
                Next

                If rows.Count > 0 Then
                    dgvDailyReport.Rows.AddRange(rows.ToArray())
                End If
                ' The time window and summary strip are rebuilt from every row in the grid,
                ' including rows from earlier pages.
                RecomputeDayWindow()
                RefreshHeadStrip()
                If dgvDailyReport.Rows.Count > 0 Then
                    lblExport.Visible = True
                End If
            ElseIf dgvDailyReport.Rows.Count = 0 Then
                ShowEmptyState()
                ' The tiles of the range before are repainted as empty.
                RefreshHeadStrip()
            End If

            ' A reply to an export request carries IsFullLoad, so the CSV is written once its rows
            ' are in the grid.
            If _dailySummary.IsFullLoad Then
                DoExport()
            End If
        Catch ex As Exception
            LogData(ex)
        Finally
            lblLoading.Visible = False
            Me.Cursor = Cursors.Default
            dgvDailyReport.Visible = wasVisible
            dgvDailyReport.ResumeLayout()
            ' Focus is only given back if the grid had it before it was hidden.
            If hadFocus AndAlso dgvDailyReport.CanFocus Then
                dgvDailyReport.Focus()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Both named tabs send a fresh request after the department panel is shown or hidden; any
    ''' other tab name only toggles the panel.
    ''' </summary>
    Private Sub OnReportTabChanged(tabName As String)
        Try
            ToggleDepartment()
            Select Case tabName
                Case "CD"
                    RequestDailyReport()
                Case "MD"
                    ' Index 0 is Today, which the My WorkTime tab replaces with Last 7 Days.
                    If cboDate.CBox.SelectedIndex = 0 Then Set7DaysToMyTab()
                    RequestDailyReport()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ToggleDepartment()
        Try
            ' The department filter only applies to the All WorkTime tab, so the panel and its
            ' pill are shown only there.
            pnlDepartment.Visible = ctlReportTab.IsAllWorkTimeTabSelected
            If _pillDepartment IsNot Nothing Then _pillDepartment.SetVisible(pnlDepartment.Visible)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A fresh load (no summary yet, or isScrollLoad False) builds a new request from the current
    ''' filters and clears the grid. A scroll load reuses the existing summary object, so the reply
    ''' carries the same dates, department and user and passes the stale-reply check in
    ''' OnReceivedDailyReportSummary. isFullLoad marks a request made for export.
    ''' </summary>
    Private Sub RequestDailyReport(Optional isScrollLoad As Boolean = False, Optional isFullLoad As Boolean = False, Optional mode As String = "")
        Try
            If _dailySummary Is Nothing OrElse Not isScrollLoad Then
                _isWhiteBg = True
                _isScrollSending = False
                ' _prevDate is reset to a fixed value before each fresh load, so the next report
                ' is compared against that value rather than the last date of the old result.
                _prevDate = New Date(599266080000000000)

                _dailySummary = New DailySummaryDetails
                ' The My WorkTime tab filters by the current user ID only; the other tab sends the
                ' department combo's selected value.
                If ctlReportTab.IsMyWorkTimeTabSelected Then
                    _dailySummary.UserID = UserServices.GetCurrentUserID
                Else
                    _dailySummary.Department = CStr(cboDepartment.CBox.SelectedValue)
                End If
                Dim startDate As Date
                Dim endDate As Date
                GetDateRange(startDate, endDate)
                _dailySummary.StartDate = StringHelper.FormatDate(startDate)
                _dailySummary.EndDate = StringHelper.FormatDate(endDate)
            End If
            ' The row limit is worked out again on every request, so a grid that has been resized
            ' asks for enough rows to fill it.
            _dailySummary.ScrollLimit = GetScrollLimit()
            _dailySummary.IsScrollLoad = isScrollLoad
            _dailySummary.IsFullLoad = isFullLoad
            _dailySummary.DailyReports = Nothing
            lblLoading.Visible = True
            lblLoading.BringToFront()

            If Not isScrollLoad Then
                lblExport.Visible = False
                lblNoRecords.Visible = False
                dgvDailyReport.Rows.Clear()
                lblNoRecords.Visible = False
            End If

            ' DoEvents pumps pending messages so the loading label is painted before the request
            ' call; other queued UI events can also run at this point.
            Application.DoEvents()
            Actions.RequestDailyReport(_dailySummary, mode)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Number of rows to fetch per request, based on the grid's visible
    ''' height: one row per 34px, and at least 8.
    ''' </summary>
    Private Function GetScrollLimit() As Integer
        Try
            ' For a 300 px grid, 300/34 ≈ 8.8, which rounds up to 9. A 200 px grid gives 6, which
            ' is raised to 8. If the calculation throws, 12 is used.
            Return Math.Max(8, CInt(Math.Ceiling(dgvDailyReport.Height / 34.0)))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return 12
    End Function

    ''' <summary>
    ''' Fills the empty-state panel with the preset name, the date range and, on the All WorkTime
    ''' tab, the department, and offers a wider preset as its action.
    ''' </summary>
    Private Sub ShowEmptyState()
        Try
            Dim startDate As Date, endDate As Date
            GetDateRange(startDate, endDate)

            Const sep As String = " – "
            Dim rangeText As String
            ' A single day shows one full date. A range within one year states the year only at
            ' the end, like "d MMM – d MMM yyyy". A range across years shows the year on both
            ' ends.
            If startDate = endDate Then
                rangeText = startDate.ToString("d MMM yyyy")
            ElseIf startDate.Year = endDate.Year Then
                rangeText = startDate.ToString("d MMM") & sep & endDate.ToString("d MMM yyyy")
            Else
                rangeText = startDate.ToString("d MMM yyyy") & sep & endDate.ToString("d MMM yyyy")
            End If

            ' The left filter card is only authoritative when no custom range
            ' is picked; otherwise the range text already is the date.
            Dim filterDate As String = If(IsCustomRangeSelected(), String.Empty, Convert.ToString(cboDate.CBox.SelectedItem))

            Dim department As String = String.Empty
            If ctlReportTab.IsAllWorkTimeTabSelected Then
                department = Convert.ToString(cboDepartment.CBox.SelectedValue)
            End If

            lblNoRecords.Detail = ReportEmptyState.JoinDetail(filterDate, rangeText, department)
            ' An empty result from WiderPreset gives the panel no action text.
            lblNoRecords.ActionText = WiderPreset()
            lblNoRecords.Visible = True
            lblNoRecords.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Suggests the next wider preset: Today or Yesterday leads to Last 7 Days, and Last 7 Days
    ''' leads to Last 30 Days. Any other selection returns an empty string.
    ''' </summary>
    Private Function WiderPreset() As String
        Dim current = cboDate.CBox.SelectedItem
        If current Is Nothing Then Return String.Empty

        Dim target = String.Empty
        Select Case current.ToString()
            Case ChangeLanguageForText(DaysTextType.TODAY), ChangeLanguageForText(DaysTextType.YESTERDAY)
                target = ChangeLanguageForText(DaysTextType.LAST_7_DAYS)
            Case ChangeLanguageForText(DaysTextType.LAST_7_DAYS)
                target = ChangeLanguageForText(DaysTextType.LAST_30_DAYS)
        End Select

        ' The Contains check is needed because RemoveMaxDates may already have removed Last 30
        ' Days.
        If target <> String.Empty AndAlso cboDate.CBox.Items.Contains(target) Then
            Return target
        End If
        Return String.Empty
    End Function

    Private Sub lblNoRecords_ActionClick(sender As Object, e As EventArgs) Handles lblNoRecords.ActionClick
        Try
            Dim preset = WiderPreset()
            If preset <> String.Empty Then
                ' Changing the selection fires cboDate_SelectedValueChanged, which sends the new
                ' request.
                cboDate.CBox.SelectedItem = preset
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the date part of the export file name: one "ddMMMyyyy" date for a single day, or
    ''' "start-end" for a range. Returns Nothing if working out the range fails.
    ''' </summary>
    Private Function GetDateRangeFileName() As String
        Try
            Dim startDate As Date, endDate As Date
            GetDateRange(startDate, endDate)
            If startDate = endDate Then
                Return startDate.ToString("ddMMMyyyy")
            Else
                Return String.Format("{0}-{1}", startDate.ToString("ddMMMyyyy"), endDate.ToString("ddMMMyyyy"))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows or hides the custom-range controls. Presets send a request at once; a custom range
    ''' waits for btnGo_Click.
    ''' </summary>
    Private Sub cboDate_SelectedValueChanged(sender As Object, e As EventArgs)
        Try
            If String.IsNullOrEmpty(cboDate.Tag) Then Exit Sub
            ToggleCustomRange()
            If Not IsCustomRangeSelected() Then
                RequestDailyReport()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ToggleCustomRange()
        Try
            Dim isCustom As Boolean = IsCustomRangeSelected()
            pnlDateRange.Visible = isCustom
            btnGo.Visible = isCustom
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks both the English constant and its translation, because the combo holds the translated
    ''' text.
    ''' </summary>
    Private Function IsCustomRangeSelected() As Boolean
        Dim selected = cboDate.CBox.SelectedItem
        If selected Is Nothing Then Return False
        Dim daysText As String = selected.ToString
        Return daysText = DaysTextType.CUSTOM_RANGE _
        OrElse daysText = ChangeLanguageForText(DaysTextType.CUSTOM_RANGE)
    End Function

    Private Sub cboDepartment_SelectedValueChanged(sender As Object, e As EventArgs)
        Try
            ' Department changes are ignored until LoadDepartments has set Tag to "1".
            If CStr(cboDepartment.Tag) <> "1" Then Exit Sub
            RequestDailyReport()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only acts once a reply has set IsMaxUsers. A custom range wider than 7 days is pulled in by
    ''' moving the other picker.
    ''' </summary>
    Private Sub dtpCustomDate1_ValueChanged(sender As Object, e As EventArgs) Handles dtpCustomDate1.ValueChanged, dtpCustomDate2.ValueChanged
        Try
            If _dailySummary Is Nothing OrElse Not _dailySummary.IsMaxUsers Then Exit Sub
            Dim fromDate As Date = dtpCustomDate1.Value.Date
            Dim toDate As Date = dtpCustomDate2.Value.Date
            ' Example: from the 1st to the 10th is 9 days. Changing the From picker moves To to
            ' the 7th. Setting that value fires this handler again, but the new 6-day gap is
            ' within the limit, so nothing more changes.
            If DateDiff(DateInterval.Day, fromDate, toDate) > 7 Then
                If DirectCast(sender, DateTimePicker).Name = dtpCustomDate1.Name Then
                    dtpCustomDate2.Value = fromDate.AddDays(6)
                Else
                    dtpCustomDate1.Value = toDate.AddDays(-6)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvDailyReport_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvDailyReport.Scroll
        Try
            ' No page is requested while one is already outstanding or once the server has
            ' reported IsDone.
            If _isScrollSending OrElse _dailySummary.IsDone Then Exit Sub
            Dim cl = dgvDailyReport.DisplayedRowCount(True)
            ' Example: the first shown row is 10 and 9 rows are shown; 19 reaches a RowCount of
            ' 19, so the last row is on screen and the next page is fetched.
            If dgvDailyReport.FirstDisplayedScrollingRowIndex + cl >= dgvDailyReport.RowCount Then
                _isScrollSending = True
                RequestDailyReport(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function ToHourMinuteString(dt As DateTime) As String
        Try
            ' The invariant culture keeps the AM/PM markers fixed, whatever the user's culture.
            ' CellMinutes later parses this text back into minutes.
            Return dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A taller window can leave room below the loaded rows. Once the first reply has arrived and
    ''' more pages remain, a resize asks for another page to fill the space; the department Tag
    ''' check keeps this off until LoadDepartments has run.
    ''' </summary>
    Private Sub DailyReport_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        Try
            RefreshHeadStrip()
            If Not _isReceivedFromServer OrElse _isScrollSending OrElse _dailySummary Is Nothing OrElse _dailySummary.IsDone OrElse CStr(cboDepartment.Tag) <> "1" Then Exit Sub
            _isScrollSending = True
            RequestDailyReport(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' English keys for the date presets. The combo stores their ChangeLanguageForText results, so
    ''' every comparison with combo items uses the translated form.
    ''' </summary>
    Private NotInheritable Class DaysTextType
        Public Const TODAY As String = "Today"
        Public Const YESTERDAY As String = "Yesterday"
        Public Const LAST_7_DAYS As String = "Last 7 Days"
        Public Const LAST_30_DAYS As String = "Last 30 Days"
        Public Const THIS_MONTH As String = "This Month"
        Public Const LAST_MONTH As String = "Last Month"
        Public Const CUSTOM_RANGE As String = "Custom Range"
    End Class

    ''' <summary>
    ''' Sets fixed sizes for the two combos and centres them vertically in their parents using
    ''' integer division. Example: a 58 px parent and a 26 px combo give Top = 16. A negative result
    ''' is clamped to 0.
    ''' </summary>
    Private Sub EnforceFilterRowHeights()
        Try
            cboDate.Size = New Size(130, 26)
            cboDepartment.Size = New Size(220, 26)

            cboDate.Top = Math.Max(0, (cboDate.Parent.ClientSize.Height - cboDate.Height) \ 2)
            cboDepartment.Top = Math.Max(0, (cboDepartment.Parent.ClientSize.Height - cboDepartment.Height) \ 2)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clips the control to a rounded rectangle inset 2 px on every side. Example: a 120×26 picker
    ''' with radius 4 gives w=116, h=22, d=8, so the corner arcs start at (2,2), (110,2), (110,16)
    ''' and (2,16). Controls 4 px or smaller in either dimension are left as they are.
    ''' </summary>
    Private Sub ApplyInsetRoundedRegion(ctrl As Control, radius As Integer)
        If ctrl Is Nothing OrElse ctrl.Width <= 4 OrElse ctrl.Height <= 4 Then Return

        Dim w As Integer = ctrl.Width - 4
        Dim h As Integer = ctrl.Height - 4
        Dim d As Integer = radius * 2

        Using gp As New GraphicsPath()
            gp.AddArc(2, 2, d, d, 180, 90)
            gp.AddArc(2 + w - d, 2, d, d, 270, 90)
            gp.AddArc(2 + w - d, 2 + h - d, d, d, 0, 90)
            gp.AddArc(2, 2 + h - d, d, d, 90, 90)
            gp.CloseFigure()

            ctrl.Region = New Region(gp)
        End Using
    End Sub

    ''' <summary>
    ''' Called from ApplyTheme, so it runs at setup and on every theme change. Both pills are
    ''' created together on the first call and only re-themed on later calls.
    ''' </summary>
    Private Sub StyleFilterRow()
        Try
            If _pillDate Is Nothing Then
                _pillDate = PillFilter.Attach(cboDate, False, "")
                _pillDepartment = PillFilter.Attach(cboDepartment, True, ChangeLanguageForText("Dept"))
                _pillDate.CenterOn(FILTER_ROW_MID)
                _pillDepartment.CenterOn(FILTER_ROW_MID)
            Else
                _pillDate.ApplyTheme()
                _pillDepartment.ApplyTheme()
            End If

            StyleApplyButton()
            StyleExportButton()
            lblLoading.ApplyTheme()

            lblDateSep.ForeColor = ReportCardStyle.CaptionColor
            lblDateSep.BackColor = Template.LEFT_BG_COLOR

            For Each p As RoundedPanel In New RoundedPanel() {pnlDateFrom, pnlDateTo}
                p.FillColor = Template.BACKGROUND_COLOR
                p.BorderColor = Template.EDIT_BORDER_COLOR
            Next

            For Each p As ThemedDateTimePicker In New ThemedDateTimePicker() {dtpCustomDate1, dtpCustomDate2}
                p.ApplyTheme()
            Next

            For Each c As Control In New Control() {pnlDate, pnlDepartment, pnlGo, pnlDateRange}
                If c IsNot Nothing Then c.BackColor = Template.LEFT_BG_COLOR
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Both painters draw the header rule; the title label repeats it over its own area so the line
    ''' is not broken where the label covers the panel.
    ''' </summary>
    Private Sub pnlTab_Paint(sender As Object, e As PaintEventArgs) Handles pnlTab.Paint
        ReportTab.PaintHeaderRule(pnlTab, e, pnlTab.Padding.Bottom)
    End Sub

    Private Sub lblTitle_Paint(sender As Object, e As PaintEventArgs) Handles lblTitle.Paint
        ReportTab.PaintHeaderRuleOnChild(lblTitle, pnlTab, e)
    End Sub
    ''' <summary>
    ''' Vertical centre line of the filter row. The pills, the Apply button and the export button
    ''' are all centred on it.
    ''' </summary>
    Private Const FILTER_ROW_MID As Integer = 29
    Private Const FILTER_ROW_PAD_RIGHT As Integer = 10
    Private Const APPLY_PAD_X As Integer = 18
    Private Const APPLY_MIN_WIDTH As Integer = 74

    ''' <summary>
    ''' GetColumns, RenderHeadRow and RenderTableRow write these same values out as plain numbers.
    ''' </summary>
    Private Const COL_USER As Integer = 230
    Private Const COL_TIME As Integer = 110
    Private Const COL_WORKED As Integer = 100
    Private Const COL_BREAK As Integer = 104
    Private Const BAR_GAP As Integer = 14
    Private Const BAR_MIN As Integer = 90
    Private Const BAR_HEIGHT As Integer = 8
    Private Const TILE_HEIGHT As Integer = 56
    Private Const TILE_WIDTH As Integer = 168
    Private Const TILE_GAP As Integer = 10
    Private Const AXIS_HEIGHT As Integer = 18

    Private _pillDate As PillFilter
    Private _pillDepartment As PillFilter

    ''' <summary>
    ''' Sizes the Apply button to its translated text. Example: text 40 px wide needs 40 + 36 = 76
    ''' px, which beats the 74 px minimum. The button is centred on the filter row (29 − 28\2 = 15),
    ''' and pnlGo is widened to the button's right edge plus 10 px.
    ''' </summary>
    Private Sub StyleApplyButton()
        Try
            btnGo.Text = ChangeLanguageForText("Apply")
            btnGo.PillShape = True
            btnGo.FillColor = Template.SELECT_BLUE_COLOR
            btnGo.BorderColor = Template.SELECT_BLUE_COLOR
            btnGo.BorderWidth = 0
            btnGo.ForeColor = Color.White
            btnGo.Font = New Font("Segoe UI", 9.0!, FontStyle.Regular)
            Dim tw As Integer = TextRenderer.MeasureText(btnGo.Text, btnGo.Font).Width
            btnGo.Size = New Size(Math.Max(APPLY_MIN_WIDTH, tw + APPLY_PAD_X * 2), 28)
            btnGo.Top = FILTER_ROW_MID - btnGo.Height \ 2
            pnlGo.Width = btnGo.Left + btnGo.Width + FILTER_ROW_PAD_RIGHT

            ' StyleFilterRow runs on every theme pass, so this flag keeps the hover handlers from
            ' being added more than once.
            If Not _applyHoverHooked Then
                _applyHoverHooked = True
                AddHandler btnGo.MouseEnter, Sub() btnGo.FillColor = ReportCardStyle.Blend(Template.SELECT_BLUE_COLOR, Color.White, 0.14F)
                AddHandler btnGo.MouseLeave, Sub() btnGo.FillColor = Template.SELECT_BLUE_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private _applyHoverHooked As Boolean
    Private _toolExport As ToolIconButton

    ''' <summary>
    ''' Places the download icon button 10 px from the right edge of pnlUserSearch, centred on the
    ''' filter row. The right anchor keeps it in place when the panel is resized. If Attach returns
    ''' Nothing, styling stops here.
    ''' </summary>
    Private Sub StyleExportButton()
        Try
            If _toolExport Is Nothing Then
                _toolExport = ToolIconButton.Attach(lblExport, ToolIconButton.IconKind.Download, pnlUserSearch)
                If _toolExport Is Nothing Then Exit Sub
                _toolExport.Anchor = AnchorStyles.Top Or AnchorStyles.Right
                ToolTip1.SetToolTip(_toolExport, ChangeLanguageForText("Export to CSV"))
            End If
            _toolExport.Left = pnlUserSearch.ClientSize.Width - FILTER_ROW_PAD_RIGHT - _toolExport.Width
            _toolExport.Top = FILTER_ROW_MID - _toolExport.Height \ 2
            _toolExport.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Declared WithEvents so pnlHeadStrip_Paint is wired up as soon as SetupHeadStrip assigns the
    ''' panel.
    ''' </summary>
    Private WithEvents pnlHeadStrip As Panel

    ''' <summary>
    ''' Adds the summary strip above the grid. Its 86 px height holds the tiles (y 2 to 58) and the
    ''' hour labels drawn at y 64.
    ''' </summary>
    Private Sub SetupHeadStrip()
        Try
            pnlHeadStrip = New Panel()
            pnlHeadStrip.Dock = DockStyle.Top
            pnlHeadStrip.Height = 86
            pnlHeadStrip.BackColor = Template.LEFT_BG_COLOR
            Moddoublebuffer.DoubleBuffered(pnlHeadStrip)
            pnlStatus.Controls.Add(pnlHeadStrip)
            dgvDailyReport.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Left edges and widths, in pixels, for each painted part of a row. GetColumns fills it so the
    ''' header, the rows and the hour scale share one layout.
    ''' </summary>
    Private Structure TableColumns
        Public UserLeft As Integer
        Public UserWidth As Integer
        Public LoginLeft As Integer
        Public LogoutLeft As Integer
        Public TimeWidth As Integer
        Public BarLeft As Integer
        Public BarWidth As Integer
        Public HasBar As Boolean
        Public WorkedLeft As Integer
        Public BreakLeft As Integer
    End Structure

    Private Function ShowUserColumn() As Boolean
        Return Not ctlReportTab.IsMyWorkTimeTabSelected
    End Function

    ''' <summary>
    ''' Lays out the columns between left and right. Example: with left 2 and right 800 on the All
    ''' tab, User runs from 2 to 232, Login starts at 232, Logout at 342, Break at 696 and Worked at
    ''' 596. The bar starts at 452 with width 596 − 14 − 452 = 130. That is at least 90, so the bar
    ''' is drawn; below 90 its width is set to 0 and it is left out.
    ''' </summary>
    Private Function GetColumns(left As Integer, right As Integer) As TableColumns
        Dim c As New TableColumns()
        c.UserLeft = left
        c.UserWidth = If(ShowUserColumn(), 230, 0)
        c.TimeWidth = 110
        c.LoginLeft = left + c.UserWidth
        c.LogoutLeft = c.LoginLeft + 110
        c.BreakLeft = right - 104
        c.WorkedLeft = c.BreakLeft - 100
        c.BarLeft = c.LogoutLeft + 110
        c.BarWidth = c.WorkedLeft - 14 - c.BarLeft
        c.HasBar = c.BarWidth >= 90
        If Not c.HasBar Then c.BarWidth = 0
        Return c
    End Function

    ''' <summary>
    ''' Matches the layout of the row cells from outside the grid. A visible vertical scrollbar
    ''' takes width from the cells, so its width is subtracted, and the +2 and −8 offsets are the
    ''' same ones the painters pass to GetColumns. This keeps the hour labels over the timeline
    ''' bars.
    ''' </summary>
    Private Function ListColumns() As TableColumns
        Dim visibleRight = dgvDailyReport.Left + dgvDailyReport.Width
        If dgvDailyReport.Controls.Count > 0 Then
            For Each tControl As Control In dgvDailyReport.Controls
                If TypeOf tControl Is VScrollBar AndAlso tControl.Visible Then
                    visibleRight -= tControl.Width
                End If
            Next
        End If
        Return GetColumns(dgvDailyReport.Left + 2, visibleRight - 8)
    End Function

    Private Sub pnlHeadStrip_Paint(sender As Object, e As PaintEventArgs) Handles pnlHeadStrip.Paint
        Try
            e.Graphics.Clear(Template.LEFT_BG_COLOR)
            DrawSummaryTiles(e.Graphics)
            DrawHourScale(e.Graphics)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds four tiles from the card rows; caption rows are skipped. The My WorkTime tab counts
    ''' distinct dates and the other tab counts distinct users. Rows whose durations do not parse
    ''' are left out of the totals, and only rows with a working time count toward the average.
    ''' </summary>
    Private Sub DrawSummaryTiles(g As Graphics)
        Dim distinctDates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim distinctUsers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim topWorkTime = TimeSpan.Zero
        Dim breakWorkTime = TimeSpan.Zero
        Dim WorkingCount = 0

        For Each row As DataGridViewRow In dgvDailyReport.Rows
            If IsCaptionRow(row) Then Continue For
            distinctDates.Add(Convert.ToString(row.Cells(GridEnum.Date).Value))
            distinctUsers.Add(Convert.ToString(row.Cells(GridEnum.UserName).Value))
            Dim work As TimeSpan, break As TimeSpan
            If TimeSpan.TryParse(Convert.ToString(row.Cells(GridEnum.WorkingDuration).Value), work) Then
                topWorkTime = topWorkTime.Add(work)
                WorkingCount += 1
            End If
            If TimeSpan.TryParse(Convert.ToString(row.Cells(GridEnum.BreakDuration).Value), break) Then
                breakWorkTime = breakWorkTime.Add(break)
            End If
        Next

        Dim avgWorkTime = "-"
        If WorkingCount > 0 Then
            ' Example: working times of 8:00, 7:30 and 9:00 total 1470 minutes; 1470 / 3 = 490
            ' minutes, shown as "8:10".
            avgWorkTime = ConvertToTotalHoursMinutes(TimeSpan.FromMinutes(topWorkTime.TotalMinutes / WorkingCount))
        End If
        Dim values As String()
        Dim keys As String()
        If ctlReportTab.IsMyWorkTimeTabSelected Then
            keys = {"Days logged", "Avg working", "Total working", "Total break"}
            values = {distinctDates.Count().ToString(), avgWorkTime, ConvertToTotalHoursMinutes(topWorkTime), ConvertToTotalHoursMinutes(breakWorkTime)}
        Else
            keys = {"Users", "Avg working", "Total working", "Total break"}
            values = {distinctUsers.Count().ToString(), avgWorkTime, ConvertToTotalHoursMinutes(topWorkTime), ConvertToTotalHoursMinutes(breakWorkTime)}
        End If

        Dim x As Integer = 0
        For i As Integer = 0 To keys.Length - 1
            ' Tiles are 168 px wide with 10 px gaps, placed from the left. The loop stops at the
            ' first tile that would run past the strip's width.
            If x + TILE_WIDTH > pnlHeadStrip.Width Then Exit For
            Dim bounds As New Rectangle(x, 2, TILE_WIDTH, TILE_HEIGHT)

            Using br As New SolidBrush(ReportCardStyle.ChipBackColor)
                GraphicsHelper.FillRoundedRectangle(g, bounds, br, 8)
            End Using
            TextRenderer.DrawText(g, ChangeLanguageForText(keys(i)).ToUpper(), ReportCardPainter.TickFont, New Rectangle(bounds.X + 12, bounds.Y + 8, bounds.Width - 20, 14),
                                  ReportCardStyle.CaptionColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            TextRenderer.DrawText(g, values(i), ReportCardPainter.FigureFont, New Rectangle(bounds.X + 12, bounds.Y + 24, bounds.Width - 20, 24),
                                  ReportCardStyle.TitleColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            x += TILE_WIDTH + TILE_GAP
        Next
    End Sub

    ''' <summary>
    ''' Draws hour labels above the timeline column, spaced by ReportCardPainter.AxisStep. Nothing
    ''' is drawn when the grid is empty, the window is empty, or the layout has no room for bars.
    ''' </summary>
    Private Sub DrawHourScale(g As Graphics)
        If dgvDailyReport.Rows.Count = 0 Then Exit Sub

        Dim Span = _winEnd - _winStart
        If Span <= 0 Then Exit Sub

        Dim c As TableColumns = ListColumns()
        If Not c.HasBar Then Exit Sub


        Dim barOrigin As Integer = c.BarLeft
        Dim tickY As Integer = 64
        Dim [Step] As Integer = ReportCardPainter.AxisStep(_winStart, _winEnd)

        For m As Integer = _winStart To _winEnd Step [Step]
            Dim label As String = ReportCardPainter.HourTag(m)

            Dim sz As Size = TextRenderer.MeasureText(g, label, ReportCardPainter.TickFont,
                New Size(60, 0), TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

            ' Each label sits at its share of the bar. Example: a window from 480 to 1080 (span
            ' 600) and a 300 px bar put m = 780 at 150 px from the bar's left edge.
            Dim x As Integer = barOrigin + CInt(((m - _winStart) / Span) * c.BarWidth)

            ' The last label is right-aligned to the bar's end so it stays inside the bar's width.
            If m = _winEnd Then x = barOrigin + c.BarWidth - sz.Width

            TextRenderer.DrawText(g, label, ReportCardPainter.TickFont, New Rectangle(x, tickY, sz.Width, 14),
                ReportCardStyle.CaptionColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        Next
    End Sub

    Private Sub RefreshHeadStrip()
        Try
            If pnlHeadStrip IsNot Nothing Then pnlHeadStrip.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Caption rows keep the long date text in the Date cell. IsCaptionRow uses the tag to skip
    ''' them in summaries, in the time window and in export.
    ''' </summary>
    Private Function BuildCaptionRow(statusDate As Date) As DataGridViewRow
        Dim r As New DataGridViewRow()
        r.CreateCells(dgvDailyReport)
        r.Height = 32
        r.Tag = RowKind.CAPTION
        r.Cells(GridEnum.Date).Value = statusDate.ToString("dddd, d MMMM yyyy")
        Return r
    End Function
    ''' <summary>
    ''' Stored in DataGridViewRow.Tag to tell card rows from caption rows.
    ''' </summary>
    Private NotInheritable Class RowKind
        Public Const CARD As String = "C"
        Public Const CAPTION As String = "H"
    End Class

    Private Function IsCaptionRow(row As DataGridViewRow) As Boolean
        Return row IsNot Nothing AndAlso Convert.ToString(row.Tag) = RowKind.CAPTION
    End Function

    ''' <summary>
    ''' Minute of the day from a time cell such as "09:15 PM", giving 21×60+15 = 1275. Returns −1
    ''' for a blank or unparsable cell.
    ''' </summary>
    Private Function CellMinutes(row As DataGridViewRow, column As Integer) As Integer
        Try
            Dim s As String = Convert.ToString(row.Cells(column).Value)
            If String.IsNullOrEmpty(s) Then Return -1
            Dim dt As DateTime
            If DateTime.TryParse(s, dt) Then Return dt.Hour * 60 + dt.Minute
        Catch ex As Exception
            LogData(ex)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Total minutes from a duration cell: "7:30" gives 450. Returns 0 for a blank or unparsable
    ''' cell.
    ''' </summary>
    Private Function DurationMinutes(row As DataGridViewRow, column As Integer) As Integer
        Try
            Dim s As String = Convert.ToString(row.Cells(column).Value)
            If String.IsNullOrEmpty(s) Then Return 0
            Dim ts As TimeSpan
            If TimeSpan.TryParse(s, ts) Then Return CInt(ts.TotalMinutes)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The logout time when there is one. Otherwise the end is estimated as login plus working plus
    ''' break. Example: a login at 1320 with 180 working and 30 break minutes gives 1530, which can
    ''' run past midnight; RecomputeDayWindow caps the window at 1440. Returns −1 when there is no
    ''' login.
    ''' </summary>
    Private Function RowEndMinutes(row As DataGridViewRow) As Integer
        Dim login = CellMinutes(row, GridEnum.LoginTime)
        If login < 0 Then Return -1
        Dim logout = CellMinutes(row, GridEnum.LogoutTime)
        If logout >= 0 Then Return logout
        Return login + DurationMinutes(row, GridEnum.WorkingDuration) + DurationMinutes(row, GridEnum.BreakDuration)
    End Function

    ''' <summary>
    ''' Default window in minutes of the day, 9:00 to 19:00. It is used when the rows give no usable
    ''' range.
    ''' </summary>
    Private _winStart As Integer = 540
    Private _winEnd As Integer = 1140

    ''' <summary>
    ''' Fits the window to the earliest login and the latest end over all card rows, rounded out to
    ''' whole hours. Example: a first login at 505 and a last end at 1030 give a start of 480 and an
    ''' end of 1080. With no rows that have a login, or when last is not after first, the default
    ''' window is restored.
    ''' </summary>
    Private Sub RecomputeDayWindow()
        Try
            Dim first As Integer = 1440
            Dim last As Integer = 0
            For Each row As DataGridViewRow In dgvDailyReport.Rows
                If IsCaptionRow(row) Then Continue For
                Dim a = CellMinutes(row, GridEnum.LoginTime)
                If a < 0 Then Continue For
                Dim b = RowEndMinutes(row)
                If a < first Then first = a
                If b > last Then last = b
            Next

            If last <= first Then
                _winStart = 540
                _winEnd = 1140
                Return
            End If

            _winStart = (first \ 60) * 60
            _winEnd = CInt(Math.Ceiling(last / 60.0)) * 60
            ' An end past midnight is capped at 1440, the end of the day.
            If _winEnd > 1440 Then _winEnd = 1440
            If _winEnd - _winStart < 60 Then _winEnd = _winStart + 60
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Index of the row under the mouse, or −1 when there is none. The row painters use it to draw
    ''' the hover state.
    ''' </summary>
    Private _hoverRow As Integer = -1

    ''' <summary>
    ''' Only column 0 is painted. It is the single visible column, so the header and rows are drawn
    ''' as a whole inside it, and e.Handled stops the default cell drawing.
    ''' </summary>
    Private Sub dgvDailyReport_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvDailyReport.CellPainting
        Try
            If e.ColumnIndex <> 0 Then Return
            If e.RowIndex < 0 Then
                RenderHeadRow(e)
            Else
                RenderTableRow(e)
            End If
            e.Handled = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same GetColumns offsets as RenderTableRow so the header captions line up with the
    ''' row contents. The User caption is drawn only when the user column is shown.
    ''' </summary>
    Private Sub RenderHeadRow(e As DataGridViewCellPaintingEventArgs)
        ReportCardPainter.DrawTableHead(e.Graphics, e.CellBounds)

        Dim c As TableColumns = GetColumns(e.CellBounds.X + 2, e.CellBounds.Right - 8)
        Dim y As Integer = e.CellBounds.Y
        Dim h As Integer = e.CellBounds.Height - 1

        If c.UserWidth > 0 Then ReportCardPainter.DrawHeadCell(e.Graphics, New Rectangle(c.UserLeft + 10, y, c.UserWidth - 20, h), ChangeLanguageForText("User"), False)
        ReportCardPainter.DrawHeadCell(e.Graphics, New Rectangle(c.LoginLeft + 10, y, c.TimeWidth - 20, h), ChangeLanguageForText("Login"), False)
        ReportCardPainter.DrawHeadCell(e.Graphics, New Rectangle(c.LogoutLeft + 10, y, c.TimeWidth - 20, h), ChangeLanguageForText("Logout"), False)
        ReportCardPainter.DrawHeadCell(e.Graphics, New Rectangle(c.WorkedLeft, y, 90, h), ChangeLanguageForText("Working"), True)
        ReportCardPainter.DrawHeadCell(e.Graphics, New Rectangle(c.BreakLeft, y, 94, h), ChangeLanguageForText("Break"), True)
    End Sub

    ''' <summary>
    ''' Caption rows draw only their date text. Card rows draw the background with selected and
    ''' hover states, then each part of the row using the GetColumns layout.
    ''' </summary>
    Private Sub RenderTableRow(e As DataGridViewCellPaintingEventArgs)
        Dim row = dgvDailyReport.Rows(e.RowIndex)
        If IsCaptionRow(row) Then
            ReportCardPainter.DrawCaptionRow(e.Graphics, e.CellBounds, Convert.ToString(row.Cells(0).Value))
            Return
        End If

        ReportCardPainter.DrawTableRow(e.Graphics, e.CellBounds, row.Selected, e.RowIndex = _hoverRow)
        ' Below 120 px there is no room for the columns, so only the background is drawn.
        If e.CellBounds.Width < 120 Then Return

        Dim c As TableColumns = GetColumns(e.CellBounds.X + 2, e.CellBounds.Right - 8)
        Dim y As Integer = e.CellBounds.Y
        Dim h As Integer = e.CellBounds.Height - 1

        If c.UserWidth > 0 Then
            Dim userName As String = Convert.ToString(row.Cells(GridEnum.UserName).Value)

            Dim avatarSize As Integer = 22
            ' The 22 px avatar is centred vertically in the row, and the name text takes the rest
            ' of the user column.
            Dim avatar As New Rectangle(c.UserLeft + 10, y + (h - avatarSize) \ 2, avatarSize, avatarSize)
            ReportCardPainter.DrawAvatar(e.Graphics, avatar, GetUserPhoto(userName), userName, ReportCardPainter.AvatarSmallFont)

            Dim nameX = avatar.Right + 9
            TextRenderer.DrawText(e.Graphics, userName, ReportCardPainter.RowFont, New Rectangle(nameX, y, c.UserLeft + c.UserWidth - 10 - nameX, h),
                                  ReportCardStyle.TitleColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        End If

        Dim login As String = Convert.ToString(row.Cells(GridEnum.LoginTime).Value)
        If String.IsNullOrEmpty(login) Then login = DASH

        TextRenderer.DrawText(e.Graphics, login, ReportCardPainter.RowFont, New Rectangle(c.LoginLeft + 10, y, c.TimeWidth - 20, h),
                                ReportCardStyle.FigureColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

        Dim logout As String = Convert.ToString(row.Cells(GridEnum.LogoutTime).Value)
        Dim logoutBounds As New Rectangle(c.LogoutLeft + 10, y, c.TimeWidth - 20, h)
        ' A row with no logout is shown as still logged in, in the live colour; DrawTimeline gets
        ' the same state through its last argument.
        If String.IsNullOrEmpty(logout) Then
            TextRenderer.DrawText(e.Graphics, ChangeLanguageForText("still in"), ReportCardPainter.RowFont, logoutBounds, ReportCardStyle.LiveColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        Else
            TextRenderer.DrawText(e.Graphics, logout, ReportCardPainter.RowFont, logoutBounds, ReportCardStyle.FigureColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
        End If

        If c.HasBar Then
            Dim bar As New Rectangle(c.BarLeft, y + (h - 8) \ 2, c.BarWidth, 8)
            ' Column 2 is GridEnum.LoginTime, so the bar spans from the login time to
            ' RowEndMinutes, scaled to the current window.
            ReportCardPainter.DrawTimeline(e.Graphics, bar, CellMinutes(row, 2), RowEndMinutes(row), _winStart, _winEnd, String.IsNullOrEmpty(logout), ReportCardPainter.AxisStep(_winStart, _winEnd))
        End If

        Dim Worked As String = Convert.ToString(row.Cells(GridEnum.WorkingDuration).Value)
        If String.IsNullOrEmpty(Worked) Then Worked = DASH

        TextRenderer.DrawText(e.Graphics, Worked, ReportCardPainter.RowBoldFont, New Rectangle(c.WorkedLeft, y, 90, h),
                                ReportCardStyle.TitleColor, Color.Transparent, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.Right Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)

        Dim breaks As String = Convert.ToString(row.Cells(GridEnum.BreakDuration).Value)
        ' The break chip is right-aligned to 10 px inside the 104 px break column.
        Dim breakEnd As Integer = c.BreakLeft + 104 - 10
        If String.IsNullOrEmpty(breaks) Then
            ReportCardPainter.DrawChipRight(e.Graphics, DASH, breakEnd, y + h \ 2, True)
        Else
            ReportCardPainter.DrawChipRight(e.Graphics, breaks, breakEnd, y + h \ 2, False)
        End If
    End Sub

    Private Shared ReadOnly DASH As String = "–"
    ''' <summary>
    ''' Photos by user name, matched without regard to case. Empty results are cached too, and
    ''' FormClosed disposes the images.
    ''' </summary>
    Private _photoCache As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Finds the user by name in the user list, loads that user's photo file once, and caches the
    ''' result. A missing file or a failed load caches Nothing, so later paints do not search again.
    ''' </summary>
    Private Function GetUserPhoto(userName As String) As Image
        Try
            If String.IsNullOrEmpty(userName) Then Return Nothing
            If _photoCache.ContainsKey(userName) Then Return _photoCache(userName)

            Dim photo As Image = Nothing
            Dim path As String = UserServices.GetUserPhotoPath(UserServices.GetUserList().FirstOrDefault(Function(u) String.Equals(u.Name, userName, StringComparison.OrdinalIgnoreCase)), userName)

            If Not String.IsNullOrEmpty(path) AndAlso File.Exists(path) Then
                ' The image is copied into a new Bitmap so the file stream can be closed; an image
                ' read with Image.FromStream needs its stream kept open.
                Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                    Using s = Image.FromStream(fs)
                        photo = New Bitmap(s)
                    End Using
                End Using
            End If
            _photoCache(userName) = photo
            Return photo
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Only the row the mouse left and the row it entered are repainted, so moving within one row
    ''' costs no repaint.
    ''' </summary>
    Private Sub dgvDailyReport_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvDailyReport.CellMouseMove
        Try
            If _hoverRow = e.RowIndex Then Exit Sub
            Dim prevRow As Integer = _hoverRow
            _hoverRow = e.RowIndex
            If prevRow >= 0 AndAlso prevRow < dgvDailyReport.RowCount Then dgvDailyReport.InvalidateRow(prevRow)
            If _hoverRow >= 0 AndAlso _hoverRow < dgvDailyReport.RowCount Then dgvDailyReport.InvalidateRow(_hoverRow)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the hover state when the mouse leaves the grid and repaints the row that had it, if
    ''' that row still exists.
    ''' </summary>
    Private Sub dgvDailyReport_MouseLeave(sender As Object, e As EventArgs) Handles dgvDailyReport.MouseLeave
        Try
            If _hoverRow < 0 Then Exit Sub
            Dim prevRow As Integer = _hoverRow
            _hoverRow = -1
            If prevRow < dgvDailyReport.RowCount Then dgvDailyReport.InvalidateRow(prevRow)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub btnGo_Click(sender As Object, e As EventArgs) Handles btnGo.Click
        Try
            RequestDailyReport()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The export link is disabled until DoExport re-enables it. If more pages remain, the rest is
    ''' requested with IsFullLoad set, and LoadStatusHistoryToGrid calls DoExport when that reply
    ''' arrives; otherwise the grid already holds everything and is exported at once.
    ''' </summary>
    Private Sub lblExport_Click(sender As Object, e As EventArgs) Handles lblExport.Click
        Try
            lblExport.Enabled = False
            If _dailySummary.IsDone = False Then
                RequestDailyReport(True, True)
            Else
                DoExport()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            LogData("lblExport_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a CSV in this order: a header row, a totals row, then one quoted row per card row;
    ''' caption rows are left out.
    ''' </summary>
    Private Sub DoExport()
        Try
            Dim builder As New StringBuilder
            Dim gridColumns As IEnumerable(Of DataGridViewColumn) = dgvDailyReport.Columns.Cast(Of DataGridViewColumn)

            ' The header takes the HeaderText of every column, including the hidden ones, so it
            ' lines up with the full cell rows written below.
            builder.AppendLine(String.Join(",", gridColumns.Select(Function(column) $"""{column.HeaderText}""").ToArray()))

            Dim TotalWorkingTime As TimeSpan
            Dim TotalBreakTime As TimeSpan
            For Each tRow As DataGridViewRow In dgvDailyReport.Rows
                If IsCaptionRow(tRow) Then Continue For
                If Not String.IsNullOrEmpty(tRow.Cells(GridEnum.WorkingDuration).Value) Then TotalWorkingTime = TotalWorkingTime.Add(TimeSpan.Parse(tRow.Cells(GridEnum.WorkingDuration).Value))
                If Not String.IsNullOrEmpty(tRow.Cells(GridEnum.BreakDuration).Value) Then TotalBreakTime = TotalBreakTime.Add(TimeSpan.Parse(tRow.Cells(GridEnum.BreakDuration).Value))
            Next

            Dim footer As New StringBuilder
            ' The totals row follows GridEnum: empty quoted fields for the first four columns,
            ' then total working and total break. Only the last field has no trailing comma.
            For Each item In [Enum].GetValues(GetType(GridEnum))
                If item = GridEnum.WorkingDuration Then
                    footer.AppendFormat("""{0}"",", ConvertToTotalHoursMinutes(TotalWorkingTime))
                ElseIf item = GridEnum.BreakDuration Then
                    footer.AppendFormat("""{0}""", ConvertToTotalHoursMinutes(TotalBreakTime))
                Else
                    footer.Append("""""" & ",")
                End If
            Next

            builder.AppendLine(footer.ToString())
            For Each gRow As DataGridViewRow In dgvDailyReport.Rows
                If IsCaptionRow(gRow) Then Continue For
                Dim cells As IEnumerable(Of DataGridViewCell) = gRow.Cells.Cast(Of DataGridViewCell)
                builder.AppendLine(String.Join(",", cells.Select(Function(cell) """" + cell.Value + """").ToArray()))
            Next

            ' The file name starts with "My" or "All" according to the tab, followed by the date
            ' part from GetDateRangeFileName.
            Dim sfd As New SaveFileDialog With {.Filter = "CSV files (*.csv)|*.csv", .FileName = String.Format("{0}WorkTimeReport_{1}.csv", IIf(ctlReportTab.IsMyWorkTimeTabSelected, "My", "All"), GetDateRangeFileName())}
            If sfd.ShowDialog() = DialogResult.OK Then
                Using mStream As StreamWriter = New StreamWriter(sfd.FileName, False)
                    mStream.WriteLine(builder.ToString())
                End Using
            End If
            ' Cleared so later replies on this summary do not start another export.
            _dailySummary.IsFullLoad = False
        Catch ex As Exception
            LogData(ex)
        Finally
            lblExport.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Function ConvertToTotalHoursMinutes(tSpan As TimeSpan) As String
        Try
            ' Whole days are folded into the hour count. Example: 1 day, 2 hours and 5 minutes
            ' gives "26:05".
            Return String.Format("{0}:{1}", (tSpan.Days * 24) + tSpan.Hours, tSpan.Minutes.ToString("00"))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns the selected preset into a start and end date relative to today; Custom Range takes
    ''' the two pickers' dates. If nothing is selected the call throws, the error is logged, and the
    ''' caller's dates are left unchanged.
    ''' </summary>
    Private Sub GetDateRange(ByRef sDate As Date, ByRef eDate As Date)
        Try
            Dim today As Date = Now.Date
            Select Case cboDate.CBox.SelectedItem.ToString
                Case ChangeLanguageForText(DaysTextType.TODAY)
                    sDate = today
                    eDate = today
                Case ChangeLanguageForText(DaysTextType.YESTERDAY)
                    sDate = today.AddDays(-1)
                    eDate = sDate
                Case ChangeLanguageForText(DaysTextType.LAST_7_DAYS)
                    ' Last 7 Days and Last 30 Days both run from that many days before today
                    ' through today.
                    sDate = today.AddDays(-7)
                    eDate = today
                Case ChangeLanguageForText(DaysTextType.LAST_30_DAYS)
                    sDate = today.AddDays(-30)
                    eDate = today
                Case ChangeLanguageForText(DaysTextType.THIS_MONTH)
                    sDate = New Date(today.Year, today.Month, 1)
                    eDate = today
                Case ChangeLanguageForText(DaysTextType.LAST_MONTH)
                    ' On the 15th of a month, this gives the 1st of the previous month through the
                    ' last day of that month.
                    sDate = (New Date(today.Year, today.Month, 1)).AddMonths(-1)
                    eDate = sDate.AddMonths(1).AddDays(-1)
                Case ChangeLanguageForText(DaysTextType.CUSTOM_RANGE)
                    sDate = dtpCustomDate1.Value.Date
                    eDate = dtpCustomDate2.Value.Date
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
