' Keeps named queues of pending requests in one shared list and drains them later. Add finds or
' creates the TaskQueueInfo for a key under a lock and enqueues the request. DoTask(key) dequeues
' every item, hands it to the private overload, then removes that key's entry. DoAllTask runs
' every non-empty entry from a snapshot and then sweeps out the empty ones. Only PRE_REQUEST items
' are sent through OBO_CLIENT.Send; items under other keys are dequeued with no effect. Dispose
' empties the list without sending anything.
Imports OM.Common

Friend NotInheritable Class ToDoQueueTask
    ''' <summary>
    ''' Shared by all callers. _lock guards Add, Remove, Dispose and the final sweep in DoAllTask.
    ''' </summary>
    Private Shared _taskList As New List(Of TaskQueueInfo)
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub Add(ByVal key As String, ByVal request As Object)
        Try
            Dim info As TaskQueueInfo = Nothing
            Dim isnew As Boolean = False
            SyncLock _lock
                ' The lookup and the insert happen under one lock, so two Adds with the same key
                ' share a single entry.
                If CheckTaskExists(key) Then
                    info = GetTask(key)
                End If
                If info Is Nothing Then
                    info = New TaskQueueInfo
                    info.Key = key
                    isnew = True
                End If
                info.ElementQueue.Enqueue(request)
                ' An existing entry is already in the list. A new entry is added only after its
                ' first request is queued.
                If isnew Then
                    _taskList.Add(info)
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        Try
            SyncLock _lock
                If _taskList Is Nothing Then Return
                ' For an unknown key, GetTask returns Nothing and List.Remove returns False, so
                ' nothing changes.
                _taskList.Remove(GetTask(key))
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
        ' Returns True if any entry has the key. An empty list gives False.
        Return _taskList.Where(Function(t) t.Key = key).Count > 0
    End Function

    Public Shared Function GetTask(ByVal key As String) As TaskQueueInfo
        Dim tInfo As TaskQueueInfo = Nothing
        Try
            If CheckTaskExists(key) Then
                ' Returns the first entry for the key, or Nothing when there is none or the lookup
                ' throws.
                tInfo = (From t As TaskQueueInfo In _taskList
                        Where t.Key = key).FirstOrDefault
            End If
        Catch ex As Exception
        End Try
        Return tInfo
    End Function

    Public Shared Function GetTasks() As TaskQueueInfo()
        ' Returns a copy, so callers iterate over a snapshot that later Adds and Removes do not
        ' alter.
        Return _taskList.ToArray
    End Function

    Public Shared Function GetTasksCount() As Integer
        Return _taskList.Count
    End Function

    Public Shared Sub DoTask(ByVal key As String)
        Try
            Dim tInfo As TaskQueueInfo = GetTask(key)
            If Not tInfo Is Nothing Then
                tInfo.IsProcess = True
                ' Loops until the queue is empty, so requests enqueued for this key before the
                ' loop ends are drained in the same pass.
                While tInfo.ElementQueue.Count > 0
                    Dim element As Object = tInfo.ElementQueue.Dequeue
                    DoTask(tInfo, element)
                End While
                Remove(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub DoTask(ByVal tInfo As TaskQueueInfo, ByVal request As Object)
        Try
            ' Example: after Add("PRE_REQUEST", r), DoTask("PRE_REQUEST") passes r to
            ' OBO_CLIENT.Send(Of Object).
            If tInfo.Key = ToDoTaskKeywords.PRE_REQUEST Then
                ModCommon.OBO_CLIENT.Send(Of Object)(request)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub DoAllTask()
        Try
            If _taskList.Count = 0 Then Return
            Dim tasks As TaskQueueInfo() = GetTasks()
            Dim t As TaskQueueInfo
            For i As Integer = 0 To tasks.Length - 1
                t = tasks(i)
                ' Empty entries are skipped here and removed by the sweep below.
                If t.ElementQueue.Count > 0 Then
                    DoTask(t.Key)
                End If
            Next
            ' Removes afterwards the copied entries whose queues are empty; entries added after the
            ' copy was taken stay queued.
            SyncLock _lock
                For Each c As TaskQueueInfo In tasks
                    If c.ElementQueue.Count = 0 Then _taskList.Remove(c)
                Next
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub Dispose()
        Try
            SyncLock _lock
                If Not _taskList Is Nothing Then
                    ' Queued requests are discarded, not sent.
                    _taskList.Clear()
                End If
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class

''' <summary>
''' One key's first-in, first-out queue of requests.
''' </summary>
Friend NotInheritable Class TaskQueueInfo
    Public Key As String
    Public ElementQueue As New Queue(Of Object)
    Public IsProcess As Boolean
End Class

Friend NotInheritable Class ToDoTaskKeywords
    Public Const PRE_REQUEST As String = "PRE_REQUEST"
End Class
