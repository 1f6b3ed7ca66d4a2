' Keeps a shared, duplicate-free list of group chat keys and later opens those chats on the UI
' thread, filling each one with its pending log entries. OpenGroupChat first calls
' ProcessRemovedGroupChats, which parses RemovedGroupChats and marks as exited every removed group
' that has no newer log. Those keys are then opened as not new. Callers add keys with AddGroup
' before calling OpenGroupChat. ClearGroup empties both the list and RemovedGroupChats once
' opening finishes, or at sync time. Most methods log exceptions instead of throwing them.
Imports OM.OMDB
Imports OM.OMDB.DTO

Public Class NewGroupChatHelper

    ''' <summary>
    ''' Each entry is a pipe-separated string: field 1 is parsed as a date and field 3 as the group
    ''' key, and entries with fewer than four fields are ignored.
    ''' </summary>
    Public Shared RemovedGroupChats As List(Of String)
    Private Shared _groups As List(Of String) = New List(Of String)()

    Public Shared Function CheckGroupExists(ByVal [group] As String) As Boolean
        Dim count = 0
        Try
            ' AddGroup is the only way keys enter _groups, and it skips existing keys, so this
            ' count is 0 or 1.
            count = _groups.Where(Function(g) g = [group]).Count()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return count > 0
    End Function

    Public Shared Sub RemoveGroup(ByVal [group] As String)
        Try
            ' Removes the first match only; an absent key changes nothing.
            _groups.Remove([group])
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearGroup()
        _groups.Clear()
        RemovedGroupChats = Nothing
    End Sub

    Public Shared Sub AddGroup(ByVal [group] As String)
        Try
            If Not CheckGroupExists([group]) Then _groups.Add([group])
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub OpenGroupChat(ByVal uLogs As List(Of UserLog))
        Try
            Dim rGroups = ProcessRemovedGroupChats(uLogs)
            ' At sync time the pending groups are dropped unopened, although removed groups have
            ' already been marked exited above.
            If Actions.IsSyncTime() Then
                ClearGroup()
                Return
            End If
            If _groups.Count = 0 Then
                Return
            End If
            If rGroups Is Nothing Then rGroups = New List(Of String)()
            ' Groups outside the removed set get the exit flag False, while removed groups were
            ' set to True inside ProcessRemovedGroupChats.
            OMLOGDB.UpdateGroupChatExit(_groups.Where(Function(g) Not rGroups.Contains(g)).ToArray(), False)
            ' The delegate runs later on the form's thread and reads _groups then, not at the time
            ' of this call.
            frmMain.BeginInvoke(CType(
                Sub()
                    For Each g In _groups
                        If Not String.IsNullOrEmpty(g) Then
                            ' Groups found in the removed list are opened as not new.
                            Dim isNew = Not rGroups.Contains(g)
                            frmMain.CreatGroupChat(New OM.Packet.Jid(g), isNew, True, "", True, "", False)
                            Dim f = Modcommon.ICHAT_TABS.GetGroupChatForm(g)
                            If f IsNot Nothing Then
                                Dim Arg = Modcommon.ICHAT_TABS.GetExtendsArg(f, g)
                                If Arg IsNot Nothing Then
                                    Dim _uLogs = uLogs.Where(Function(log) log.GroupChatKey = g).ToList()
                                    If _uLogs IsNot Nothing AndAlso _uLogs.Count > 0 Then
                                        SendAddGroupChatRequest(g, _uLogs)
                                        ' When chat logs are saved, only a bottom notification is
                                        ' shown; otherwise the entries are appended to the view
                                        ' directly.
                                        If CHATLOG_SAVE Then
                                            f.ShowNotifyBottom(Arg)
                                        Else
                                            f.AppendLogsToHtml(Arg, _uLogs)
                                        End If
                                        ' The last matching entry in uLogs order decides whether a
                                        ' reaction notice appears, and only when someone else sent
                                        ' it.
                                        Dim uLog = _uLogs.Item(_uLogs.Count - 1)
                                        Dim react As Boolean? = uLog.IsReactMessage OrElse uLog.IsVoteMessage
                                        react = react AndAlso uLog.FromName <> ExClient.Client().Displayname
                                        If react Then
                                            f.ShowReactNotify(Arg, uLog.MessageID, uLog.FromName, uLog.Message, uLog.TableName, Nothing, uLog.IsVoteMessage.Value)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Runs after the loop, so each pending group is opened once before the list
                    ' and RemovedGroupChats are reset.
                    ClearGroup()
                End Sub, MethodInvoker))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function ProcessRemovedGroupChats(ByVal uLogs As List(Of UserLog)) As List(Of String)
        Dim rGroupKeys = New List(Of String)()
        Try

            If RemovedGroupChats Is Nothing OrElse RemovedGroupChats.Count = 0 Then
                Return rGroupKeys
            End If

            Dim rDetails = New List(Of RemovedGroupDetails)()
            For Each [item] In RemovedGroupChats
                If Not String.IsNullOrEmpty([item]) Then
                    Dim parts = [item].Split("|"c)
                    If parts.Length > 3 Then
                        Try
                            Dim detail = New RemovedGroupDetails()
                            detail.Key = parts(3)
                            ' The date is normalised through Common.ConvertFullDate; if parsing
                            ' fails, the error is logged and only this entry is skipped.
                            detail.CreatedTime = CDate(Common.ConvertFullDate(CDate(parts(1))))
                            rDetails.Add(detail)
                        Catch ex As Exception
                            OM.Common.Func.LogData(ex)
                        End Try
                    End If
                End If
            Next
            If rDetails.Count > 0 Then
                For Each rd In rDetails
                    If uLogs Is Nothing Then
                        rGroupKeys.Add(rd.Key)
                    ElseIf uLogs.Where(Function(log) log.GroupChatKey = rd.Key AndAlso CDate(log.CreatedTime) > rd.CreatedTime).Count() = 0 Then
                        rGroupKeys.Add(rd.Key)
                    End If
                Next
                If rGroupKeys.Count > 0 Then
                    OMLOGDB.UpdateGroupChatExit(rGroupKeys.ToArray(), True)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return rGroupKeys
    End Function

    Public Shared Sub SendAddGroupChatRequest(ByVal gKey As String, ByVal uLogs As List(Of UserLog))
        Try
            ' Distinct sender names are resolved to users, and those with Unknown status are
            ' excluded.
            Dim users = UserCollection.GetUsersByNames(uLogs.Select(Function(log) log.FromName).Distinct().ToArray())
            Dim members = users.Where(Function(u) u.UserStatus <> OM.User.UserStatus.UnKnown).ToArray()
            If members Is Nothing OrElse members.Count() = 0 Then
                Return
            End If
            Dim message = New OM.Packet.protocol.client.Message()
            message.Type = OM.Packet.protocol.client.MessageType.GroupChat
            ' Addressed to the first remaining member only, with From built from the group key and
            ' the own display name.
            message.[To] = members(0).JKey
            message.From = Modcommon.CreateJID(gKey, ExClient.Client().Displayname)
            message.SetAttribute("cmd", 80)
            message.SetAttribute("mt", 2)
            ExClient.Client().Send(message)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class

''' <summary>
''' Holds one parsed RemovedGroupChats entry: its group key and its normalised removal time.
''' </summary>
Class RemovedGroupDetails
    Public Key As String
    Public CreatedTime As DateTime
End Class
