''' <summary>
''' Tracks group chat keys in a shared, duplicate-free list and, when told to open them, turns them
''' into group chat windows fed with the matching user logs. OpenGroupChat first calls
''' ProcessRemovedGroupChats, which parses the shared RemovedGroupChats entries and marks as exited
''' in the log database each group with no log newer than its removal time. The other collected
''' groups are marked as not exited. On the main form's thread each group's window is then created,
''' its logs are shown or announced, and online senders get a request. ClearGroup then resets both
''' shared lists, so each batch of groups is opened once.
''' </summary>
Public Class NewGroupChatHelper
    ''' <summary>
    ''' Group keys waiting to be opened; AddGroup keeps entries unique and ClearGroup empties it
    ''' after each open pass.
    ''' </summary>
    Private Shared _groups As New List(Of String)
    ''' <summary>
    ''' Pipe-separated entries; ProcessRemovedGroupChats reads field 1 as the removal time and field
    ''' 3 as the group key.
    ''' </summary>
    Public Shared RemovedGroupChats As List(Of String)

    ''' <summary>
    ''' Compares keys by exact string equality; if the lookup throws, the error is logged and False
    ''' is returned.
    ''' </summary>
    Public Shared Function CheckGroupExists(group As String) As Boolean
        Dim isExists As Boolean
        Try
            isExists = _groups.Where(Function(g) g = group).Count > 0
        Catch ex As Exception
            LogData(ex)
        End Try
        Return isExists
    End Function

    Public Shared Sub RemoveGroup(group As String)
        Try
            _groups.Remove(group)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearGroup()
        _groups.Clear()
        RemovedGroupChats = Nothing
    End Sub

    ''' <summary>
    ''' Skips keys already present, so a group is opened at most once per pass.
    ''' </summary>
    Public Shared Sub AddGroup(group As String)
        Try
            If Not CheckGroupExists(group) Then
                _groups.Add(group)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenGroupChat(uLogs As List(Of DTO.UserLog))
        Try
            ' Runs before the sync-time check, so removed groups are marked exited in the database
            ' even when the pass is abandoned.
            Dim removedGroups = ProcessRemovedGroupChats(uLogs)

            If IsSyncTime() Then
                ClearGroup()
                Return
            End If

            ' Returning here leaves RemovedGroupChats in place, because only ClearGroup resets it.
            If _groups.Count = 0 Then Return
            If removedGroups Is Nothing Then removedGroups = New List(Of String)()
            OMLOGDB.UpdateGroupChatExit(_groups.Where(Function(g) Not removedGroups.Contains(g)).ToArray(), False)
            ' The loop runs later on the form's thread and reads _groups there; ClearGroup follows
            ' the loop so the list is not emptied before it is read.
            frmMain.BeginInvoke(Sub()
                                    For Each gKey In _groups
                                        If Not String.IsNullOrEmpty(gKey) Then
                                            ' A group counts as new unless
                                            ' ProcessRemovedGroupChats judged it removed.
                                            Dim isNewGroup = Not removedGroups.Contains(gKey)
                                            frmMain.CreatGroupChat(New OM.Packet.Jid(gKey), isNewGroup, True, "", True, "", False)
                                            Dim chatForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                            If chatForm Is Nothing Then Continue For
                                            Dim extndArg = ICHAT_TABS.GetExtendsArg(chatForm, gKey)
                                            If extndArg Is Nothing Then Continue For
                                            Dim remainingLogs = uLogs.Where(Function(log) log.GroupChatKey = gKey).ToList
                                            If remainingLogs IsNot Nothing AndAlso remainingLogs.Count > 0 Then
                                                SendAddGroupChatRequest(gKey, remainingLogs)
                                                ' With CHATLOG_SAVE off the logs are written into
                                                ' the window; otherwise only a bottom notice is
                                                ' shown.
                                                If Not CHATLOG_SAVE Then
                                                    chatForm.AppendLogsToHtml(extndArg, remainingLogs)
                                                Else
                                                    chatForm.ShowNotifyBottom(extndArg)
                                                End If
                                                Dim lastLog = remainingLogs(remainingLogs.Count - 1)
                                                ' Only the latest log of the group is checked, and
                                                ' reactions or votes sent by the current user raise
                                                ' no notice.
                                                If (lastLog.IsReactMessage OrElse lastLog.IsVoteMessage) AndAlso lastLog.FromName <> Client.Displayname Then
                                                    chatForm.ShowReactNotify(extndArg, lastLog.MessageID, lastLog.FromName, lastLog.Message, lastLog.TableName, Nothing, lastLog.IsVoteMessage.Value)
                                                End If
                                            End If
                                        End If
                                    Next
                                    ClearGroup()
                                End Sub)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns keys of groups whose removal still holds; a null uLogs makes every parsed key count
    ''' as removed.
    ''' </summary>
    Public Shared Function ProcessRemovedGroupChats(uLogs As List(Of DTO.UserLog)) As List(Of String)
        Dim removedGroups = New List(Of String)()

        Try
            If RemovedGroupChats Is Nothing OrElse RemovedGroupChats.Count = 0 Then
                Return removedGroups
            End If

            Dim removedGroupDetailsList As New List(Of RemovedGroupDetails)

            For Each removedGroupChat In RemovedGroupChats
                If Not String.IsNullOrEmpty(removedGroupChat) Then
                    Dim removedGroupChatArr = removedGroupChat.Split("|"c)
                    ' Entries with fewer than four fields are skipped; a bad date is logged and
                    ' only that entry is dropped.
                    If removedGroupChatArr.Length > 3 Then
                        Try
                            Dim removedGroupDetails As New RemovedGroupDetails With {
                            .Key = removedGroupChatArr(3),
                            .CreatedTime = CDate(OM.OMDB.Common.ConvertFullDate(CDate(removedGroupChatArr(1))))
                        }
                            removedGroupDetailsList.Add(removedGroupDetails)
                        Catch ex As Exception
                            LogData(ex)
                        End Try
                    End If
                End If
            Next

            If removedGroupDetailsList.Count > 0 Then
                For Each removedGroupDetails In removedGroupDetailsList
                    If uLogs Is Nothing Then
                        removedGroups.Add(removedGroupDetails.Key) : Continue For
                    End If
                    ' E.g. G1 removed at 10:00 stays removed unless some G1 log is dated after
                    ' 10:00.
                    If uLogs.Where(Function(log) ((log.GroupChatKey = removedGroupDetails.Key) AndAlso (CDate(log.CreatedTime) > removedGroupDetails.CreatedTime))).Count = 0 Then
                        removedGroups.Add(removedGroupDetails.Key)
                    End If
                Next
                If removedGroups.Count > 0 Then OMLOGDB.UpdateGroupChatExit(removedGroups.ToArray, True)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return removedGroups
    End Function

    Public Shared Sub SendAddGroupChatRequest(gKey As String, uLogs As List(Of DTO.UserLog))
        Try
            ' Distinct sender names are resolved to users, and offline users are dropped.
            Dim toUsers = UserCollection.GetUsersByNames(uLogs.Select(Function(log) log.FromName).Distinct.ToArray).Where(Function(u) u.UserStatus <> OM.User.UserStatus.Offline).ToArray

            If toUsers Is Nothing OrElse toUsers.Count = 0 Then Return

            Dim pacMainMessage As New OM.Packet.protocol.client.Message
            pacMainMessage.Type = OM.Packet.protocol.client.MessageType.groupchat
            ' Only the first online sender is addressed, and one message is sent per group.
            pacMainMessage.To = toUsers(0).JKey
            pacMainMessage.From = CreateJID(gKey, Client.Displayname)
            pacMainMessage.SetAttribute("cmd", 80)
            pacMainMessage.SetAttribute("mt", 2)
            Client.Send(pacMainMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class

Friend Class RemovedGroupDetails
    Public Key As String
    Public CreatedTime As Date
End Class
