''' <summary>
''' Writes to the log when the client's UI thread stops answering while RD-Pro runs, and for how
''' long, so a frozen chat window during a share can be told apart from a slow agent.
''' </summary>
Public NotInheritable Class RdUiHangMonitor

    Private Const PROBE_INTERVAL_MS As Integer = 2000
    Private Const HANG_MS As Integer = 5000
    Private Shared ReadOnly _lock As New Object()
    Private Shared _thread As Threading.Thread

    ''' <summary>Starts watching the form's thread (once per process).</summary>
    Public Shared Sub Begin(form As Form)
        SyncLock _lock
            If _thread IsNot Nothing OrElse form Is Nothing Then Return
            _thread = New Threading.Thread(Sub() Watch(form)) With {.IsBackground = True, .Name = "rdpro-ui-monitor"}
            _thread.Start()
        End SyncLock
    End Sub

    Private Shared Sub Watch(form As Form)
        Try
            Do
                Threading.Thread.Sleep(PROBE_INTERVAL_MS)
                If form.IsDisposed Then Exit Do
                If Not form.IsHandleCreated Then Continue Do
                Dim answered As New Threading.ManualResetEvent(False)
                Dim sw As Stopwatch = Stopwatch.StartNew()
                form.BeginInvoke(New MethodInvoker(Sub() answered.Set()))
                If Not answered.WaitOne(HANG_MS) Then
                    LogData("RDPro: UI thread has not answered for " & HANG_MS & " ms")
                    answered.WaitOne()
                    LogData("RDPro: UI thread answered again after " & sw.ElapsedMilliseconds & " ms")
                End If
            Loop
        Catch ex As Exception
            LogData("RdUiHangMonitor", ex)
        End Try
        SyncLock _lock
            _thread = Nothing
        End SyncLock
    End Sub

End Class
