''' <summary>Writes the plug-in's caught errors to the library's error log.</summary>
Public Class DebugLog
    Public Shared Sub Write(ByVal ex As Exception)
        OM.Common.Func.LogData(ex)
    End Sub
End Class
