' Recognizes incoming notifications that belong to the task plugin and hands them off, and
' completes a queued to-do task when a log search finishes. Errors in either path are logged, not
' rethrown.
Imports NHunspellExtender
Imports OM.Common
Imports OM.DragDrop
Imports OM.Message
Imports OM.Packet
Imports OM.Packet.protocol.server
Imports OM.Plugin
Imports OM.Structure
Imports OM.User

Partial Friend NotInheritable Class Actions
    Private Shared Function IsOutputTimeNotification(ByVal msg As OM.Packet.protocol.client.Message) As Boolean
        Try
            Dim notify As Boolean = msg.HasAttribute("notify")
            Dim task As Boolean = msg.HasAttribute("task")

            ' Only a body with "notify" set and "task" unset qualifies, and only while the task
            ' plugin is enabled and its Information flag parses true.
            If notify AndAlso task = False AndAlso msg.Body IsNot Nothing AndAlso PluginServices.IsTaskPluginEnabled() Then
                Dim plugin As PluginOtherInfo = PluginServices.GetPluginOtherInfo("Task")
                If plugin IsNot Nothing AndAlso Func.CBoolean(plugin.Information) Then
                    ' Lowercasing makes "Task :" and "TASK :" match too.
                    Dim s As String = msg.Body.ToLower()
                    If s.Contains("task :") OrElse s.Contains("new comment :") Then
                        SyncTaskPlugin(msg.Body)
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' Any failed check or caught exception reports the message as not handled.
        Return False
    End Function

    ''' <summary>
    ''' args(0) is the lookup string for both GetTask and DoTask, and args(1) is stored in Arg1
    ''' before the task runs; an unknown key does nothing.
    ''' </summary>
    Public Shared Sub ProcessEndLogSearch(args As Object())
        Try
            Dim task As TaskInfo = ToDoTask.GetTask(CStr(args(0)))
            If task IsNot Nothing Then
                task.Arg1 = CStr(args(1))
                ToDoTask.DoTask(CStr(args(0)))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
