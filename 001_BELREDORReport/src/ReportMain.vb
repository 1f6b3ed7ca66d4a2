' Report window that hosts one report page at a time, either a chat log report or a daily report,
' docked inside pnlExtension. On load it sets the title, asks for groups and rooms when the user
' is an admin or manager, subscribes to the plugin events and opens the daily report in its "my"
' mode. Groups and rooms arrive on another thread, are marshalled to the UI thread, cached and
' passed to the current page and to any page created later. Tab change events swap the hosted
' page, and closing the form closes the pages, unsubscribes and clears the shared REPORT_MAIN_FORM
' reference.
Imports OM.Common
Imports OM.Plugin

Public Class ReportMain
    ''' <summary>
    ''' Last received groups and rooms; Nothing until the request answers, and new pages receive
    ''' this value in their constructor.
    ''' </summary>
    Private _groupsRooms As ReportGroupsRooms
    ''' <summary>
    ''' Set from the title label width of the most recently created page of each kind; the chat log
    ''' width is passed to new daily reports and stays 0 until a chat log report has been shown.
    ''' </summary>
    Private _centralLogTitleWidth, _dailyReportTitleWidth As Integer

    Public Sub New()
        InitializeComponent()
        SetBGColor()
    End Sub

    Private Sub ReportMain_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Try
            SetName()
            ' Only admins or managers request groups and rooms, so for other users _groupsRooms
            ' stays Nothing.
            If PLUGIN_HOST.IsAmAdmin = True OrElse PLUGIN_HOST.IsAmManager = True Then
                Actions.RequestGroupsAndRooms()
            End If
            AddHandlers()
            ' Handlers are attached before the first page is created so a tab change raised by
            ' that page is not missed.
            LoadDailyReport(True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddHandlers()
        Try
            AddHandler EventHandlers.ReceivedGroupsRooms, AddressOf OnThreadReceivedGroupsRooms
            AddHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.ReceivedGroupsRooms, AddressOf OnThreadReceivedGroupsRooms
            RemoveHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "OnThread"
    Private Sub OnThreadReceivedGroupsRooms(ByVal groupsRooms As ReportGroupsRooms)
        Try
            ' The event can fire off the UI thread; BeginInvoke queues the update on the form's
            ' thread without blocking the sender.
            BeginInvoke(New MethodInvoker(Sub() OnReceivedGroupsRooms(groupsRooms)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub OnReceivedGroupsRooms(ByVal groupsRooms As ReportGroupsRooms)
        Try
            _groupsRooms = groupsRooms
            For Each c As Control In pnlExtension.Controls
                Select Case c.GetType()
                    ' Matches exact types only, so a subclass of either report would not be
                    ' notified.
                    Case GetType(ChatLogReport) : DirectCast(c, ChatLogReport).OnReceivedGroupsRooms(_groupsRooms)
                    Case GetType(DailyReport) : DirectCast(c, DailyReport).OnReceivedGroupsRooms(_groupsRooms)
                End Select
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnReportTabChanged(ByVal tabName As String)
        Try
            Select Case tabName
                ' "CD" and "MD" both map to the daily report, but the load is skipped if a daily
                ' report is already shown, so switching between them alone does not rebuild the
                ' page; errors here are swallowed without logging.
                Case "CD" : LoadDailyReport(False)
                Case "MD" : LoadDailyReport(True)
                Case "ML" : LoadChatLogReport(True)
                Case Else : LoadChatLogReport(False)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetName()
        Try
            Me.Text = String.Format("{0} - {1}", ChangeLanguageForText("Report"), PRODUCT_NAME)
            lblTitle.Text = Me.Text
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetBGColor()
        Try
            Padding = New Padding(1)
            MyBase.SetBGColor(False, ToColor("#1A88CE"), ToColor("#609ED5"), "")
            pnlExtension.BackColor = Template.LEFT_BG_COLOR
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadChatLogReport(Optional ByVal isMyTabSelected As Boolean = False)
        Try
            For Each c As Control In pnlExtension.Controls
                ' Leaves early when a page of this exact type is already hosted, keeping the
                ' current page and its mode.
                If c.GetType = GetType(ChatLogReport) Then Exit Sub
            Next
            Dim report As New ChatLogReport(_groupsRooms, isMyTabSelected)
            ShowReport(report)
            _centralLogTitleWidth = report.lblTitle.Width
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadDailyReport(Optional ByVal isMyTabSelected As Boolean = False)
        Try
            For Each c As Control In pnlExtension.Controls
                If c.GetType = GetType(DailyReport) Then Exit Sub
            Next
            Dim report As New DailyReport(_groupsRooms, isMyTabSelected, _centralLogTitleWidth)
            ShowReport(report)
            _dailyReportTitleWidth = report.lblTitle.Width
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowReport(ByVal report As Form)
        pnlExtension.BackColor = Template.LEFT_BG_COLOR
        ' The current pages are captured before the new one is added so that only the previous
        ' pages are closed and the new one survives.
        Dim pages As List(Of Control) = ExtensionPages()
        ' Redraw is suspended while pages are swapped, and the Finally block turns it back on even
        ' if adding or showing throws.
        PaintFreeze.SetRedraw(pnlExtension, False)
        Try
            ' A form must stop being top level before it can be placed inside a panel as a child
            ' control.
            report.TopLevel = False
            report.Dock = DockStyle.Fill
            pnlExtension.Controls.Add(report)
            report.BringToFront()
            report.Show()
            DisposeExtensionControls(pages)
        Finally
            PaintFreeze.SetRedraw(pnlExtension, True)
        End Try
        ' Focus is set after redraw resumes so the new page's active control receives keyboard
        ' input.
        If report.ActiveControl IsNot Nothing AndAlso report.ActiveControl.Focused = False Then report.ActiveControl.Focus()
    End Sub

    Private Function ExtensionPages() As List(Of Control)
        Dim pages As New List(Of Control)
        For Each c As Control In pnlExtension.Controls
            pages.Add(c)
        Next
        Return pages
    End Function

    Private Sub DisposeExtensionControls(Optional ByVal pages As List(Of Control) = Nothing)
        Try
            ' With no list passed, every page currently in the panel is closed, which the form
            ' close handler relies on.
            If pages Is Nothing Then pages = ExtensionPages()
            For Each c As Control In pages
                Select Case c.GetType()
                    Case GetType(ChatLogReport), GetType(DailyReport)
                        DirectCast(c, Form).Close()
                        c.Dispose()
                End Select
            Next c
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ReportMain_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            DisposeExtensionControls()
            RemoveHandlers()
            ' Clearing the shared reference lets the rest of the plugin see that no report window
            ' is open.
            REPORT_MAIN_FORM = Nothing
            _groupsRooms = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub CloseMe()
        Try
            Close()
            ' Disposing after Close frees the form right away; the FormClosed handler has already
            ' done the cleanup.
            Dispose()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        Try
            ' Escape closes the form but the key is still passed to the base handler; False is
            ' returned only when an exception was logged.
            If keyData = Keys.Escape Then Close()
            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function
End Class
