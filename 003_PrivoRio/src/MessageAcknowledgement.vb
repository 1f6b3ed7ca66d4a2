Imports OM
Imports OM.OMDB.DTO

''' <summary>
''' Sends displayed, acknowledge, acknowledged and delivery receipts as chat or groupchat messages
''' whose XEvent carries the message IDs, and updates the local log to match.
''' </summary>
Public Class MessageAcknowledgement

    ''' <summary>
    ''' Sends a displayed report for every unread table of this key, then drops the key from the
    ''' unread collection. A failure part way through is logged and skips the removal, so the key
    ''' stays unread.
    ''' </summary>
    Public Shared Sub SendDisplayedReport(ByVal key As String, Optional ByVal isChatRoom As Boolean = False)
        Try
            Dim user As UnreadUser = UnreadMessageCollection.GetUser(key)
            If user IsNot Nothing AndAlso user.GetTableCount() > 0 Then
                Dim tables As UnreadUserTable() = user.GetTables()
                For Each t As UnreadUserTable In tables
                    ' Sorting on IsOTR puts non-OTR messages first, so each table yields at most
                    ' two reports. OrderBy is stable, so IDs keep their order within each group.
                    ' Example: a(plain), b(OTR), c(plain) sends "a,c" unflagged, then "b" with otr
                    ' set.
                    Dim list As List(Of UnreadUserMessage) = t.MessageList.OrderBy(Function(m) m.IsOTR).ToList()
                    If list.Count > 0 Then
                        ' Starts False to match the first non-OTR run, so no empty report is
                        ' flushed before it.
                        Dim isOTR As Boolean = False

                        Dim sb As New Text.StringBuilder()
                        For Each m As UnreadUserMessage In list
                            If (isOTR <> m.IsOTR) Then
                                If sb.Length > 0 Then
                                    ' Drops the trailing comma left by the append below.
                                    sb.Remove(sb.Length - 1, 1)
                                    SendDisplayedReport(key, sb.ToString(), t.TableKey, isOTR, isChatRoom)
                                End If
                                sb = New Text.StringBuilder()
                            End If
                            sb.Append(m.MessageID).Append(",")
                            isOTR = m.IsOTR
                        Next
                        If sb.Length > 0 Then
                            sb.Remove(sb.Length - 1, 1)
                            SendDisplayedReport(key, sb.ToString(), t.TableKey, isOTR, isChatRoom)
                        End If
                    End If
                Next
                UnreadMessageCollection.Remove(key)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the report first, then marks the comma-separated IDs read in the local log. While the
    ''' client is not authenticated, one-to-one reads are also queued as one row per ID, stamped
    ''' with the local time.
    ''' </summary>
    Public Shared Sub SendDisplayedReport(ByVal [to] As String, ByVal mid As String, ByVal tableName As String, _
                                          Optional ByVal isOTR As Boolean = False, Optional ByVal isChatRoom As Boolean = False)
        Dim fromUserID As Long
        Try
            SendDisplayedReport(New OM.Packet.Jid([to]), mid, tableName, isOTR, isChatRoom)
            ' Addresses containing "conference." are group or room addresses and have no user ID.
            ' For them fromUserID stays 0, so the offline queue below is skipped.
            If Not [to].Contains("conference.") Then
                fromUserID = UserID([to])
            End If
            Dim mids As String() = mid.Split(New Char() {","c})
            OMLOGDB.UpdateUnreadMessages(tableName, CInt(fromUserID), mids, False)
            If Not ExClient.Client().Authenticated AndAlso fromUserID > 0 Then
                Dim offlineMsgIDsList As New List(Of OfflineReadMessageIds)
                For Each id As String In mids
                    offlineMsgIDsList.Add(New OfflineReadMessageIds() With {.UserID = fromUserID, .MessageID = id, .MessageReadDate = Now, .TableName = tableName})
                Next
                If offlineMsgIDsList.Count > 0 Then
                    OMLOGDB.AddOfflineReadMessageIds(offlineMsgIDsList)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message type comes from the bare address. Optional attributes are set only when they
    ''' apply, and the XEvent ID carries the whole comma-separated list.
    ''' </summary>
    Public Shared Sub SendDisplayedReport(ByVal [to] As OM.Packet.Jid, ByVal mid As String, Optional ByVal tableName As String = "", _
                            Optional ByVal isOTR As Boolean = False, Optional ByVal isChatRoom As Boolean = False)
        Try
            Dim msg = New OM.Packet.protocol.client.Message()
            If Not [to].Bare.Contains("conference.") Then
                msg.Type = Packet.protocol.client.MessageType.chat
            Else
                msg.Type = Packet.protocol.client.MessageType.groupchat
            End If
            msg.To = [to]
            msg.From = ExClient.Client().MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If
            If isOTR Then
                msg.SetAttribute("otr", "1")
            End If
            If isChatRoom Then
                msg.SetAttribute("chatroom", "1")
            End If
            msg.XEvent = New Packet.protocol.x.Event()
            msg.XEvent.Displayed = True
            msg.XEvent.Id = mid
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other senders, the type comes from the flags, not from the address. The remote
    ''' server attributes are added only for chat rooms with a positive remoteServerID.
    ''' </summary>
    Public Overloads Shared Sub SendAcknowledgeReport(ByVal [to] As OM.Packet.Jid, ByVal mid As String, _
                            Optional ByVal tableName As String = "", Optional ByVal isOTR As Boolean = False, _
                                    Optional ByVal isGroupChat As Boolean = False, Optional ByVal isChatroom As Boolean = False, _
                                                      Optional ByVal remoteServerID As Int64 = 0)
        Try
            Dim msg = New OM.Packet.protocol.client.Message()
            If isChatroom OrElse isGroupChat Then
                msg.Type = Packet.protocol.client.MessageType.groupchat
                If isChatroom Then
                    msg.SetAttribute("chatroom", "1")
                    If remoteServerID > 0 Then
                        msg.SetAttribute("remoteserver", "1")
                        msg.SetAttribute("rsid", remoteServerID)
                    End If
                End If
            Else
                msg.Type = Packet.protocol.client.MessageType.chat
            End If
            msg.To = [to]
            msg.From = ExClient.Client().MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If
            If isOTR Then
                msg.SetAttribute("otr", "1")
            End If
            msg.XEvent = New Packet.protocol.x.Event()
            msg.XEvent.Acknowledge = True
            msg.XEvent.Id = mid
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an acknowledged report (never marked manual) and updates the local log. When no user
    ''' ID is found, the address itself is kept as the group chat key for the offline record.
    ''' </summary>
    Public Overloads Shared Sub SendAcknowledgedReport(ByVal [to] As String, ByVal mid As String, ByVal tableName As String, _
                                          Optional ByVal isOTR As Boolean = False, Optional ByVal isChatRoom As Boolean = False, Optional ByVal remoteServerID As Int64 = 0)
        Dim fromUserID As Long
        Try
            Dim groupChatKey As String = String.Empty
            SendAcknowledgedReport(New OM.Packet.Jid([to]), mid, tableName, isOTR, False, isChatRoom, remoteServerID)
            If Not [to].Contains("conference.") Then
                fromUserID = UserID([to])
            End If
            If fromUserID = 0 Then
                groupChatKey = [to]
            End If
            Dim mids As String() = mid.Split(New Char() {","c})
            OMLOGDB.UpdateUnreadMessages(tableName, CInt(fromUserID), mids, False, True, True)
            ' OTR acknowledgements are never queued offline. The full ID list is stored as a
            ' single row, not split per ID.
            If Not isOTR AndAlso Not ExClient.Client().Authenticated Then
                SaveOfflineMessageIDs(CStr(fromUserID), mid, tableName, isAcknowledged:=True, groupChatKey:=groupChatKey, isChatRoom:=isChatRoom)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' CLng needs a numeric userID. Any failure here is swallowed without logging.
    ''' </summary>
    Public Shared Sub SaveOfflineMessageIDs(ByVal userID As String, ByVal messageID As String, ByVal tableName As String,
                                            Optional ByVal isAcknowledge As Boolean = False, Optional ByVal isAcknowledged As Boolean = False,
                                            Optional ByVal groupChatKey As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal type As String = "")
        Try
            OMLOGDB.AddOfflineReadMessageIds(New OfflineReadMessageIds() With {.UserID = CLng(userID), .MessageID = messageID, .MessageReadDate = Now, .TableName = tableName,
                                                                               .IsAcknowledge = isAcknowledge, .IsAcknowledged = isAcknowledged, .GroupChatKey = groupChatKey, .IsChatRoom = isChatRoom, .Type = type})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A conference recipient is addressed through the client's own display name, and isManualSend
    ''' adds "sack".
    ''' </summary>
    Public Overloads Shared Sub SendAcknowledgedReport(ByVal [to] As OM.Packet.Jid, ByVal mid As String, _
                               Optional ByVal tableName As String = "", Optional ByVal isOTR As Boolean = False, _
                               Optional ByVal isManualSend As Boolean = False, Optional ByVal isChatRoom As Boolean = False, Optional ByVal remoteServerID As Int64 = 0)
        Try
            Dim msg = New OM.Packet.protocol.client.Message()
            If [to].Server.Contains("conference.") Then
                msg.Type = Packet.protocol.client.MessageType.groupchat
                If isChatRoom Then
                    msg.SetAttribute("chatroom", "1")
                    If remoteServerID > 0 Then
                        msg.SetAttribute("remoteserver", "1")
                        msg.SetAttribute("rsid", remoteServerID)
                    End If
                End If
                [to] = New OM.Packet.Jid(String.Format("{0}/{1}", [to].Bare, ExClient.Client().Displayname))
            Else
                msg.Type = Packet.protocol.client.MessageType.chat
            End If
            msg.To = [to]
            msg.From = ExClient.Client().MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If
            If isOTR Then
                msg.SetAttribute("otr", "1")
            End If
            If isManualSend Then
                msg.SetAttribute("sack", "1")
            End If
            msg.XEvent = New Packet.protocol.x.Event()
            msg.XEvent.Acknowledged = True
            msg.XEvent.Id = mid
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers an incoming message with a displayed report. Messages without a body get none, and
    ''' the receipts built here never set a body.
    ''' </summary>
    Public Shared Sub SendDisplayedReport(msg As Packet.protocol.client.Message)
        Try
            If msg.Body Is Nothing Then
                Exit Sub
            End If
            Dim tableName As String = String.Empty
            ' "dt" wins over "mtable". The table name is taken from the UTC timestamp converted to
            ' local time. If neither attribute is present, the name stays empty and no mtable
            ' attribute is sent.
            If msg.HasAttribute("dt") Then
                tableName = OMLOGDB.CTableName(StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime())
            ElseIf msg.HasAttribute("mtable") Then
                tableName = msg.GetAttribute("mtable")
            End If
            Dim from = msg.From
            ' A sender without a server part is resolved to the stored JKey by user ID. If that
            ' user is unknown, the original address is used.
            If msg.From.Server Is Nothing Then
                Dim fromUser As User = UserCollection.GetUser(CInt(UserID(msg.From)))
                If fromUser IsNot Nothing Then
                    from = fromUser.JKey
                End If
            End If
            Dim isOTR As Boolean
            If msg.HasAttribute("otr") Then
                If msg.GetAttribute("otr") = "1" Then
                    isOTR = True
                End If
            End If

            Dim isChatRoom As Boolean
            If msg.HasAttribute("chatroom") Then
                If msg.GetAttribute("chatroom") = "1" Then
                    isChatRoom = True
                End If
            End If

            SendDisplayedReport(from, Actions.GetMessageID(msg), tableName, isOTR, isChatRoom)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delivery reports are always sent as chat messages.
    ''' </summary>
    Public Shared Sub SendDeliveryReport(ByVal [to] As OM.Packet.Jid, ByVal mid As String, Optional ByVal tableName As String = "")
        Try
            Dim msg = New OM.Packet.protocol.client.Message()
            msg.Type = Packet.protocol.client.MessageType.chat
            msg.To = [to]
            msg.From = ExClient.Client().MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                msg.SetAttribute("mtable", tableName)
            End If
            msg.XEvent = New Packet.protocol.x.Event()
            msg.XEvent.Delivered = True
            msg.XEvent.Id = mid
            ExClient.Client().Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SendDeliveryReport(msg As Packet.protocol.client.Message)
        Try
            ' Only chat and private messages with a body get a delivery report.
            If (msg.Type <> Packet.protocol.client.MessageType.chat AndAlso msg.Type <> Packet.protocol.client.MessageType.privateMsg) OrElse msg.Body Is Nothing Then
                Exit Sub
            End If
            Dim mid As String
            ' For a replacement message, the report names the ID of the message being replaced,
            ' not the new one.
            Dim QstartReplace As Packet.protocol.Element = msg.SelectSingleElement("replace")
            If QstartReplace IsNot Nothing Then
                mid = QstartReplace.GetAttribute("id")
            Else
                mid = msg.Id
            End If
            Dim tableName As String = String.Empty
            If msg.HasAttribute("dt") Then
                tableName = OMLOGDB.CTableName(StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime())
            ElseIf msg.HasAttribute("mtable") Then
                tableName = msg.GetAttribute("mtable")
            End If
            Dim from = msg.From
            If msg.From.Server Is Nothing Then
                Dim fromUser As User = UserCollection.GetUser(CInt(UserID(msg.From)))
                If fromUser IsNot Nothing Then
                    from = fromUser.JKey
                End If
            End If
            SendDeliveryReport(from, mid, tableName)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes one message from the pending acknowledgements. When none remain for the key, resets
    ''' the recent-tab row, clears its orange highlight and updates the tab colour. Errors are
    ''' swallowed.
    ''' </summary>
    Public Shared Sub UpdateAcknowledgement(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal tableName As String, Optional ByVal isSetSeenMessage As Boolean = True)
        Try
            AckUnreadMessageCollection.RemoveMessage(xArg.Key, messageID, tableName)
            If isSetSeenMessage Then
                cMaster.SetSeenMessage(xArg, messageID)
            End If
            If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, String.Empty, xArg.IsGroupChat, xArg.IsChatRoom, False, False, "", False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
                frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
                cMaster.SetTabColor(xArg)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops every pending acknowledgement for the key, then clears the highlight only if nothing
    ''' is left.
    ''' </summary>
    Public Shared Sub ClearAcknowledgement(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            AckUnreadMessageCollection.Remove(xArg.Key)
            If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
                frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
