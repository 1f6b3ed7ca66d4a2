' Shows a work-time report as a grid, filtered by date range and, on the all-users tab, by
' department, and can export it as CSV. The request path starts in RequestDailyReport: it builds a
' DailySummaryDetails filter and sends it through Actions. The reply comes back through the shared
' EventHandlers event, is marshalled onto the UI thread, and is loaded into the grid by
' LoadStatusHistoryToGrid. Further pages are requested when the grid scrolls to its end or the
' form grows, until the reply reports IsDone. Export first fetches all remaining rows when needed,
' then writes a totals row and every grid row.
Imports BELREDOR.Packet.Report
Imports BELREDOR.User
Imports BELREDOR.Common
Imports System.Globalization
Imports System.Text
Imports System.Linq
Imports System.Collections.Generic
Imports System.IO

Public Class DailyReport
    Inherits Form

#Region "Constructor"

    ''' <summary>
    ''' Departments source; while it is Nothing, Load sends no request for admins or managers until
    ''' OnReceivedGroupsRooms supplies it.
    ''' </summary>
    Private _groupsRooms As ReportGroupsRooms
    ''' <summary>
    ''' Current filter and paging state; after each reply it is replaced by the server's object, so
    ''' IsDone and IsMaxUsers come from the reply.
    ''' </summary>
    Private _dailySummary As DailySummaryDetails
    ''' <summary>
    ''' Row-shading state, carried across scroll batches so a day split over two pages keeps one
    ''' shade; reset only by a fresh request.
    ''' </summary>
    Private _isWhiteBg As Boolean
    ''' <summary>
    ''' Guard that keeps a second page request from going out while one is still pending; the reply
    ''' handler clears it.
    ''' </summary>
    Private _isScrollSending As Boolean
    ''' <summary>
    ''' Date of the last row added; 1900-01-01 is the sentinel for "no row yet", so the first row
    ''' never flips the shade.
    ''' </summary>
    Private _prevDate As Date
    ''' <summary>
    ''' Set by the first reply; size-driven page loads wait for it.
    ''' </summary>
    Private _isReceivedFromServer As Boolean

    Public Sub New(ByVal groupsRooms As ReportGroupsRooms, Optional ByVal isMyTabSelected As Boolean = False, Optional ByVal centralLogTitleWidth As Integer = 0)
        Try
            InitializeComponent()
            _groupsRooms = groupsRooms
            ' Widens the title to a caller-supplied width so it lines up with another log view; a
            ' smaller value leaves the designer width.
            If centralLogTitleWidth > lblTitle.Width Then
                lblTitle.AutoSize = False
                lblTitle.Width = centralLogTitleWidth
            End If
            If isMyTabSelected Then
                ctlReportTab.IsMyWorkTimeTabSelected = True
            Else
                ctlReportTab.IsAllWorkTimeTabSelected = True
            End If
            ' Runs before Load so the department panel already matches the preselected tab.
            ToggleDepartment()
            EnforceFilterRowHeights()
            ApplyInsetRoundedRegion(dtpCustomDate1, 4)
            ApplyInsetRoundedRegion(dtpCustomDate2, 4)
            ' Regions are in pixel coordinates, so the rounded clip has to be rebuilt whenever a
            ' picker is resized.
            AddHandler dtpCustomDate1.SizeChanged, Sub() ApplyInsetRoundedRegion(dtpCustomDate1, 4)
            AddHandler dtpCustomDate2.SizeChanged, Sub() ApplyInsetRoundedRegion(dtpCustomDate2, 4)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forces the height of the filter combos to 26 px and centers each
    ''' combo vertically within its parent panel.
    ''' </summary>
    Private Sub EnforceFilterRowHeights()
        Try
            Const CTRL_H As Integer = 26

            ' Enforce height on the actual controls
            cboDate.Size = New Size(130, CTRL_H)
            cboDepartment.Size = New Size(220, CTRL_H)

            ' Re-center each combo within its parent panel's client area
            cboDate.Top = Math.Max(0, (cboDate.Parent.ClientSize.Height - cboDate.Height) \ 2)
            cboDepartment.Top = Math.Max(0, (cboDepartment.Parent.ClientSize.Height - cboDepartment.Height) \ 2)

            ' Panels are docked to Left - no Location assignment needed

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clips the control to an inset rounded-rectangle region so it visually sits
    ''' inset from the panel edges - for DateTimePicker which can't be height-styled.
    ''' </summary>
    Private Sub ApplyInsetRoundedRegion(ByVal ctrl As Control, ByVal radius As Integer)
        ' With either side at 4 px or less, the 2 px insets would leave a zero or negative
        ' rectangle, so the control is left unclipped.
        If ctrl Is Nothing OrElse ctrl.Width <= 4 OrElse ctrl.Height <= 4 Then Return
        ' Inset the picker by 2px on every side inside its panel
        Dim insetX As Integer = 2
        Dim insetY As Integer = 2
        Dim w As Integer = ctrl.Width - (insetX * 2)
        Dim h As Integer = ctrl.Height - (insetY * 2)
        ' For a 130 x 26 picker with radius 4: w = 126, h = 22, diameter 8, so the arcs sit at
        ' (2,2), (120,2), (120,16) and (2,16), going clockwise from the top-left corner.
        Dim diameter As Integer = radius * 2
        Using path As New Drawing2D.GraphicsPath()
            path.AddArc(insetX, insetY, diameter, diameter, 180, 90)
            path.AddArc(insetX + w - diameter, insetY, diameter, diameter, 270, 90)
            path.AddArc(insetX + w - diameter, insetY + h - diameter, diameter, diameter, 0, 90)
            path.AddArc(insetX, insetY + h - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()
            ctrl.Region = New Region(path)
        End Using
    End Sub

#End Region

#Region "Form Action"

    Private Sub StatusHistory_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Order matters: the tab is fixed before LoadDates, which reads it to choose the default
        ' range, and handlers are attached after LoadDates, so the initial selection raises no
        ' request.
        Try
            pnlDateRange.Visible = False
            ChangeLanguage()
            ToggleReportTab()
            SetGridDefaultStyles()
            LoadDates()
            AddHandlers()
            ' When departments are known, LoadDepartments sends the first request. Otherwise only
            ' a plain user requests at once, because admins and managers wait for
            ' OnReceivedGroupsRooms.
            If _groupsRooms IsNot Nothing Then
                LoadDepartments()
            ElseIf Not ModCommon.PLUGIN_HOST.IsAmAdmin AndAlso Not ModCommon.PLUGIN_HOST.IsAmManager Then
                RequestDailyReport()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded, the designer texts stay as they are.
            If ModCommon.PLUGIN_HOST.LanguageCount = 0 Then Return
            lblTitle.Text = ModCommon.ChangeLanguageForText("WorkTime Report")
            lblNoRecords.Text = ModCommon.ChangeLanguageForText("There is no information to display.")
            lblLoading.Text = ModCommon.ChangeLanguageForText("Loading...")
            btnGo.Text = ModCommon.ChangeLanguageForText("GO")
            ToolTip1.SetToolTip(lblExport, ModCommon.ChangeLanguageForText("Export to CSV"))
            ctlReportTab.lblAllChats.Text = ModCommon.ChangeLanguageForText("All Chats")
            ctlReportTab.lblMyChat.Text = ModCommon.ChangeLanguageForText("My Chat")
            ctlReportTab.lblAllWorkTime.Text = ModCommon.ChangeLanguageForText("All WorkTime")
            ctlReportTab.lblMyWorkTime.Text = ModCommon.ChangeLanguageForText("My WorkTime")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ToggleReportTab()
        Try
            ' Users who are neither admin nor manager are always put on the My WorkTime tab before
            ' AuthorizeTabs decides which tabs they may use.
            If Not ModCommon.PLUGIN_HOST.IsAmAdmin AndAlso Not ModCommon.PLUGIN_HOST.IsAmManager Then
                ctlReportTab.IsMyWorkTimeTabSelected = True
            End If
            ctlReportTab.AuthorizeTabs()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetGridDefaultStyles()
        Try
            dgvDailyReport.EnableHeadersVisualStyles = False
            Dim headerBgColor As Color = BELREDOR.Common.Modcommon.ToColor("#F5F5F5") ' gray-50
            Dim selectionBg As Color = BELREDOR.Common.Modcommon.ToColor("#EEF4FD") ' blue-50
            Dim textColor As Color = BELREDOR.Common.Modcommon.ToColor("#1F2937") ' gray-800
            Dim headerStyle As New DataGridViewCellStyle()
            headerStyle.BackColor = headerBgColor
            headerStyle.SelectionBackColor = headerBgColor
            headerStyle.ForeColor = textColor
            dgvDailyReport.ColumnHeadersDefaultCellStyle = headerStyle
            dgvDailyReport.DefaultCellStyle.SelectionBackColor = selectionBg
            dgvDailyReport.DefaultCellStyle.SelectionForeColor = textColor
            dgvDailyReport.DefaultCellStyle.ForeColor = textColor
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Controls"

    Private Sub LoadDepartments()
        Try
            Dim departments As String() = _groupsRooms.Departments
            ' Each department name serves as both key and display text; the blank-keyed entry
            ' placed first stands for all departments and is sent as the Department filter.
            Dim deptList = (From department In departments Select New ReportValueDetails With {.Key = department, .Value = department}).ToList
            deptList.Insert(0, New ReportValueDetails With {.Key = "", .Value = "-- All Departments --"})
            ' The binding is removed before Items.Clear, because a bound combo's items cannot be
            ' cleared directly.
            cboDepartment.CBox.DataSource = Nothing
            cboDepartment.CBox.Items.Clear()
            cboDepartment.CBox.DisplayMember = "Value"
            cboDepartment.CBox.ValueMember = "Key"
            cboDepartment.CBox.DataSource = deptList
            ' Tag "1" lets cboDepartment_SelectedValueChanged send requests. It also enables
            ' size-driven page loads, and it is set after binding so the bind itself does not
            ' trigger a request.
            cboDepartment.Tag = "1"
            RequestDailyReport()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for a departments list that arrives after the form is open; it replaces the
    ''' stored list and rebinds, which sends a new request.
    ''' </summary>
    Public Sub OnReceivedGroupsRooms(ByVal groupsRooms As ReportGroupsRooms)
        Try
            _groupsRooms = groupsRooms
            LoadDepartments()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadDates()
        Try
            Dim dates As New List(Of String)
            ' Items are the translated texts, so GetDateRange and RemoveMaxDates must compare
            ' against the same ChangeLanguageForText results.
            dates.AddRange({ModCommon.ChangeLanguageForText(DaysTextType.TODAY), ModCommon.ChangeLanguageForText(DaysTextType.YESTERDAY), ModCommon.ChangeLanguageForText(DaysTextType.LAST_7_DAYS)})
            dates.AddRange({ModCommon.ChangeLanguageForText(DaysTextType.LAST_30_DAYS), ModCommon.ChangeLanguageForText(DaysTextType.THIS_MONTH), ModCommon.ChangeLanguageForText(DaysTextType.LAST_MONTH)})
            dates.Add(ModCommon.ChangeLanguageForText(DaysTextType.CUSTOM_RANGE))
            cboDate.CBox.Items.Clear()
            For Each d As String In dates
                cboDate.CBox.Items.Add(d)
            Next
            ' The My WorkTime tab defaults to Last 7 Days; the other tab defaults to Today at
            ' index 0.
            If ctlReportTab.IsMyWorkTimeTabSelected Then
                Set7DaysToMyTab()
            Else
                cboDate.CBox.SelectedIndex = 0 ' Today
            End If
            ' A non-empty Tag marks the date list as filled; cboDate_SelectedValueChanged ignores
            ' changes before that.
            cboDate.Tag = "1"
        Catch ex As Exception
            MsgBox(ex.Message)
            Func.LogData("LoadUsers", ex)
        End Try
    End Sub

    Private Sub Set7DaysToMyTab()
        Try
            cboDate.CBox.SelectedItem = ModCommon.ChangeLanguageForText(DaysTextType.LAST_7_DAYS)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveMaxDates()
        Try
            ' Runs once: Tag "2" records that the long ranges are already gone, and nothing
            ' happens unless the server flagged IsMaxUsers.
            If Not _dailySummary.IsMaxUsers OrElse cboDate.Tag = "2" Then Return
            ' A selected range that is about to be removed is replaced by Last 7 Days first.
            If cboDate.CBox.SelectedIndex >= 0 AndAlso {ModCommon.ChangeLanguageForText(DaysTextType.LAST_30_DAYS), ModCommon.ChangeLanguageForText(DaysTextType.THIS_MONTH), ModCommon.ChangeLanguageForText(DaysTextType.LAST_MONTH)}.Contains(CStr(cboDate.CBox.SelectedItem)) Then Set7DaysToMyTab()
            cboDate.CBox.Items.Remove(ModCommon.ChangeLanguageForText(DaysTextType.LAST_30_DAYS))
            cboDate.CBox.Items.Remove(ModCommon.ChangeLanguageForText(DaysTextType.THIS_MONTH))
            cboDate.CBox.Items.Remove(ModCommon.ChangeLanguageForText(DaysTextType.LAST_MONTH))
            cboDate.Tag = "2"
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Handlers"

    Private Sub AddHandlers()
        Try
            ' EventHandlers events are shared, so these subscriptions outlive the form unless
            ' RemoveHandlers runs on close.
            AddHandler EventHandlers.ReceivedDailyReportSummary, AddressOf OnThreadReceivedDailyReportSummary
            AddHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
            AddHandler cboDate.CBox.SelectedValueChanged, AddressOf cboDate_SelectedValueChanged
            AddHandler cboDepartment.CBox.SelectedValueChanged, AddressOf cboDepartment_SelectedValueChanged
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.ReceivedDailyReportSummary, AddressOf OnThreadReceivedDailyReportSummary
            RemoveHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
            RemoveHandler cboDate.CBox.SelectedValueChanged, AddressOf cboDate_SelectedValueChanged
            RemoveHandler cboDepartment.CBox.SelectedValueChanged, AddressOf cboDepartment_SelectedValueChanged
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnThreadReceivedDailyReportSummary(ByVal mode As String, ByVal summaryDetails As DailySummaryDetails)
        Try
            ' BeginInvoke queues the work onto the form's UI thread, where the grid and labels can
            ' be touched, and returns without waiting.
            BeginInvoke(New MethodInvoker(Sub() OnReceivedDailyReportSummary(mode, summaryDetails)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnReceivedDailyReportSummary(ByVal mode As String, ByVal summaryDetails As DailySummaryDetails)
        Try
            ' A late reply for an earlier filter is dropped, so it does not reach the grid cleared
            ' for the new one.
            If _dailySummary IsNot Nothing AndAlso (summaryDetails.StartDate <> _dailySummary.StartDate OrElse summaryDetails.EndDate <> _dailySummary.EndDate OrElse summaryDetails.Department <> _dailySummary.Department OrElse summaryDetails.UserID <> _dailySummary.UserID) Then Return
            _dailySummary = summaryDetails
            lblLoading.Visible = False
            Me.Cursor = Cursors.Default
            LoadStatusHistoryToGrid(summaryDetails.DailyReports)
            ' The rows are already in the grid, so the list is dropped from the kept filter
            ' object.
            _dailySummary.DailyReports = Nothing
            _isScrollSending = False
            ' Runs after the grid is filled because it may change the date selection and start a
            ' new request.
            RemoveMaxDates()
            _isReceivedFromServer = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnReportTabChanged(ByVal tabName As String)
        Try
            ToggleDepartment()
            ' Only the two tab names shown trigger a reload; any other name just updates the
            ' department panel.
            Select Case tabName
                Case "CD"
                    RequestDailyReport()
                Case "MD"
                    ' Today is replaced by Last 7 Days on this tab, matching the default LoadDates
                    ' picks for it.
                    If cboDate.CBox.SelectedIndex = 0 Then Set7DaysToMyTab() ' Today
                    RequestDailyReport()
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ToggleDepartment()
        Try
            ' The department filter is shown only on the All WorkTime tab, and RequestDailyReport
            ' sends it only in that case.
            pnlDepartment.Visible = ctlReportTab.IsAllWorkTimeTabSelected
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Events"

    Private Sub RequestDailyReport(Optional ByVal isScrollLoad As Boolean = False, Optional ByVal isFullLoad As Boolean = False, Optional ByVal mode As String = "")
        Try
            ' A fresh request builds a new filter and resets shading and paging guards. A scroll
            ' load reuses the current object so the next page continues the same query.
            If _dailySummary Is Nothing OrElse isScrollLoad = False Then
                _isWhiteBg = True
                _isScrollSending = False
                _prevDate = New Date(1900, 1, 1)
                _dailySummary = New DailySummaryDetails()
                If ctlReportTab.IsMyWorkTimeTabSelected Then
                    ' The My WorkTime tab filters by the current user; the other tab filters by
                    ' the selected department key, which is blank for all.
                    _dailySummary.UserID = UserServices.GetCurrentUserID()
                Else
                    _dailySummary.Department = cboDepartment.CBox.SelectedValue
                End If
                Dim sDate, eDate As Date
                GetDateRange(sDate, eDate)
                _dailySummary.StartDate = StringHelper.FormatDate(sDate)
                _dailySummary.EndDate = StringHelper.FormatDate(eDate)
            End If
            ' Page size follows the grid height: a 445 px grid gives Ceiling(445 / 22) = 21 rows
            ' per request.
            _dailySummary.ScrollLimit = GetScrollLimit()
            _dailySummary.IsScrollLoad = isScrollLoad
            _dailySummary.IsFullLoad = isFullLoad
            _dailySummary.DailyReports = Nothing
            lblLoading.Visible = True
            lblLoading.BringToFront()
            ' Only a fresh request clears the grid; scroll loads append below the existing rows.
            If Not isScrollLoad Then
                lblExport.Visible = False
                lblNoRecords.Visible = False
                dgvDailyReport.Rows.Clear()
                lblNoRecords.Visible = False
            End If
            ' Lets the loading label paint before the request is sent.
            Application.DoEvents()
            Actions.RequestDailyReport(_dailySummary, mode)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetScrollLimit() As Integer
        Dim scrollLimit As Integer
        Try
            ' Treats 22 px as one row's height to estimate how many rows fill the visible grid.
            scrollLimit = Math.Ceiling(dgvDailyReport.Height / 22)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return scrollLimit
    End Function

    Private Sub LoadStatusHistoryToGrid(ByVal dReports As List(Of DailyReportDetails))
        Dim prevVisible As Boolean = dgvDailyReport.Visible
        Try
            dgvDailyReport.SuspendLayout()
            ' The grid is hidden while rows are added, and Finally restores its prior visibility
            ' even if loading fails.
            dgvDailyReport.Visible = False

            If dReports IsNot Nothing AndAlso dReports.Count > 0 Then
                Dim alternateBgColor = Color.WhiteSmoke
                Dim gridRows As New List(Of DataGridViewRow)(dReports.Count)
                For Each dReport In dReports
                    Dim dt As DateTime = BELREDOR.Common.Modcommon.ConvertDateString(dReport.DT)
                    dt = dt.ToLocalTime
                    Dim currDate As Date = dt.Date
                    ' The shade flips only when the day changes: rows dated 1st, 1st, 2nd, 3rd
                    ' come out white, white, WhiteSmoke, white.
                    If _prevDate.Year > 1900 AndAlso _prevDate <> currDate Then
                        _isWhiteBg = Not _isWhiteBg
                    End If
                    Dim dgvRow As New DataGridViewRow()
                    dgvRow.CreateCells(dgvDailyReport)

                    ' Columns
                    dgvRow.Cells(0).Value = currDate.ToShortDateString()
                    dgvRow.Cells(1).Value = dReport.UN
                    If Not String.IsNullOrEmpty(dReport.LT) Then
                        dt = BELREDOR.Common.Modcommon.ConvertDateString(dReport.LT)
                        dgvRow.Cells(2).Value = ToHourMinuteString(dt.ToLocalTime)
                    End If
                    If Not String.IsNullOrEmpty(dReport.OT) Then
                        dt = BELREDOR.Common.Modcommon.ConvertDateString(dReport.OT)
                        dgvRow.Cells(3).Value = ToHourMinuteString(dt.ToLocalTime)
                    End If
                    dgvRow.Cells(4).Value = dReport.WD
                    dgvRow.Cells(5).Value = dReport.BD
                    If Not _isWhiteBg Then
                        dgvRow.DefaultCellStyle.BackColor = alternateBgColor
                    End If

                    gridRows.Add(dgvRow)
                    _prevDate = currDate
                Next

                If gridRows.Count > 0 Then
                    ' Rows are added in one AddRange call rather than one by one.
                    dgvDailyReport.Rows.AddRange(gridRows.ToArray())
                End If
                If dgvDailyReport.Rows.Count > 0 Then
                    lblExport.Visible = True
                End If
            ElseIf dgvDailyReport.Rows.Count = 0 Then
                lblNoRecords.Visible = True
                lblNoRecords.BringToFront()
            End If

            ' A full load started by lblExport_Click finishes here: once every row is in the grid,
            ' the export runs.
            If _dailySummary.IsFullLoad Then
                DoExport()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        Finally
            lblLoading.Visible = False
            Me.Cursor = Cursors.Default
            dgvDailyReport.Visible = prevVisible
            dgvDailyReport.ResumeLayout()
        End Try
    End Sub

#End Region

#Region "Export"

    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGo.Click
        Try
            RequestDailyReport()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblExport.Click
        Try
            ' The export label stays disabled until DoExport's Finally re-enables it, which blocks
            ' a second click while the full load is running.
            lblExport.Enabled = False
            If Not _dailySummary.IsDone Then
                ' With rows still on the server, a scroll-style full load is sent; its reply calls
                ' DoExport from LoadStatusHistoryToGrid.
                RequestDailyReport(True, True)
            Else
                DoExport()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Func.LogData("lblExport_Click", ex)
        End Try
    End Sub

    Private Sub DoExport()
        Try
            Dim csv As New StringBuilder()
            Dim headerCols As IEnumerable(Of DataGridViewColumn) = dgvDailyReport.Columns.Cast(Of DataGridViewColumn)()
            ' Header Row Format
            csv.AppendLine(String.Join(",", headerCols.Select(Function(column) """" & column.HeaderText & """").ToArray()))
            Dim totalWorkingDuration As TimeSpan
            Dim totalBreakDuration As TimeSpan
            For Each row As DataGridViewRow In dgvDailyReport.Rows
                ' Working and break durations are summed from the grid's text, so they must parse
                ' as TimeSpan values.
                If Not String.IsNullOrEmpty(row.Cells(4).Value) Then totalWorkingDuration = totalWorkingDuration.Add(TimeSpan.Parse(row.Cells(4).Value))
                If Not String.IsNullOrEmpty(row.Cells(5).Value) Then totalBreakDuration = totalBreakDuration.Add(TimeSpan.Parse(row.Cells(5).Value))
            Next

            Dim totalsText As New StringBuilder()
            ' Walks the columns in GridEnum order. Columns 0 to 3 get "" and columns 4 and 5 get
            ' the totals, so the line reads "","","","","27:05","3:10".
            For Each grid In [Enum].GetValues(GetType(GridEnum))
                If grid = GridEnum.WorkingDuration Then
                    totalsText.AppendFormat("""{0}"",", ConvertToTotalHoursMinutes(totalWorkingDuration))
                ElseIf grid = GridEnum.BreakDuration Then
                    totalsText.AppendFormat("""{0}""", ConvertToTotalHoursMinutes(totalBreakDuration))
                Else
                    totalsText.Append("""""" & ",")
                End If
            Next
            csv.AppendLine(totalsText.ToString())

            ' Data rows
            Dim currCells As IEnumerable(Of DataGridViewCell)
            For Each currRow As DataGridViewRow In dgvDailyReport.Rows
                currCells = currRow.Cells.Cast(Of DataGridViewCell)()
                csv.AppendLine(String.Join(",", currCells.Select(Function(cell) """" + cell.Value + """").ToArray()))
            Next

            Dim saveFileDialog As New SaveFileDialog()
            saveFileDialog.Filter = "CSV files (*.csv)|*.csv"
            ' The name is My or All plus the range from GetDateRangeFileName; one day gives a
            ' single ddMMMyyyy part, and a longer range gives two joined by a hyphen.
            saveFileDialog.FileName = String.Format("{0}WorkTimeReport_{1}.csv", IIf(ctlReportTab.IsMyWorkTimeTabSelected, "My", "All"), GetDateRangeFileName())

            If saveFileDialog.ShowDialog() = DialogResult.OK Then
                Using sw = New StreamWriter(saveFileDialog.FileName, False)
                    sw.WriteLine(csv.ToString())
                End Using
            End If
            ' Cleared so later scroll replies do not trigger another export.
            _dailySummary.IsFullLoad = False
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            lblExport.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Function ConvertToTotalHoursMinutes(ByVal tSpan As TimeSpan) As String
        Dim hms As String
        Try
            ' Days are folded into hours so totals can pass 24: 1 day 3 h 5 min gives "27:05".
            hms = String.Format("{0}:{1}", tSpan.Days * 24 + tSpan.Hours, tSpan.Minutes.ToString("00"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return hms
    End Function

#End Region

#Region "DateRange"

    ''' <summary>
    ''' Keys passed to ChangeLanguageForText; the combo shows and compares their translated texts.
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

    Private Sub GetDateRange(ByRef sDate As Date, ByRef eDate As Date)
        Try
            Dim currDate As Date = Now.Date
            Dim cboDateSelected As String = cboDate.CBox.SelectedItem.ToString
            If cboDateSelected = ModCommon.ChangeLanguageForText(DaysTextType.TODAY) Then
                sDate = currDate
                eDate = currDate
            ElseIf cboDateSelected = ModCommon.ChangeLanguageForText(DaysTextType.YESTERDAY) Then
                sDate = currDate.AddDays(-1)
                eDate = sDate
            ElseIf cboDateSelected = ModCommon.ChangeLanguageForText(DaysTextType.LAST_7_DAYS) Then
                ' Spans eight calendar days including today: on the 10th this gives the 3rd
                ' through the 10th. Last 30 Days likewise starts 30 days back.
                sDate = currDate.AddDays(-7)
                eDate = currDate
            ElseIf cboDateSelected = ModCommon.ChangeLanguageForText(DaysTextType.LAST_30_DAYS) Then
                sDate = currDate.AddDays(-30)
                eDate = currDate
            ElseIf cboDateSelected = ModCommon.ChangeLanguageForText(DaysTextType.THIS_MONTH) Then
                sDate = New DateTime(currDate.Year, currDate.Month, 1)
                eDate = currDate
            ElseIf cboDateSelected = ModCommon.ChangeLanguageForText(DaysTextType.LAST_MONTH) Then
                ' From the 15th of a month this gives the 1st of the previous month through the
                ' day before the current month's 1st.
                sDate = New DateTime(currDate.Year, currDate.Month, 1).AddMonths(-1)
                eDate = sDate.AddMonths(1).AddDays(-1)
            ElseIf cboDateSelected = ModCommon.ChangeLanguageForText(DaysTextType.CUSTOM_RANGE) Then
                ' Custom dates come straight from the pickers; their order is not checked here.
                sDate = dtpCustomDate1.Value.Date
                eDate = dtpCustomDate2.Value.Date
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetDateRangeFileName() As String
        Dim rangeText As String
        Try
            Dim sDate, eDate As Date
            GetDateRange(sDate, eDate)
            If sDate = eDate Then
                rangeText = sDate.ToString("ddMMMyyyy")
            Else
                rangeText = String.Format("{0}-{1}", sDate.ToString("ddMMMyyyy"), eDate.ToString("ddMMMyyyy"))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return rangeText
    End Function

#End Region

#Region "SelectedValueChanged"

    Private Sub cboDate_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If String.IsNullOrEmpty(cboDate.Tag) Then Return
            Dim selected As String = cboDate.CBox.SelectedItem.ToString()
            ' Custom Range only reveals the pickers; the request waits for btnGo.
            If selected = ModCommon.ChangeLanguageForText(DaysTextType.CUSTOM_RANGE) Then
                pnlDateRange.Visible = True
            Else
                If pnlDateRange.Visible Then
                    pnlDateRange.Visible = False
                End If
                RequestDailyReport()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub cboDepartment_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Ignores changes until LoadDepartments has bound the list and set Tag "1".
            If cboDepartment.Tag <> "1" Then Return
            RequestDailyReport()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "DateTimePicker"

    Private Sub dtpCustomDate1_ValueChanged(sender As Object, e As EventArgs) Handles dtpCustomDate1.ValueChanged, dtpCustomDate2.ValueChanged
        Try
            ' The 7-day limit applies only when the last reply set IsMaxUsers.
            If _dailySummary Is Nothing OrElse Not _dailySummary.IsMaxUsers Then Return
            Const maxDays As Integer = 7
            Dim days As Integer
            Dim fromDate As Date = dtpCustomDate1.Value.Date
            Dim toDate As Date = dtpCustomDate2.Value.Date
            ' A difference of exactly 7 passes unchanged. From the 1st to the 10th gives 9, so
            ' when the start picker changed, the end becomes the 7th. That change raises this
            ' handler again with a difference of 6, so it stops there.
            days = DateDiff(DateInterval.Day, fromDate, toDate)
            If days > maxDays Then
                If CType(sender, DateTimePicker).Name = dtpCustomDate1.Name Then
                    dtpCustomDate2.Value = fromDate.AddDays(maxDays - 1)
                Else
                    dtpCustomDate1.Value = toDate.AddDays(-(maxDays - 1))
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "DGVDailyReport"

    Private Sub dgvDailyReport_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvDailyReport.Scroll
        Try
            ' Scrolling does nothing while a page is pending or after the server has reported
            ' IsDone.
            If _isScrollSending OrElse _dailySummary.IsDone Then Exit Sub
            Dim visibleRowCount As Integer = dgvDailyReport.DisplayedRowCount(True)
            ' Partly visible rows count: with 15 rows displayed from index 20 and 35 rows loaded,
            ' 20 + 15 >= 35, so the next page is requested.
            If dgvDailyReport.FirstDisplayedScrollingRowIndex + visibleRowCount >= dgvDailyReport.RowCount Then
                _isScrollSending = True
                RequestDailyReport(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Form Handlers"

    Private Sub DailyReport_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Try
            ' A larger form can show empty grid space, so another page is fetched. This happens
            ' only after the first reply, with no page pending, more rows remaining and
            ' departments bound.
            If Not _isReceivedFromServer OrElse _isScrollSending OrElse _dailySummary Is Nothing OrElse _dailySummary.IsDone OrElse cboDepartment.Tag <> "1" Then Return
            _isScrollSending = True
            RequestDailyReport(True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub DailyReport_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Detaches the shared events so replies no longer reach this closed form.
            RemoveHandlers()
            dgvDailyReport.Rows.Clear()
            _dailySummary = Nothing
            _groupsRooms = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Helper"

    ''' <summary>
    ''' Returns hh:mm tt
    ''' </summary>
    Private Function ToHourMinuteString(ByVal dt As DateTime) As String
        Dim hmStr As String
        Try
            ' Invariant culture keeps the AM/PM marker fixed regardless of user locale: 14:05
            ' becomes "02:05 PM".
            hmStr = dt.ToString("hh:mm tt", CultureInfo.InvariantCulture)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return hmStr
    End Function

#End Region

#Region "Enum Dependencies"

    Friend Enum CsvStatusHistoryEnum
        UserID = 0
        StatusHistoryDate = 1
        DisplayName = 2
        Status = 3
        Network = 4
        Device = 5
        IsMobile = 6
    End Enum

    ''' <summary>
    ''' Grid column positions; LoadStatusHistoryToGrid fills cells by these indexes, and DoExport
    ''' builds its totals row in this order.
    ''' </summary>
    Friend Enum GridEnum
        [Date] = 0
        UserName = 1
        LoginTime = 2
        LogoutTime = 3
        WorkingDuration = 4
        BreakDuration = 5
    End Enum

#End Region

End Class
