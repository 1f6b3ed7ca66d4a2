Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports Xunit

''' <summary>The view log ("View Log" from the main menu or a chat): the logged messages of a date range, as its page shows them.</summary>
Public Class ViewLogTests

    <Fact>
    Public Sub TheMessagesOfTheChosenMonthAreShownAndThoseOfOtherMonthsAreNot()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-vl-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        Modcommon.ICHAT_DESIGN = New PrivoRio.DefaultChatView()
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})
        Dim dec As New Date(2026, 12, 3, 9, 15, 0)
        Dim nov As New Date(2026, 11, 20, 16, 0, 0)
        For Each row In {New UserLog With {.MessageID = "d1", .UserID = 2, .Type = "R", .FromName = "BOB", .ToName = "Me", .Message = "budget for january", .CreatedTime = ToStandardDateString(dec)},
                         New UserLog With {.MessageID = "d2", .UserID = 2, .Type = "S", .FromName = "Me", .ToName = "BOB", .Message = "sent it already", .CreatedTime = ToStandardDateString(dec.AddMinutes(3))},
                         New UserLog With {.MessageID = "n1", .UserID = 2, .Type = "R", .FromName = "BOB", .ToName = "Me", .Message = "old november note", .CreatedTime = ToStandardDateString(nov)},
                         New UserLog With {.MessageID = "d3", .UserID = 3, .Type = "R", .FromName = "R&D <Sales>", .ToName = "Me", .Message = "see the plan", .CreatedTime = ToStandardDateString(dec.AddMinutes(5))},
                         New UserLog With {.MessageID = "d4", .UserID = 3, .Type = "R", .IsMail = True, .Subject = "Q1 <draft>", .FromName = "R&D <Sales>", .ToName = "Me", .Message = "the draft", .CreatedTime = ToStandardDateString(dec.AddMinutes(6))}}
            Modcommon.OMLOGDB.InsertUserLogTable(Modcommon.OMLOGDB.CTableName(ToDateTime(row.CreatedTime)), row)
        Next

        Dim view As New PrivoRio.ViewLog(1, "Me", Nothing)
        view.AppendLogforDate(Modcommon.OMLOGDB.CTableName(dec), New Date(2026, 12, 1), New Date(2026, 12, 31, 23, 59, 59))
        Dim html As String = view.GetLogList()

        Assert.Contains("budget for january", html)
        Assert.Contains("sent it already", html)
        Assert.DoesNotContain("old november note", html)
        Assert.True(html.IndexOf("budget for january") < html.IndexOf("sent it already"))
        ' names and subjects are shown as text, not as markup
        Assert.Contains("R&amp;D &lt;Sales&gt;", html)
        Assert.Contains("Q1 &lt;draft&gt;", html)
        Assert.DoesNotContain("<Sales>", html)
    End Sub

    <Fact>
    Public Sub ADayOfAnotherMonthWithTheSameDayNumberHasItsOwnHeaderAndItsGroupChats()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-vl-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        Modcommon.ICHAT_DESIGN = New PrivoRio.DefaultChatView()
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})
        Dim dec As New Date(2026, 12, 5, 9, 15, 0)
        Dim nov As New Date(2026, 11, 5, 16, 0, 0)
        Dim row = Function(id As String, d As Date, text As String, gkey As String) New UserViewLog With {.MessageID = id, .UserID = 2, .Type = "R", .FromName = "BOB", .ToName = "Me", .Message = text,
                                                                                                          .CreatedTime = ToStandardDateString(d), .CreatedDateOnly = d.ToString("yyyy-MM-dd"), .IsGroupChat = gkey IsNot Nothing, .GroupChatKey = gkey}

        ' a log of two months, its rows filled as the log database gives them
        Dim rows As New List(Of UserViewLog) From {row("d1", dec, "budget for january", Nothing), row("n1", nov, "old november note", Nothing),
                                                   row("g1", nov.AddMinutes(5), "november team talk", "g1@chat.local")}
        rows.ForEach(Sub(r) Modcommon.OMLOGDB.ReplaceUserLogNullValues(r))
        Dim view As New PrivoRio.ViewLog(1, "Me", Nothing)
        view.ChatLogList(rows)
        Dim html As String = view.GetLogList()

        Assert.Contains(nov.ToString("dd/MM/yyyy"), html)
        Assert.Contains("old november note", html)
        Assert.Contains("november team talk", html)
    End Sub

    <Fact>
    Public Sub AFileLoggedUnderABareNameStillHasItsEntry()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-vl-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMLOGDB = New OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        Modcommon.ICHAT_DESIGN = New PrivoRio.BubbleChatView()
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})

        ' a received file whose log row holds no folder and no copy is kept offline
        Dim html As String = New PrivoRio.ViewLog(1, "Me", Nothing).GetFileLogHtml("2@chat.local", Now, "minutes.docx", "minutes.docx", "file received", "BOB", "h9")

        Assert.NotNull(html)
        Assert.Contains("minutes.docx", html)
        Assert.Contains("id='h9'", html)
    End Sub

    <Fact>
    Public Sub AReceivedImageWithBracesInItsNameHasItsEntry()
        Dim dir = Path.Combine(Path.GetTempPath(), "pr-vl-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.ICHAT_DESIGN = New PrivoRio.BubbleChatView()
        ExClient.Init(New XMPPClient With {.UserId = 1, .UserKey = "1@chat.local", .Displayname = "Me", .MyJid = New Jid("1@chat.local")})
        Dim file = Path.Combine(dir, "plan {draft}.png")
        Using bmp As New Drawing.Bitmap(8, 8)
            bmp.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using

        Dim html As String = New PrivoRio.ViewLog(1, "Me", Nothing).GetFileLogHtml("2@chat.local", Now, "plan {draft}.png", file, "file received", "BOB", "h7", False, 8, 8)

        Assert.Contains("id='s_h7'", html)
        Assert.Contains("plan {draft}.png", html)
    End Sub

End Class
