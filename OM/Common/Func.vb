Imports System.IO

Namespace Common

    ''' <summary>Shared helpers of the library; LogData writes the error log that the view-log screens read.</summary>
    Public Module Func

        Public Sub LogData(ex As Exception)
            LogData("", ex)
        End Sub

        Public Sub LogData(message As String, Optional ex As Exception = Nothing)
            Try
                Dim dir As String = Path.Combine(Path.GetTempPath(), "OM")
                Directory.CreateDirectory(dir)
                Dim text As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message
                If ex IsNot Nothing Then text &= " " & ex.ToString()
                File.AppendAllText(Path.Combine(dir, "Error.log"), text & Environment.NewLine)
            Catch
            End Try
        End Sub

    End Module

End Namespace
