Imports OM.Packet.protocol.client
Imports OM.Plugin

''' <summary>
''' Delegates waiting for a server reply, keyed by the packet id (or a task name). DoTask(key, m)
''' runs the delegates of key with the reply and forgets them.
''' </summary>
Friend NotInheritable Class ToDoDelegateArgTask
    Private Shared ReadOnly _taskList As New OM.Client.SafeDictionary(Of String, List(Of TaskArgDelegate))
    Private Shared ReadOnly _pluginTaskList As New OM.Client.SafeDictionary(Of String, PluginArgDelegate)

    Public Shared Sub Add(ByVal key As String, ByVal taskDelegate As TaskArgDelegate)
        Try
            Dim tasks As List(Of TaskArgDelegate) = Nothing
            If Not _taskList.TryGetValue(key, tasks) Then
                tasks = New List(Of TaskArgDelegate)
                _taskList.Add(key, tasks)
            End If
            tasks.Add(taskDelegate)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>A plug-in's delegate gets the reply as its argument.</summary>
    Public Shared Sub AddPluginDelegate(ByVal key As String, ByVal pluginDelegate As PluginArgDelegate)
        Try
            _pluginTaskList.Remove(key)
            _pluginTaskList.Add(key, pluginDelegate)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        _taskList.Remove(key)
        _pluginTaskList.Remove(key)
    End Sub

    Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
        Return _taskList.ContainsKey(key) OrElse _pluginTaskList.ContainsKey(key)
    End Function

    Public Shared Sub DoTask(ByVal key As String, ByVal m As Message)
        Dim tasks As List(Of TaskArgDelegate) = Nothing
        Dim pluginDelegate As PluginArgDelegate = Nothing
        If _taskList.TryGetValue(key, tasks) Then _taskList.Remove(key)
        If _pluginTaskList.TryGetValue(key, pluginDelegate) Then _pluginTaskList.Remove(key)
        If tasks IsNot Nothing Then
            For Each t In tasks
                Try
                    t.Invoke(m)
                Catch ex As Exception
                    OM.Common.Func.LogData(ex)
                End Try
            Next
        End If
        Try
            If pluginDelegate IsNot Nothing Then pluginDelegate.Invoke(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub Dispose()
        _taskList.Clear()
        _pluginTaskList.Clear()
    End Sub

End Class
