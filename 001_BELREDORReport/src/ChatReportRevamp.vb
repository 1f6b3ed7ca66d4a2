Imports System.IO
Imports System.Globalization
Imports OM.Packet.protocol.client

''' <summary>
''' Each Request method builds a plugin Message from the current user with mt 5 and the plugin id,
''' then sends it. Each Response method turns a message body back into an object and raises the
''' matching EventHandlers event. Every method logs its exceptions instead of throwing them.
''' </summary>
Public Class Actions

    Public Shared Sub RequestGroupsAndRooms()
        Try
            Dim msg As New Message() With {.Type = MessageType.plugin}
            msg.From = OM.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", OM.Common.Commands.CAD.REPORT)
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            ' GROUPS_ROOMS is the mode for this request; the other report requests send a
            ' ReportMode constant through the same attribute.
            msg.SetAttribute("mode", "GROUPS_ROOMS")
            OM.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ResponseGroupsAndRooms(msg As Message)
        Try
            ' An empty reply body returns without raising the event, so listeners get no notice at
            ' all.
            If String.IsNullOrEmpty(msg.Body) Then
                Return
            End If
            EventHandlers.RaiseReceivedGroupsRooms(ModCommon.ToClassObject(Of ReportGroupsRooms)(msg.Body))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty mode falls back to CHAT_SUMMARY. Passing another ReportMode value, such as
    ''' USER_WISE_CHAT_SUMMARY, sends the same details object under that mode.
    ''' </summary>
    Public Shared Sub RequestChatLogSummary(summaryDetails As ChatSummaryDetails, Optional mode As String = "")
        Try
            If String.IsNullOrEmpty(mode) Then
                mode = ReportMode.CHAT_SUMMARY
            End If
            Dim msg As New Message() With {.Type = MessageType.plugin}
            msg.From = OM.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", OM.Common.Commands.CAD.REPORT)
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            msg.SetAttribute("mode", mode)
            msg.Body = ModCommon.ToObjectToString(summaryDetails)
            OM.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The mode comes from the caller rather than from the message, and it is passed on unchanged
    ''' so listeners can tell which request a reply answers.
    ''' </summary>
    Public Shared Sub ResponseChatLogSummary(mode As String, msg As Message)
        Try
            If String.IsNullOrEmpty(msg.Body) Then
                Return
            End If
            Dim summary As ChatSummaryDetails = ModCommon.ToClassObject(Of ChatSummaryDetails)(msg.Body)
            EventHandlers.RaiseReceivedChatLogSummary(mode, summary)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other requests, this one is addressed to toJid and sends the literal command 90
    ''' with a month value of -1.
    ''' </summary>
    Public Shared Sub RequestDownloadLogs(toJid As OM.Packet.Jid, startDate As Date, endDate As Date)
        Try
            Dim msg As New Message() With {.Type = MessageType.plugin}
            msg.From = OM.User.UserServices.GetCurrentUser().JKey
            msg.To = toJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 90)
            msg.SetAttribute("month", -1)
            msg.SetAttribute("report", "1")
            ' The start date is always moved to day 1 of its month, so a start on the 17th is sent
            ' as the 1st, while the end date keeps its day. Invariant culture fixes the digit and
            ' calendar format.
            msg.SetAttribute("sdate", startDate.ToString("yyyy-MM-01", CultureInfo.InvariantCulture))
            msg.SetAttribute("edate", endDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            OM.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenReportForm()
        Try
            ' One report form is kept in ModCommon.REPORT_MAIN_FORM. A new form is created only
            ' when none exists or the old one has been disposed; otherwise the existing form is
            ' brought forward.
            If ModCommon.REPORT_MAIN_FORM Is Nothing OrElse ModCommon.REPORT_MAIN_FORM.IsDisposed Then
                ModCommon.REPORT_MAIN_FORM = New ReportMain()
                ModCommon.REPORT_MAIN_FORM.Show()
            Else
                ModCommon.REPORT_MAIN_FORM.SetMeActive()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message body is a local directory path. Its files are copied into a subfolder of the
    ''' central log root named after the sender, and then ReceivedReportLog is raised with that
    ''' folder.
    ''' </summary>
    Public Shared Sub ProcessDownloadLogs(msg As Message)
        Try
            Dim userName As String
            ' Senders whose bare address contains "conference." keep the whole bare address as the
            ' folder name. Other senders keep only the user part, so "u1@host" gives "u1".
            If msg.From.Bare.Contains("conference.") Then
                userName = msg.From.Bare
            Else
                userName = msg.From.User
            End If
            Dim sourceDir As String = msg.Body
            Dim targetDir As String = String.Empty
            ' An empty body skips all file work and raises the event with an empty targetDir.
            If Not String.IsNullOrEmpty(sourceDir) Then
                targetDir = Path.Combine(ModCommon.GetCentralLogRootPath(), userName)
                OM.Common.Func.CreateDir(targetDir)
                ' The target folder is created before this check, so a missing source leaves an
                ' empty folder behind and returns without raising the event.
                If Not Directory.Exists(sourceDir) Then
                    Return
                End If
                Dim destFile As String
                For Each sourceFile As String In Directory.GetFiles(sourceDir)
                    destFile = Path.Combine(targetDir, Path.GetFileName(sourceFile))
                    ' Overwrite is on, so a file with the same name from an earlier download is
                    ' replaced.
                    File.Copy(sourceFile, destFile, True)
                Next
                ' After copying, the source directory and a sibling archive named after the source
                ' path plus ".zip" are both removed.
                OM.Common.Func.DeleteDir(sourceDir)
                OM.Common.Func.DeleteFile(String.Format("{0}.zip", sourceDir))
            End If
            EventHandlers.RaiseReceivedReportLog(userName, targetDir)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as RequestChatLogSummary, but the default mode is DAILY_REPORT and a tz attribute
    ''' carries the current offset from GetCurrentOffset.
    ''' </summary>
    Public Shared Sub RequestDailyReport(dailySummary As DailySummaryDetails, Optional mode As String = "")
        Try
            If String.IsNullOrEmpty(mode) Then
                mode = ReportMode.DAILY_REPORT
            End If
            Dim msg As New Message() With {.Type = MessageType.plugin}
            msg.From = OM.User.UserServices.GetCurrentUser().JKey
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", OM.Common.Commands.CAD.REPORT)
            msg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            msg.SetAttribute("mode", mode)
            msg.SetAttribute("tz", OM.Common.Func.GetCurrentOffset())
            msg.Body = ModCommon.ToObjectToString(dailySummary)
            OM.User.UserServices.SendMessage(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ResponseDailyReport(mode As String, msg As Message)
        Try
            If String.IsNullOrEmpty(msg.Body) Then
                Return
            End If
            ' The reply body is read back as the same DailySummaryDetails type the request sent.
            Dim summary As DailySummaryDetails = ModCommon.ToClassObject(Of DailySummaryDetails)(msg.Body)
            EventHandlers.RaiseReceivedDailyReportSummary(mode, summary)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class

''' <summary>
''' Filled from the body of a GROUPS_ROOMS reply before it is handed to RaiseReceivedGroupsRooms.
''' </summary>
Public Class ReportGroupsRooms

    Public Departments() As String

End Class

Public Class ChatSummaryType

    Public Const DEPARTMENT As String = "D"
    Public Const CHATROOM As String = "C"
    Public Const USER As String = "U"
    Public Const MY_CHATROOM As String = "MC"

End Class

Public Class ReportTabNames

    Public Const CENTRAL_LOG As String = "CL"
    Public Const MY_LOG As String = "ML"
    Public Const CENTRAL_DAILY_REPORT As String = "CD"
    Public Const MY_DAILY_REPORT As String = "MD"

End Class

''' <summary>
''' These values are sent in the mode attribute. CHAT_SUMMARY and DAILY_REPORT are also the defaults
''' the request methods use when mode is empty.
''' </summary>
Public Class ReportMode

    Public Const CHAT_SUMMARY As String = "CHATSUMMARY"
    Public Const ROOM_USERS_CHAT_SUMMARY As String = "ROOMUSERSCHATSUMMARY"
    Public Const USER_WISE_CHAT_SUMMARY As String = "USERWISECHATSUMMARY"
    Public Const USER_DATE_CHAT_SUMMARY As String = "USERDATECHATSUMMARY"

    Public Const DAILY_REPORT As String = "DAILYREPORT"


End Class

''' <summary>
''' This type goes out as the request body and comes back as the reply body in the chat summary
''' exchange.
''' </summary>
Public Class ChatSummaryDetails

    Public Month As String
    Public Type As String
    Public Value As String
    Public ChildValue As String
    Public TotalVisible As Integer
    Public IsSortSize As Boolean
    Public IsFullLoad As Boolean
    Public ChatLogReports As List(Of ChatLogReportDetails)
    Public LastKey As String
    Public IsDone As Boolean

End Class

''' <summary>
''' Instances travel in the ChatLogReports list of ChatSummaryDetails.
''' </summary>
Public Class ChatLogReportDetails
    Public K As String
    Public N As String
    Public SC As Integer
    Public RC As Integer
    Public FC As Integer
    Public ID As Long
End Class

Public Class PollDetails
    Public Question As String
    Public Options As List(Of String)
    Public MultiAnswer As String
End Class

Public Class ReactedUserDetails
    Public Name As String
    Public Emoji As String
    Public PostedDate As String
    Public PhotoKey As String
End Class

Class ReportValueDetails
    Public Property Key As String
    Public Property Value As String
End Class

''' <summary>
''' This type plays the same round-trip role for daily reports: it is serialized by
''' RequestDailyReport and read back by ResponseDailyReport.
''' </summary>
Public Class DailySummaryDetails
    Public Department As String
    Public UserID As Long
    Public StartDate As String
    Public EndDate As String
    Public LastEndDate As String
    Public ScrollLimit As Short
    Public IsDone As Boolean
    Public IsFullLoad As Boolean
    Public IsScrollLoad As Boolean
    Public IsMaxUsers As Boolean
    Public DailyReports As List(Of DailyReportDetails)
End Class

Public Class DailyReportDetails
    Public DT As String ' DisplayTime
    Public UN As String ' UserName
    Public LT As String ' LoginTime
    Public OT As String ' Online Time
    Public WD As String ' WorkDuration, sum of online time
    Public BD As String ' Break Duration
End Class
