Imports System.IO
Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports ServerManager
Imports Xunit

' The tests share the program's globals (gLS, COMPANY_ID, the web API token), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A user's chat history: the month CSV files under the log path (Settings LP) read back and shown as HTML.</summary>
Public Class ChatHistoryTests

    <Fact>
    Public Sub AppendLog_ShowsTheUsersMessagesFromTheLogPath()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "smtest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            gLS = New LSRepository("D", Path.Combine(dir, "OMLS.db3"))
            ' As Main_Load sets them.
            PHOTO_PATH = Path.Combine(dir, "Photos")
            PHOTO_SMALL_PATH = Path.Combine(PHOTO_PATH, "Small")
            COMPANY_ID = gLS.AddCompany(New Company With {.CompanyName = "Acme"})
            Dim logDir As String = Path.Combine(dir, "logs")
            gLS.SaveSettings(New Settings With {.CompanyID = COMPANY_ID, .Type = "LP", .Value = logDir})
            Dim userID As Long = gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "Ann Lee", .LoginName = "ann", .Active = True, .Role = "U"})
            Dim userDir As String = Path.Combine(logDir, CStr(COMPANY_ID), CStr(userID))
            Directory.CreateDirectory(userDir)
            File.WriteAllLines(Path.Combine(userDir, Date.UtcNow.ToString("yyyyMM") & ".csv"),
                               {Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") & ",99,S,Ann Lee,m1,quarterly numbers>C> please,0,,0,0",
                                Date.UtcNow.AddDays(-3).ToString("yyyy-MM-dd HH:mm:ss") & ",99,S,Ann Lee,m0,old news,0,,0,0"})

            Dim view As New ViewLog()
            view.AppendLog(Date.UtcNow.Date.AddDays(-1), Date.UtcNow.Date.AddDays(1), userID, False)
            Dim html As String = view.GetLogList()

            Assert.Contains("quarterly numbers, please", html)
            Assert.Contains("Ann Lee", html)
            Assert.DoesNotContain("old news", html)
        Finally
            gLS.Close()
            gLS = Nothing
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
