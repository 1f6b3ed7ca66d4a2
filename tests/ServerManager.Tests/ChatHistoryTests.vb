Imports System.IO
Imports ServerManager
Imports Xunit

Public Class ChatHistoryTests

    <Fact>
    Public Sub ReadLog_GivesTheMonthsMessagesInTheRangeOldestFirst()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "smtest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            File.WriteAllLines(Path.Combine(dir, "202601.csv"), {
                "2026-01-05 10:00:00,7,S,Ann,m1,hello>C> world",
                "2026-01-06 11:00:00,7,R,Bob,m2,say >DOQS>hi>DOQS>",
                "2026-01-20 09:00:00,7,R,Bob,m3,too late"})
            Dim log = CsvLog.ReadLog(dir, #1/1/2026#, #1/10/2026#)
            Assert.Equal({"hello, world", "say ""hi"""}, log.Select(Function(d) d.Message).ToArray())
            Assert.Equal({"m1", "m2"}, log.Select(Function(d) d.MessageID).ToArray())
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
