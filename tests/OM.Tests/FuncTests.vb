Imports System.IO
Imports Xunit

Public Class FuncTests

    <Fact>
    Public Sub LogDataAppendsToTheErrorLog()
        Dim logFile As String = Path.Combine(Path.GetTempPath(), "OM", "Error.log")
        Dim before As Long = If(IO.File.Exists(logFile), New FileInfo(logFile).Length, 0)
        OM.Common.Func.LogData("FuncTests", New InvalidOperationException("boom"))
        Dim text As String = IO.File.ReadAllText(logFile)
        Assert.True(New FileInfo(logFile).Length > before)
        Assert.Contains("FuncTests", text)
        Assert.Contains("boom", text)
    End Sub

End Class
