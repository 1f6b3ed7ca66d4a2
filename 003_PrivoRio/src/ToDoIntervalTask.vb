Imports System.Threading

''' <summary>
''' Delegates run once, on a pool thread, a number of seconds after they are added. A key holds
''' one pending task: adding the same key again replaces it and starts its wait again, so a burst
''' of calls runs the work once.
''' </summary>
Friend NotInheritable Class ToDoIntervalTask

    Private Shared ReadOnly _tasks As New Dictionary(Of String, Timer)
    Private Shared ReadOnly _lock As New Object

    Public Shared Sub Add(key As String, task As IntervalTaskDelegate, seconds As Integer)
        Schedule(key, Sub() task(), seconds)
    End Sub

    Public Shared Sub Add(key As String, task As IntervalTaskArgDelegate, seconds As Integer, ParamArray args() As String)
        Schedule(key, Sub() task(args), seconds)
    End Sub

    Public Shared Sub Add(key As String, task As Action(Of String, String, String), seconds As Integer, arg1 As String, arg2 As String, arg3 As String)
        Schedule(key, Sub() task(arg1, arg2, arg3), seconds)
    End Sub

    Private Shared Sub Schedule(key As String, work As Action, seconds As Integer)
        Try
            SyncLock _lock
                RemoveTask(key)
                Dim t As Timer = Nothing
                t = New Timer(Sub()
                                  SyncLock _lock
                                      Dim current As Timer = Nothing
                                      If Not _tasks.TryGetValue(key, current) OrElse current IsNot t Then Return
                                      _tasks.Remove(key)
                                  End SyncLock
                                  t.Dispose()
                                  Try
                                      work()
                                  Catch ex As Exception
                                      LogData("ToDoIntervalTask-" & key, ex)
                                  End Try
                              End Sub, Nothing, Timeout.Infinite, Timeout.Infinite)
                _tasks(key) = t
                t.Change(Math.Max(0, seconds) * 1000, Timeout.Infinite)
            End SyncLock
        Catch ex As Exception
            LogData("ToDoIntervalTask-Add", ex)
        End Try
    End Sub

    Public Shared Function CheckTaskExists(key As String) As Boolean
        SyncLock _lock
            Return _tasks.ContainsKey(key)
        End SyncLock
    End Function

    ''' <summary>Drops the pending task of key without running it.</summary>
    Public Shared Sub RemoveTask(key As String)
        SyncLock _lock
            Dim t As Timer = Nothing
            If _tasks.TryGetValue(key, t) Then
                _tasks.Remove(key)
                t.Dispose()
            End If
        End SyncLock
    End Sub

    ''' <summary>Drops every pending task (sign-out, exit).</summary>
    Public Shared Sub Dispose()
        SyncLock _lock
            For Each t In _tasks.Values
                t.Dispose()
            Next
            _tasks.Clear()
        End SyncLock
    End Sub

End Class
