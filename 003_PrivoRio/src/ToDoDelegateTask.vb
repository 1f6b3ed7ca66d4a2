''' <summary>
''' Holds keyed queues of delegates, invoked without arguments, so work can be deferred and run
''' later. Add appends to a key's queue and creates it on first use. DoTask(key) runs that queue in
''' order and then removes the key, while DoAllTask runs only the first pending delegate of each key
''' and then clears every key. Init must run before Add or the lookups, since they read _taskList
''' without a Nothing check; Dispose sets it back to Nothing.
''' </summary>
Friend NotInheritable Class ToDoDelegateTask
    Private Shared _taskList As OM.Client.SafeDictionary(Of String, DelegateTaskInfo)

    Public Shared Sub Init()
        If _taskList IsNot Nothing Then
            _taskList.Clear()
            _taskList = Nothing
        End If
        _taskList = New OM.Client.SafeDictionary(Of String, DelegateTaskInfo)
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal taskDelegate As TDTaskDelegate)
        Try
            Dim tInfo As DelegateTaskInfo = Nothing
            Dim isNewTask As Boolean
            ' An existing key reuses its queue; a new DelegateTaskInfo is added to the dictionary
            ' only after its first delegate is queued. Any error, such as calling before Init, is
            ' swallowed.
            If CheckTaskExists(key) Then tInfo = GetTask(key)
            If tInfo Is Nothing Then
                tInfo = New DelegateTaskInfo
                isNewTask = True
            End If
            tInfo.ElementQueue.Enqueue(taskDelegate)
            If isNewTask Then _taskList.Add(key, tInfo)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        Try
            If _taskList Is Nothing Then Exit Sub
            _taskList.Remove(key)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
        Return _taskList.ContainsKey(key)
    End Function

    Public Shared Function GetTask(ByVal key As String) As DelegateTaskInfo
        Dim result As DelegateTaskInfo = Nothing
        Try
            If CheckTaskExists(key) Then result = _taskList.Item(key)
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Shared Function GetTasks() As DelegateTaskInfo()
        Return _taskList.Copy()
    End Function

    Public Shared Function GetTasksCount() As Integer
        Return _taskList.Count
    End Function

    Public Shared Sub DoTask(ByVal key As String)
        Try
            Dim tInfo As DelegateTaskInfo = GetTask(key)
            If tInfo IsNot Nothing Then
                ' Delegates added to the same key while this runs land in the same queue and are
                ' run by this loop before the key is removed.
                Do While tInfo.ElementQueue.Count > 0
                    Dim ele As TDTaskDelegate = tInfo.ElementQueue.Dequeue
                    DoTask(tInfo, ele)
                Loop
                Remove(key)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub DoTask(ByVal tInfo As DelegateTaskInfo)
        Try
            Dim ele As TDTaskDelegate = tInfo.ElementQueue.Dequeue
            DoTask(tInfo, ele)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub DoTask(ByVal tInfo As DelegateTaskInfo, ByVal ele As TDTaskDelegate)
        Try
            ' Each delegate's exception is caught and logged, so one failure does not stop the
            ' rest of its queue.
            ele.Invoke()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub DoAllTask()
        If _taskList.Count = 0 Then Exit Sub

        ' Iterates the array returned by GetTasks rather than the live dictionary.
        For Each task As DelegateTaskInfo In GetTasks()
            If task.ElementQueue.Count > 0 Then DoTask(task)
        Next

        _taskList.Clear()
    End Sub

    Public Shared Sub Dispose()
        If _taskList IsNot Nothing Then
            _taskList.Clear()
        End If
        _taskList = Nothing
    End Sub

End Class

Friend NotInheritable Class DelegateTaskInfo
    Public ElementQueue As New Queue(Of TDTaskDelegate)
End Class
