' Top-level report window that hosts one embedded report form at a time inside pnlExtension,
' either a ChatLogReport or a DailyReport. On load it sets its title, asks for groups and rooms
' only for admins or managers, subscribes to shared events, and shows the chat log report by
' default. Group and room data is marshaled to the UI thread, cached, and pushed to a live
' ChatLogReport. Tab-change events swap the hosted report, and closing disposes it, unsubscribes
' and clears REPORT_MAIN_FORM.
Imports System.ComponentModel
Imports OM.Common

Public Class ReportMain
    ''' <summary>
    ''' Stays Nothing until ReceivedGroupsRooms fires; each new child report receives this value in
    ''' its constructor.
    ''' </summary>
    Dim _groupsRooms As ReportGroupsRooms


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetBGColor()
    End Sub



    ''' <summary>
    ''' Read after a ChatLogReport is shown and passed to each DailyReport; it stays 0 until a chat
    ''' log report has been shown.
    ''' </summary>
    Private _centralLogTitleWidth As Integer
    Private _dailyReportTitleWidth As Integer
    Private Sub ReportMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            SetName()

            ' Other users never request the data, so their child reports get Nothing.
            If PLUGIN_HOST.IsAmAdmin OrElse PLUGIN_HOST.IsAmManager Then
                Actions.RequestGroupsAndRooms()
            End If

            AddHandlers()

            LoadChatLogReport()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub AddHandlers()
        Try
            AddHandler EventHandlers.ReceivedGroupsRooms, AddressOf OnThreadReceivedGroupsRooms
            AddHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub RemoveHandlers()
        Try
            RemoveHandler EventHandlers.ReceivedGroupsRooms, AddressOf OnThreadReceivedGroupsRooms
            RemoveHandler EventHandlers.ReportTabChanged, AddressOf OnReportTabChanged
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub OnThreadReceivedGroupsRooms(ByVal groupsRooms As ReportGroupsRooms)
        Try
            ' BeginInvoke posts the update to the UI thread without blocking the raising thread;
            ' it needs the form's handle to exist.
            BeginInvoke(New MethodInvoker(Sub() OnReceivedGroupsRooms(groupsRooms)))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub OnReceivedGroupsRooms(ByVal groupsRooms As ReportGroupsRooms)
        Try
            _groupsRooms = groupsRooms
            ' Only a ChatLogReport is refreshed; a DailyReport sees group data only when it is
            ' constructed.
            For Each ctl As Control In pnlExtension.Controls
                If ctl.[GetType] Is GetType(ChatLogReport) Then
                    CType(ctl, ChatLogReport).OnReceivedGroupsRooms(_groupsRooms)
                End If
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnReportTabChanged(tabName As String)
        Try
            ' "CD" and "MD" show the daily report, "ML" the chat log with the flag set, anything
            ' else the chat log without it. If a report of the same type is already shown, the
            ' load returns early, so going from "CD" to "MD" keeps the existing report and its
            ' flag.
            Select Case tabName
                Case "CD"
                    LoadDailyReport(False)
                Case "MD"
                    LoadDailyReport(True)
                Case "ML"
                    LoadChatLogReport(True)
                Case Else
                    LoadChatLogReport(False)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetName()
        Try
            Me.Text = String.Format("{0} - {1}", ModCommon.ChangeLanguageForText("Report"), OM.Common.Modcommon.PRODUCT_NAME)
            Me.lblTitle.Text = Me.Text
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetBGColor()
        Try
            Me.Padding = New System.Windows.Forms.Padding(1)
            MyBase.SetBGColor(False, OM.Common.Modcommon.ToColor("#1A88CE"), OM.Common.Modcommon.ToColor("#609ED5"), "")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadChatLogReport(Optional ByVal isMyTabSelected As Boolean = False)

        Try
            For Each ctl As Control In pnlExtension.Controls
                ' Returns while a chat log report is already hosted, so repeated tab events don't
                ' rebuild it.
                If ctl.[GetType] Is GetType(ChatLogReport) Then Return
            Next

            DisposeExtensionControls()
            Dim ctlReport As New ChatLogReport(_groupsRooms, isMyTabSelected)
            ' A Form must stop being top-level before WinForms accepts it as a child control of
            ' the panel.
            ctlReport.TopLevel = False
            ctlReport.Dock = DockStyle.Fill
            Me.pnlExtension.Controls.Add(ctlReport)
            ctlReport.Show()
            ' Taken after Show so the label has its laid-out width.
            _centralLogTitleWidth = ctlReport.lblTitle.Width
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadDailyReport(Optional ByVal isMyTabSelected As Boolean = False)
        Try
            For Each ctl As Control In pnlExtension.Controls
                If ctl.[GetType] Is GetType(DailyReport) Then Return
            Next

            DisposeExtensionControls()
            Dim ctlReport As New DailyReport(_groupsRooms, isMyTabSelected, _centralLogTitleWidth)
            ctlReport.TopLevel = False
            ctlReport.Dock = DockStyle.Fill
            Me.pnlExtension.Controls.Add(ctlReport)
            ctlReport.Show()
            _dailyReportTitleWidth = ctlReport.lblTitle.Width
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub DisposeExtensionControls()
        Try
            If pnlExtension.Controls.Count > 0 Then
                ' Only report child forms are closed and disposed; other panel controls stay.
                For Each ctl As Control In pnlExtension.Controls
                    Select Case ctl.GetType()
                        Case GetType(ChatLogReport), GetType(DailyReport)
                            CType(ctl, Form).Close()
                            ctl.Dispose()
                    End Select
                Next
            End If
        Catch subEx As Exception

        End Try
    End Sub

    Private Sub ReportMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            DisposeExtensionControls()
            ' Unsubscribing stops the shared events from calling into this closed form.
            RemoveHandlers()
            ' Clears the global so other code sees no open report window.
            REPORT_MAIN_FORM = Nothing
            _groupsRooms = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub CloseMe()
        Try
            Me.Close()
            ' Close runs FormClosed cleanup before Dispose releases the form.
            Me.Dispose()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Try
            ' Escape closes the window, yet the key still goes to the base handler.
            If keyData = Keys.Escape Then
                Me.Close()
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' Reached only when an exception was logged.
        Return False
    End Function
End Class
