' Rebuilds complete records from a stream of text chunks, where each record ends with ";EOL;",
' deserializes each record into an OboDataDetails and raises PMessage with it. AddMessage puts
' chunks on a locked queue. Only the call that finds the queue empty starts draining, and
' ParseMessage and ReadFromQueue then call each other until no chunk is left. Text after the last
' delimiter stays in _remainingData until a later chunk completes it.
Imports OM.Common
Imports OM.OMDB.Table


Public Class JsonParser
    Private _remainingData As String = String.Empty
    Private _openBracesCount As Int16 = 0
    Private _closeBracesCount As Int16 = 0
    Private _writeQueue As Queue(Of String) = New Queue(Of String)
    Public Event PMessage(response As OboDataDetails)
    Private ReadOnly _lock As New Object

    Public Sub AddMessage(msg As String)
        Try

            ' The count is read before enqueueing, so a call that finds chunks already waiting
            ' only enqueues and leaves the parsing to the drain already running.
            Dim Check As Integer = WriteQueueCount()
            WriteQueueAdd(msg)
            If Check = 0 Then ReadFromQueue()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub ParseMessage(msg As String)
        Try
            _remainingData &= msg
            Dim sp As String = ";EOL;"

            Dim arrData() As String
            arrData = Split(_remainingData, sp)
            Dim numParts As Int16 = CShort(arrData.Length)
            Dim i As Int16
            ' Every part except the last is a complete record. For example, "a;EOL;b;EOL;c" splits
            ' into three parts: events are raised for "a" and "b", and "c" is kept as pending
            ' text.
            For i = 0 To numParts - 2
                If Not String.IsNullOrWhiteSpace(arrData(i)) Then
                    Try
                        RaiseEvent PMessage(ModCommon.ToClassObject(Of OboDataDetails)(arrData(i)))
                    Catch ex As Exception
                        LogData(ex)
                    End Try
                End If
                _remainingData = String.Empty
            Next

            ' When there is no delimiter, the loop does not run and the whole buffer stays
            ' pending. The last part is empty when the data ended exactly on ";EOL;".
            If numParts > 1 Then
                If Not String.IsNullOrEmpty(arrData(numParts - 1)) Then
                    _remainingData &= arrData(numParts - 1)
                End If
            End If

            ' Parses the next queued chunk, so the queue drains recursively, one chunk per call.
            ReadFromQueue()
        Catch ex As Exception
            ' On any failure, the pending partial record is discarded.
            _remainingData = String.Empty
            LogData(ex)
        End Try
    End Sub

    Private Sub WriteQueueAdd(msg As String)
        SyncLock _lock
            Try
                _writeQueue.Enqueue(msg)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns an empty string when the queue is empty. ReadFromQueue treats that, or an empty
    ''' queued chunk, as the end of draining.
    ''' </summary>
    Private Function WriteQueuePull() As String
        Dim retmsg As String = String.Empty
        SyncLock _lock
            Try
                If _writeQueue IsNot Nothing AndAlso _writeQueue.Count > 0 Then
                    retmsg = _writeQueue.Dequeue
                End If
            Catch ex As Exception
                LogData("*** Error in WriteQueuePull", ex)
            End Try
        End SyncLock
        Return retmsg
    End Function

    Private Function WriteQueueCount() As Integer
        Dim ret As Integer
        SyncLock _lock
            Try
                ret = _writeQueue.Count
            Catch ex As Exception
            End Try
        End SyncLock
        Return ret
    End Function


    Private Sub ReadFromQueue()
        Try
            Dim msg As String = WriteQueuePull()
            If Not String.IsNullOrEmpty(msg) Then ParseMessage(msg)
        Catch ex As Exception
            LogData("*** Error in SendFromQueue", ex)
        End Try
    End Sub


    Public Sub Dispose()
        Try
            If _writeQueue IsNot Nothing Then
                _writeQueue.Clear()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
