Imports System.IO
Imports System.Threading

Namespace OMSockets
    ''' <summary>A read-only stream fed with received blocks; Read waits for data until Finish.</summary>
    Public Class BlockingStream
        Inherits Stream

        Private ReadOnly _blocks As New Queue(Of Byte())
        Private _current As Byte()
        Private _offset As Integer
        Private _finished As Boolean

        Public Sub Add(b As Byte())
            SyncLock _blocks
                _blocks.Enqueue(b)
                Monitor.PulseAll(_blocks)
            End SyncLock
        End Sub

        Public Sub Finish()
            SyncLock _blocks
                _finished = True
                Monitor.PulseAll(_blocks)
            End SyncLock
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            If _current Is Nothing OrElse _offset >= _current.Length Then
                SyncLock _blocks
                    While _blocks.Count = 0
                        If _finished Then Return 0
                        Monitor.Wait(_blocks)
                    End While
                    _current = _blocks.Dequeue()
                    _offset = 0
                End SyncLock
            End If
            Dim n = Math.Min(count, _current.Length - _offset)
            Array.Copy(_current, _offset, buffer, offset, n)
            _offset += n
            Return n
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = False
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Sub Flush()
        End Sub
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
