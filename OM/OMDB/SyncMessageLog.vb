Imports System.IO

Namespace OMDB

    ''' <summary>
    ''' IDs of messages that arrived while the history was being synced, one a line, in a file
    ''' beside the log database; the sync drops these from what it downloads.
    ''' </summary>
    Public Class SyncMessageLog

        Friend Shared FilePath As String = Path.Combine(Path.GetTempPath(), "SyncMessageLog.txt")
        Private Shared ReadOnly _lock As New Object

        Public Shared Sub Write(messageID As String)
            SyncLock _lock
                IO.File.AppendAllText(FilePath, messageID & vbCrLf)
            End SyncLock
        End Sub

        Public Shared Function Read() As String
            SyncLock _lock
                Return If(IO.File.Exists(FilePath), IO.File.ReadAllText(FilePath), String.Empty)
            End SyncLock
        End Function

        Public Shared Sub DeleteFile()
            SyncLock _lock
                If IO.File.Exists(FilePath) Then IO.File.Delete(FilePath)
            End SyncLock
        End Sub

    End Class

End Namespace
