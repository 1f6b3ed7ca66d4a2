' Reads release notes stored as JSON in ReleaseNotes.txt beside the executable, into Version,
' ReleaseNotes and Role fields.
Imports System.IO
Imports OM.Common
Imports Newtonsoft.Json

Public Class ReleaseNotesHelper

    Public Shared FileName As String

    Public Shared Sub Init()
        Try
            FileName = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "ReleaseNotes.txt")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function Load() As ReleaseNotesConfigArgs
        Try
            ' The path is set lazily, so Load works without an earlier Init.
            If String.IsNullOrEmpty(FileName) Then
                Init()
            End If
            ' Load returns Nothing when the file is absent. It also returns Nothing when reading
            ' or parsing throws, because the error is logged and the function then ends without a
            ' value.
            If Not File.Exists(FileName) Then
                Return Nothing
            Else
                Return JsonConvert.DeserializeObject(Of ReleaseNotesConfigArgs)(File.ReadAllText(FileName))
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

End Class

Public Class ReleaseNotesConfigArgs
    Public Version As String
    Public ReleaseNotes As String
    Public Role As String
End Class
