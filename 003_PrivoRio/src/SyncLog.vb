' Keeps the local message log in step with the server's central log and declares plain holder
' classes for client settings, each settings area paired with a text sync date. SyncLog runs an
' hourly timer, unless the client is a peer client, that asks for the central log in the
' background with IS_SYNC_LOG set. When the server replies with counts, CheckMessageCountInLog
' compares the count and last message ID against the local log and either saves the sync point or
' asks for the log again. When Is_Above_1_9_33_Server is true it then asks for chatroom data, and
' CheckChatRoomMessageCountInLog repeats the same check room by room.
Imports OM
Imports OM.Common
Imports System.Text

#Region "Offline Message Sending objects"

Class ClientSetttingsDetails
    Public PresetMessages As List(Of PresetMessageDetails)
    Public EscapeMessages As List(Of String)
    Public CustomStatus As List(Of CustomStatusDetails)
    Public HideUsers As List(Of Long)
    Public HideDepartments As List(Of String)
    Public ReactEmojis As String
    Public ChatAppearance As ChatAppearanceDetails
    Public DisplayOptions As DisplayOptionDetails

    Public SyncDate As String
    Public PresetMsgSyncDate As String
    Public EscapeMsgSyncDate As String
    Public CustomStatusSyncDate As String
    Public HideUserDepartmentSyncDate As String
    Public ReactEmojiSyncDate As String
    Public ChatAppearanceSyncDate As String
End Class

Class PresetMessageDetails
    Public Message As String
    Public Shortcut As String
    Public InstantSend As String
End Class

Class CustomStatusDetails
    Public Status As String
    Public ReplyMessage As String
    Public ChatWindow As String
End Class

Class ChatAppearanceDetails
    Public ChatBubbleStyle As String
    Public ChatBubbleShadow As String
    Public ChatBubbleSendColor As String
    Public ChatBubbleReceiveColor As String
    Public ChatBubbleFontFamily As String
    Public ChatBubbleFontSize As String
    Public WallPaper As String
End Class

Public Class DisplayOptionDetails
    Public ProfilePicture As Boolean
    Public FavouriteTab As Boolean
    Public RecentTab As Boolean
    Public WindowView As String
    Public ChatView As Boolean
    Public DarkMode As Boolean
End Class
#End Region
Public Class SyncLog
    Private Shared _timer As Timer

    ''' <summary>
    ''' Calling StopTimer first means a repeated start never leaves an older timer ticking, and
    ''' IS_SYNC_LOG is cleared even when a peer client then returns with no timer.
    ''' </summary>
    Public Shared Sub StartTimer()
        Try
            StopTimer()

            If ExClient.Client().IsPeerClient Then Return

            _timer = New Timer()
            _timer.Enabled = True

            ' 3600000 ms is one hour between background sync requests.
            _timer.Interval = 3600000
            AddHandler _timer.Tick, AddressOf TimerElapsed
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears IS_SYNC_LOG even when no timer exists, so any stop also ends the background-sync
    ''' state.
    ''' </summary>
    Public Shared Sub StopTimer()
        IS_SYNC_LOG = False
        If Not _timer Is Nothing Then
            _timer.Enabled = False
            _timer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Peer status is checked again on every tick, so a client that becomes a peer client after the
    ''' start stops the timer instead of syncing.
    ''' </summary>
    Private Shared Sub TimerElapsed()
        Try
            'Stop if timer is not needed again
            If ExClient.Client().IsPeerClient Then
                StopTimer()
                Return
            End If
            BackgroundSyncLog()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub CheckMessageCountInLog(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim messageCount As Integer
            ' TryParse leaves messageCount at 0 when tcnt is missing or not numeric, so the count
            ' check below is skipped.
            Integer.TryParse(m.GetAttribute("tcnt"), messageCount)

            If messageCount > 0 Then
                Dim serverLastMessageID = m.GetAttribute("lastmsgid")
                Dim clientLastSyncMessageID = m.GetAttribute("lastsyncid")

                'For older client, get the lastsyncid from config table
                If String.IsNullOrEmpty(clientLastSyncMessageID) Then clientLastSyncMessageID = Modcommon.OMDB.GetSettingsValue("LastSyncMessageID ", "", True)

                ' Counts local log messages stored after the last synced ID, to compare with the
                ' server's tcnt.
                Dim localMessageCount As Integer = OMLOGDB.GetMessageCountAfterMessageID(clientLastSyncMessageID)

                ' Example: server tcnt 5, five local messages after the sync ID, and the local
                ' newest ID equals lastmsgid, so the sync point is saved. A mismatch in either the
                ' count or the ID requests the central log again with (False, True).
                If messageCount = localMessageCount Then
                    Dim requestLogDetails = OMLOGDB.GetLastMessageID()
                    Dim lastMessageID As String = String.Empty
                    ' With an empty local log, lastMessageID stays empty, so the IDs can match
                    ' only when the server's lastmsgid is empty too.
                    If Not requestLogDetails Is Nothing AndAlso requestLogDetails.Count > 0 Then
                        lastMessageID = requestLogDetails(0).MessageID
                    End If

                    If serverLastMessageID = lastMessageID Then
                        Actions.SaveLastSyncMessageID(serverLastMessageID)
                    Else
                        Actions.RequestCentralLogOnly(False, True)
                    End If
                Else
                    Actions.RequestCentralLogOnly(False, True)
                End If
            End If

            'Only get when server version above 1.9.33
            If Is_Above_1_9_33_Server() Then
                RequestChatroomCountOnly()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' IS_SYNC_LOG is set before the request and stays set until StopTimer clears it.
    ''' </summary>
    Public Shared Sub BackgroundSyncLog()
        Try
            IS_SYNC_LOG = True
            Actions.RequestCentralLogOnly(True, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    'For chatroom messages
    Private Shared Sub RequestChatroomCountOnly()
        Try
            ' Sends one request covering every key returned by GetChatRoomsKey.
            ChatRoom.RequestChatroomMessage(Modcommon.OMDB.GetChatRoomsKey(), True, True, 0)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub CheckChatRoomMessageCountInLog(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim chatroomKey As String
            Dim messageCount As Integer
            Dim lastMessageID = m.GetAttribute("lastmsgid")
            Dim lastSyncMessageID = m.GetAttribute("lastsyncid")

            'Currently synced log from server not updated in local DB
            Dim chatRooms = Modcommon.OMDB.GetChatRooms()
            ' Local per-room counts are taken after the whole lastsyncid string, before it is
            ' split below.
            Dim updatedChatRooms As List(Of OM.OMDB.DTO.LastChatRoomLog) = OMLOGDB.GetChatRoomMessageCountAfterMessageID(lastSyncMessageID, chatRooms)

            ' lastmsgid holds ";"-separated entries of "key|lastID|count". Empty entries, such as
            ' the one after a trailing ";", are skipped in the loop.
            Dim serverMessageCountList As String() = Split(lastMessageID, ";")
            Dim localSyncMessageList As String() = Split(lastSyncMessageID, ";")

            Dim updatedChatRoom As OM.OMDB.DTO.LastChatRoomLog
            Dim localMessageCount As Integer
            Dim serverDataList As String()
            Dim isSynced As Boolean
            Dim syncedChatRooms As New StringBuilder()
            Dim requestChatRooms As New List(Of String)
            For Each serverData As String In serverMessageCountList
                If Not String.IsNullOrEmpty(serverData) Then
                    serverDataList = Split(serverData, "|")
                    ' On a parse failure TryParse sets messageCount to 0, so no count carries over
                    ' from the previous entry.
                    Integer.TryParse(serverDataList(2), messageCount)
                    chatroomKey = serverDataList(0)
                    ' Reuses lastMessageID for the entry's ID. The full attribute string has
                    ' already been split, so overwriting it is harmless.
                    lastMessageID = serverDataList(1)

                    updatedChatRoom = updatedChatRooms.Where(Function(log) log.GroupChatKey = chatroomKey).FirstOrDefault()
                    localMessageCount = updatedChatRoom.MessageCount

                    ' Example: for "r1|m42|7" with a local count of 7 and a local MessageID of
                    ' m42, "r1|m42;" is appended. Any other case adds r1 to the rooms to request.
                    If messageCount = localMessageCount Then
                        'if in sever and desktop id is not matching then request
                        'fix for windows 7 close after logon - chatroom not synced in background - local id previous id not server last id
                        isSynced = False
                        If updatedChatRoom.MessageID = lastMessageID Then
                            isSynced = True
                        End If
                        If isSynced Then
                            syncedChatRooms.AppendFormat("{0}|{1};", chatroomKey, lastMessageID)
                        Else
                            requestChatRooms.Add(chatroomKey)
                        End If
                    Else
                        requestChatRooms.Add(chatroomKey)
                    End If
                End If
            Next

            If syncedChatRooms.Length > 0 Then
                ' Drops the trailing ";", so "r1|m42;r2|m9;" is saved as "r1|m42;r2|m9".
                syncedChatRooms.Remove(syncedChatRooms.Length - 1, 1)
                Actions.SaveChatRoomLastSyncMessageID(syncedChatRooms.ToString())
            End If

            If requestChatRooms.Count > 0 Then
                ' END_CHATROOM_LOG is cleared before requesting messages for only the rooms that
                ' did not match.
                END_CHATROOM_LOG = False
                ChatRoom.RequestChatroomMessage(requestChatRooms.ToArray(), False, True, 0)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
