' Decides whether an incoming notify message is a task plugin notice to sync rather than show, and
' resumes a pending to-do task with a log search result; both log and swallow exceptions.
#Region "Directives"

Imports OM
Imports OM.Common
Imports OM.Common.Func
Imports OM.Packet
Imports OM.R
Imports OM.Plugin
Imports OM.BackgroundWork
Imports OM.Message
Imports OM.Network
Imports OM.Room
Imports OM.Snip

#End Region

Partial Friend NotInheritable Class Actions
#Region "Incoming Packet Actions - Message Module"

#Region "Notification"


#End Region

#End Region

    Private Shared Function IsOutputTimeNotification(ByVal msg As protocol.client.Message) As Boolean
        Try
            Dim notify = msg.HasAttribute("notify")
            Dim isTask = msg.HasAttribute("task")

            ' Messages already marked "task", messages without a body, or a disabled task plugin
            ' all fall through to False.
            If notify AndAlso Not isTask AndAlso msg.Body IsNot Nothing AndAlso PluginServices.IsTaskPluginEnabled() Then
                Dim pnInfo = PluginServices.GetPluginOtherInfo("Task")
                If pnInfo IsNot Nothing AndAlso CBoolean(pnInfo.Information) Then
                    ' Lowercasing makes the match case-insensitive, so "New Comment : x" is
                    ' synced.
                    Dim body = msg.Body.ToLower()
                    If body.Contains("task :") OrElse body.Contains("new comment :") Then
                        SyncTaskPlugin(msg.Body)
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Also reached after any caught exception.
        Return False
    End Function

    Public Shared Sub ProcessEndLogSearch(ByVal args As Object())
        Try
            ' args(0) is the task key; an unknown key does nothing, otherwise args(1) is stored in
            ' Arg1 before DoTask runs.
            Dim inst As TaskInfo = ToDoTask.GetTask(CStr(args(0)))
            If inst IsNot Nothing Then
                inst.Arg1 = CStr(args(1))
                ToDoTask.DoTask(CStr(args(0)))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
