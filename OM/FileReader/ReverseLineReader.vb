Imports System.IO

Namespace FileReader

    ''' <summary>The lines of a text file, last line first (the file may be open for writing elsewhere).</summary>
    Public Class ReverseLineReader
        Implements IEnumerable(Of String)

        Private ReadOnly _path As String

        Public Sub New(path As String)
            _path = path
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Dim lines As New List(Of String)
            Using fs As New FileStream(_path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr As New StreamReader(fs)
                    Dim line As String = sr.ReadLine()
                    While line IsNot Nothing
                        lines.Add(line)
                        line = sr.ReadLine()
                    End While
                End Using
            End Using
            lines.Reverse()
            Return lines.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
