' Stands in for the chat server's keeping of a file sent to a signed-out user: it takes the offer and the blocks in his
' place, and at his next sign-in offers the file again (attribute userofflinefile) and sends it once he accepts.

''' <summary>Files kept for signed-out users, in OfflineFiles/user id/ of the data folder: the sid's offer (.xml) and bytes (.part while they come, then .bin).</summary>
Public Class OfflineFiles

    Private Const IBB_NS As String = "http://jabber.org/protocol/ibb"

    Private Shared Function KeptFile(server As ChatServer, userID As Long, sid As String) As String
        Return Path.Combine(server.DataDir, "OfflineFiles", userID.ToString(), Path.GetFileName(sid))
    End Function

    ''' <summary>An offer to a signed-out user or its blocks, or a user's answer to a kept file offered to him; True when it was one.</summary>
    Public Shared Function HandleIq(server As ChatServer, session As ClientSession, iq As IQ) As Boolean
        If iq.Id Is Nothing Then Return False
        Dim kept = KeptFile(server, session.User.UserID, iq.Id)
        If iq.Type <> IqType.set AndAlso File.Exists(kept & ".bin") Then
            If iq.Type = IqType.result Then LogDownloadRequests.SendBlocks(session, iq.To, iq.Id, kept & ".bin")
            File.Delete(kept & ".bin")
            File.Delete(kept & ".xml")
            Return True
        End If
        Dim target = ChatServer.UserIdOf(iq.To)
        If iq.Type <> IqType.set OrElse target = 0 Then Return False
        Dim si = iq.SelectSingleElement(Of SI)()
        Dim block = If(iq.SelectSingleElement("data", IBB_NS), iq.SelectSingleElement("close", IBB_NS))
        If si IsNot Nothing AndAlso si.File IsNot Nothing AndAlso server.SessionsOf(target).Count = 0 Then
            ' taken in the receiver's place
            kept = KeptFile(server, target, si.Id)
            Directory.CreateDirectory(Path.GetDirectoryName(kept))
            iq.From = New Jid(session.FullJid)
            File.WriteAllText(kept & ".xml", iq.ToString())
            File.WriteAllBytes(kept & ".part", New Byte() {})
            session.Send(New IQ(IqType.result, iq.To, iq.From) With {.Id = iq.Id})
            Return True
        End If
        If block Is Nothing Then Return False
        kept = KeptFile(server, target, block.GetAttribute("sid"))
        If Not File.Exists(kept & ".part") Then Return False
        If block.TagName = "data" Then
            Dim bytes = Convert.FromBase64String(block.Value)
            Using fs As New FileStream(kept & ".part", FileMode.Append)
                fs.Write(bytes, 0, bytes.Length)
            End Using
        ElseIf Not block.HasAttribute("cancel") AndAlso New FileInfo(kept & ".part").Length.ToString() = block.GetAttribute("size") Then
            File.Move(kept & ".part", kept & ".bin")
            ' signed in (his first presence sent) while the bytes came: offered now
            For Each s In server.SessionsOf(target).Where(Function(x) x.LastPresence IsNot Nothing)
                OfferFile(s, kept & ".bin")
            Next
        Else
            File.Delete(kept & ".part")
            File.Delete(kept & ".xml")
        End If
        Return True
    End Function

    ''' <summary>At the user's sign-in: each file kept for him, offered again from its sender and marked userofflinefile.</summary>
    Public Shared Sub Offer(server As ChatServer, session As ClientSession)
        Dim dir = Path.GetDirectoryName(KeptFile(server, session.User.UserID, "x"))
        If Not Directory.Exists(dir) Then Return
        For Each f In Directory.GetFiles(dir, "*.bin")
            OfferFile(session, f)
        Next
    End Sub

    Private Shared Sub OfferFile(session As ClientSession, bin As String)
        Dim offer = StreamParser.ParseElement(File.ReadAllText(Path.ChangeExtension(bin, ".xml")))
        offer.SetAttribute("to", session.FullJid)
        offer.SetAttribute("userofflinefile", "1")
        session.Send(offer)
    End Sub

End Class
