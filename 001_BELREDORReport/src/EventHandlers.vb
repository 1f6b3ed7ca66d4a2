' Lets report components signal each other through shared events instead of holding references to
' one another. A producer calls a Raise method, which fires the matching event to every
' subscriber. Each raise is wrapped so that a handler's exception is logged rather than passed
' back to the caller.
Imports OM.Packet
Imports OM.Common

''' <summary>
''' A shared event keeps each subscribed handler, and the object behind it, alive until
''' RemoveHandler is called. Short-lived forms should detach their handlers when they close.
''' </summary>
Public Class EventHandlers
    Public Shared Event ReceivedGroupsRooms(groupsRooms As ReportGroupsRooms)
    Public Shared Event ReceivedChatLogSummary(mode As String, summaryDetails As ChatSummaryDetails)
    Public Shared Event ReceivedReportLog(key As String, rootPath As String)
    Public Shared Event ReceivedFilterUser(msg As protocol.client.Message)
    Public Shared Event ReportTabChanged(tabName As String)
    Public Shared Event ReceivedDailyReportSummary(mode As String, summaryDetails As DailySummaryDetails)

    Public Shared Sub RaiseReceivedGroupsRooms(groupsRooms As ReportGroupsRooms)
        ' RaiseEvent runs handlers synchronously, on the caller's thread, in subscription order.
        ' If one throws, the remaining handlers are skipped for that raise and the exception goes
        ' to Func.LogData. With no subscribers, RaiseEvent does nothing.
        Try
            RaiseEvent ReceivedGroupsRooms(groupsRooms)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RaiseReceivedChatLogSummary(mode As String, summaryDetails As ChatSummaryDetails)
        Try
            RaiseEvent ReceivedChatLogSummary(mode, summaryDetails)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseReceivedReportLog(ByVal key As String, ByVal rootPath As String)
        Try
            RaiseEvent ReceivedReportLog(key, rootPath)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RaiseReceivedFilterUser(msg As protocol.client.Message)
        Try
            RaiseEvent ReceivedFilterUser(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RaiseReportTabChanged(tabName As String)
        Try
            RaiseEvent ReportTabChanged(tabName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseReceivedDailyReportSummary(mode As String, summaryDetails As DailySummaryDetails)
        Try
            RaiseEvent ReceivedDailyReportSummary(mode, summaryDetails)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
