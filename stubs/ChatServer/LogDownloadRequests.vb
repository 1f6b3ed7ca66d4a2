' Stands in for the chat server's log download (cmd 90): the month logs it keeps are zipped and sent to the asker as a file
' transfer (SI offer, then the blocks once the client accepts), as the client's OM.File.FileTransfer receives files.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports OM.Packet.protocol.advanced

''' <summary>
''' Answers mt=5 cmd=90: the asker's own month logs (Download Logs), or with viewcentrallog / report those of the user or
''' room the message is addressed to, for the last "month" months or the sdate..edate range (month = -1).
''' </summary>
Public Class LogDownloadRequests

    Private Const BLOCK_SIZE As Integer = 12288
    Private Const IBB_NS As String = "http://jabber.org/protocol/ibb"
    ''' <summary>Offers waiting for the client's answer: sid to the zip.</summary>
    Private Shared ReadOnly _pending As New Dictionary(Of String, String)

    Public Shared Function Handle(server As ChatServer, session As ClientSession, msg As Message) As Boolean
        If msg.GetAttribute("mt") <> "5" OrElse msg.GetAttribute("cmd") <> "90" Then Return False
        Dim other As Boolean = (msg.HasAttribute("viewcentrallog") OrElse msg.HasAttribute("report")) AndAlso msg.To IsNot Nothing
        Dim owner As String = If(Not other, session.User.UserID.ToString(),
                                 If(ChatServer.IsRoom(msg.To), msg.To.Bare, ChatServer.UserIdOf(msg.To).ToString()))
        Dim files = MonthFiles(server.ChatLogDir(owner), msg)
        If files.Count = 0 Then
            ' no logs: the answer without a body
            Dim none As New Message With {.Type = msg.Type, .To = New Jid(session.FullJid), .Id = msg.Id}
            ChatServer.CopyAttributes(msg, none, "mt", "cmd", "viewcentrallog", "report", "pluginid")
            session.Send(none)
            Return True
        End If
        Dim sid = Guid.NewGuid().ToString("N")
        Dim zip = Path.Combine(server.DataDir, "Downloads", sid & ".zip")
        Directory.CreateDirectory(Path.GetDirectoryName(zip))
        Using archive = ZipFile.Open(zip, ZipArchiveMode.Create)
            For Each f In files
                archive.CreateEntryFromFile(f, Path.GetFileName(f))
            Next
        End Using
        SyncLock _pending
            _pending(sid) = zip
        End SyncLock
        ' The offer comes from the user or room whose logs these are: the client files them under that JID.
        Dim offer As New IQ(IqType.set, New Jid(If(other, msg.To, New Jid(session.FullJid)).Bare), New Jid(session.FullJid)) With {.Id = sid}
        offer.AddChild(New SI With {.Id = sid, .File = New SiFile With {.Name = "logs" & Now.ToString("yyyyMMddHHmmss") & ".zip", .Size = New FileInfo(zip).Length}})
        offer.SetAttribute("hash", sid)
        offer.SetAttribute("downloadlogs", "1")
        offer.SetAttribute("silent", "1")
        ChatServer.CopyAttributes(msg, offer, "viewcentrallog", "report", "pluginid")
        session.Send(offer)
        Return True
    End Function

    ''' <summary>The months asked for: the last "month" months, or the months of sdate..edate.</summary>
    Private Shared Function MonthFiles(dir As String, msg As Message) As List(Of String)
        If Not Directory.Exists(dir) Then Return New List(Of String)
        Dim firstMonth, lastMonth As Date
        Dim months As Integer
        Integer.TryParse(msg.GetAttribute("month"), months)
        If months > 0 Then
            lastMonth = New Date(Date.UtcNow.Year, Date.UtcNow.Month, 1)
            firstMonth = lastMonth.AddMonths(1 - months)
        ElseIf Date.TryParseExact(msg.GetAttribute("sdate"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, firstMonth) AndAlso
               Date.TryParseExact(msg.GetAttribute("edate"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, lastMonth) Then
            firstMonth = New Date(firstMonth.Year, firstMonth.Month, 1)
        Else
            Return Directory.GetFiles(dir, "*.csv").ToList()
        End If
        Return Directory.GetFiles(dir, "*.csv").Where(
            Function(f)
                Dim m As Date
                If Not Date.TryParseExact(Path.GetFileNameWithoutExtension(f), "yyyyMM", CultureInfo.InvariantCulture, DateTimeStyles.None, m) Then Return False
                Return m >= firstMonth AndAlso m <= lastMonth
            End Function).ToList()
    End Function

    ''' <summary>The client's answer to an offer: accepted, the zip goes out block by block and then the close; refused, it is dropped.</summary>
    Public Shared Function HandleIq(session As ClientSession, iq As IQ) As Boolean
        Dim zip As String = Nothing
        SyncLock _pending
            If iq.Id Is Nothing OrElse Not _pending.TryGetValue(iq.Id, zip) Then Return False
            _pending.Remove(iq.Id)
        End SyncLock
        Try
            If iq.Type = IqType.result Then SendBlocks(session, iq.To, iq.Id, zip)
        Finally
            File.Delete(zip)
        End Try
        Return True
    End Function

    ''' <summary>An accepted offer's file, from the offer's sender to the session: its blocks, then the close with the size sent.</summary>
    Friend Shared Sub SendBlocks(session As ClientSession, from As Jid, sid As String, file As String)
        Dim sent As Long, seq As Integer
        Using fs = IO.File.OpenRead(file)
            Dim buffer(BLOCK_SIZE - 1) As Byte
            Do
                Dim n = fs.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                Dim block As New IQ(IqType.set, from, New Jid(session.FullJid)) With {.Id = sid & "_" & seq}
                Dim data As New Element("data", Convert.ToBase64String(buffer, 0, n), IBB_NS)
                data.SetAttribute("sid", sid)
                data.SetAttribute("seq", seq)
                block.AddChild(data)
                session.Send(block)
                seq += 1
                sent += n
            Loop
        End Using
        Dim close As New IQ(IqType.set, from, New Jid(session.FullJid)) With {.Id = sid & "_close"}
        Dim el As New Element("close", IBB_NS)
        el.SetAttribute("sid", sid)
        el.SetAttribute("size", sent)
        close.AddChild(el)
        session.Send(close)
    End Sub

End Class
