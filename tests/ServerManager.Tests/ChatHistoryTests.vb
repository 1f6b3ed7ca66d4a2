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
        Dim html As String = ShowLog({Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") & ",99,S,Ann Lee,m1,quarterly numbers>C> please,0,,0,0",
                                      Date.UtcNow.AddDays(-3).ToString("yyyy-MM-dd HH:mm:ss") & ",99,S,Ann Lee,m0,old news,0,,0,0"})

        Assert.Contains("quarterly numbers, please", html)
        Assert.Contains("Ann Lee", html)
        Assert.DoesNotContain("old news", html)
    End Sub

    <Fact>
    Public Sub AppendLog_ShowsADeletedFileAsDeleted()
        Dim html As String = ShowLog({Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") & ",99,S,Ann Lee,m2,[File:budget.xlsx - 12 KB],0,,0,1,0,,,,,,0,1"})

        Assert.Contains("@Deleted", html)
        Assert.DoesNotContain("budget.xlsx", html)
    End Sub

    <Fact>
    Public Sub AppendLog_ShowsACallAtItsLoggedTime()
        Dim stamp As String = Date.UtcNow.AddHours(-5).ToString("yyyy-MM-dd HH:mm:ss")
        ' columns 10 to 27 empty, 28 = voice call
        Dim html As String = ShowLog({stamp & ",99,S,Ann Lee,m3,Call duration 00:01:05,0,,0,0" & New String(","c, 19) & "1"})

        Assert.Contains("class=""msg_time"">" & Date.Parse(stamp).ToLocalTime().ToShortTimeString() & "</div>", html)
    End Sub

    <Fact>
    Public Sub AppendLog_ShowsAPluginImageFromAnHttpsAddress()
        ' a group chat row (7, 8) whose plug-in file (29) is the picture "7-chart.png", its name in Base64 in the address
        Dim html As String = ShowLog({Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") & ",99,R,Bot,m4,https://files.example/plugins/Ny1jaGFydC5wbmc.png,0,grp1,1,0" & New String(","c, 20) & "1"})

        Assert.Contains("src='https://files.example/plugins/Ny1jaGFydC5wbmc.png'", html)
    End Sub

    ''' <summary>Ann's log with the given CSV rows in the month file of the first row, shown for yesterday to tomorrow.</summary>
    Private Shared Function ShowLog(rows As String()) As String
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
            File.WriteAllLines(Path.Combine(userDir, rows(0).Substring(0, 7).Replace("-", "") & ".csv"), rows)

            Dim view As New ViewLog()
            view.AppendLog(Date.UtcNow.Date.AddDays(-1), Date.UtcNow.Date.AddDays(1), userID, False)
            Return view.GetLogList()
        Finally
            gLS.Close()
            gLS = Nothing
            Directory.Delete(dir, True)
        End Try
    End Function

End Class
