' Keeps the locally stored custom groups in step with the server through ManageData headline
' messages. RequestCustomGroups asks for changes since the stored update and refresh marks.
' ProcessManageData routes each reply by its cmd attribute, either to ProcessCustomGroups, which
' stores groups and members, deletes removed groups on a full refresh, saves the new marks and
' rebuilds favourites, or to AddCustomGroupResponseFromServer. An empty-bodied answer to an add
' triggers a new request under the same message ID, and the pending task for that ID completes
' once the groups are stored. Every method here catches and only logs its exceptions.
Imports OM.Common.Func
Imports OM.Packet

Public Class CustomGroupHelper

    ''' <summary>
    ''' Name sent for the default group when favourites are pushed to the server.
    ''' </summary>
    Public Const FAVORITE_GROUP = "Favorites"

    Public Shared Sub RequestCustomGroups(Optional messageID As String = "", Optional isFullRefresh As Boolean = False)
        Try
            Dim updatedDates = UserSettings.GetCustomGroupUpdatedDatesAttributes()
            ' Blanking both marks asks for every group rather than only the changes since the last
            ' sync; the stored marks are left untouched here.
            If isFullRefresh Then
                updatedDates.UpdatedDate = String.Empty
                updatedDates.RefreshDate = String.Empty
            End If
            Dim m As New protocol.client.Message
            m.Id = messageID
            m.Type = protocol.client.MessageType.headline
            m.From = ExClient.Client.MyJid
            m.SetAttribute("mt", MessageModeType.ManageData)
            m.SetAttribute("cmd", ManageDataCommand.GetCustomGroups)
            m.SetAttribute("updateddate", updatedDates.UpdatedDate)
            m.SetAttribute("refreshdate", updatedDates.RefreshDate)
            ' The reply counts as a full refresh only if it carries fullrefresh=1 itself, since
            ' ProcessCustomGroups reads the attribute from the reply and not from this request.
            If isFullRefresh Then
                m.SetAttribute("fullrefresh", 1)
            End If
            ExClient.Client.Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A non-empty body is handed straight to the task waiting on the message ID. An empty body
    ''' causes a fetch under that same ID, and ProcessCustomGroups then completes the task with an
    ''' empty-bodied message once the groups are stored.
    ''' </summary>
    Public Shared Sub AddCustomGroupResponseFromServer(m As protocol.client.Message)
        Try
            If String.IsNullOrEmpty(m.Body) Then
                RequestCustomGroups(m.Id, False)
            Else
                ToDoDelegateArgTask.DoTask(m.Id, m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>A reply to a ManageData message (mt): the custom groups sent, or the answer to a change.</summary>
    Public Shared Sub ProcessManageData(m As protocol.client.Message)
        Try
            ' Any other cmd value is ignored; a non-numeric cmd throws in CInt and is only logged.
            Select Case CInt(m.GetAttribute("cmd"))
                Case ManageDataCommand.GetCustomGroups : ProcessCustomGroups(m)
                Case ManageDataCommand.AddCustomGroup, ManageDataCommand.AddCustomGroupUsers : AddCustomGroupResponseFromServer(m)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessCustomGroups(m As protocol.client.Message)
        Try
            ' Each ";"-separated record is one group; with an empty body the loop is skipped, but
            ' deletions, saved marks and favourites still run.
            Dim s As String() = Split(m.Body, ";")
            Dim isFullRefresh = False
            If m.HasAttribute("fullrefresh") AndAlso m.GetAttribute("fullrefresh").Equals("1") Then
                isFullRefresh = True
            End If
            Dim haveFavorites = False
            If Not String.IsNullOrEmpty(m.Body) Then
                '0||Custom Group 1||0||ServerUserIDs||GroupNames||ChatroomKeys||0
                Dim serverCustomGroupId As Long
                Dim customGroupName As String
                Dim isDefault As Boolean
                Dim sUsers As String()
                Dim sGroups As String()
                Dim sChatrooms As String()
                Dim sortorder As Long
                For Each c In s
                    Dim rLen As Int16
                    ' Fields are id, name, default flag, user IDs, group names, chatroom keys and
                    ' sort order. For example "5||Team||0||12,40||Sales||||3" gives group 5
                    ' "Team", not default, users 12 and 40, group Sales, no chatrooms, sort order
                    ' 3. Fields after the third are optional, but a record with fewer than three
                    ' throws, and the rest of the method is skipped.
                    Dim gd As String() = Split(c, "||")
                    rLen = gd.Length
                    ' On a parse failure TryParse sets the id to 0 rather than keeping the
                    ' previous record's value.
                    Long.TryParse(gd(0), serverCustomGroupId)
                    customGroupName = gd(1)
                    isDefault = gd(2).Equals("1")
                    If isDefault Then haveFavorites = True
                    ' These are declared outside the loop, so they are reset here to stop one
                    ' record's members leaking into the next.
                    sUsers = Nothing
                    sGroups = Nothing
                    sChatrooms = Nothing
                    sortorder = 0
                    If rLen > 3 Then
                        If Not String.IsNullOrEmpty(gd(3)) Then
                            sUsers = Split(gd(3), ",")
                        End If
                        If rLen > 4 Then
                            If Not String.IsNullOrEmpty(gd(4)) Then
                                sGroups = Split(gd(4), ",")
                            End If
                            If rLen > 5 Then
                                If Not String.IsNullOrEmpty(gd(5)) Then
                                    sChatrooms = Split(gd(5), ",")
                                End If
                                If rLen > 6 Then
                                    If Not String.IsNullOrEmpty(gd(6)) Then
                                        Long.TryParse(gd(6), sortorder)
                                    End If
                                End If
                            End If
                        End If
                    End If
                    'Add group to DB
                    Dim customGroupID = Modcommon.OMDB.AddCustomGroup(New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = serverCustomGroupId, .CustomGroupName = customGroupName, .IsDefault = isDefault, .SortOrder = sortorder})
                    'Add users
                    Dim cgUsers As New List(Of OM.OMDB.DTO.CustomGroupUser)
                    ' User IDs go through CLng, so a non-numeric entry throws and aborts the
                    ' remaining records. Users, group names and chatroom keys all become active
                    ' members of the row id that AddCustomGroup returned.
                    If sUsers IsNot Nothing Then cgUsers.AddRange(sUsers.Select(Function(u) New OM.OMDB.DTO.CustomGroupUser With {.CustomGroupID = customGroupID, .ServerUserID = CLng(u), .IsActive = True}).ToList)
                    If sGroups IsNot Nothing Then cgUsers.AddRange(sGroups.Select(Function(g) New OM.OMDB.DTO.CustomGroupUser With {.CustomGroupID = customGroupID, .GroupName = g, .IsActive = True}).ToList)
                    If sChatrooms IsNot Nothing Then cgUsers.AddRange(sChatrooms.Select(Function(c1) New OM.OMDB.DTO.CustomGroupUser With {.CustomGroupID = customGroupID, .ChatroomKey = c1, .IsActive = True}).ToList)
                    Modcommon.OMDB.AddCusGroupUsers(CInt(customGroupID), cgUsers)
                Next
            End If
            If isFullRefresh Then
                'Get deleted custom groups
                Dim dGroups = m.GetAttribute("customgroups")
                ' Server IDs of deleted groups come as a ";"-separated attribute; with none, an
                ' empty array is still passed to DeleteCustomGroup.
                Dim dList As Long()
                If Not String.IsNullOrEmpty(dGroups) Then
                    Dim deletedCustomGroups As String() = Split(dGroups, ";")
                    dList = deletedCustomGroups.Select(Function(g) CLng(g)).ToArray
                Else
                    dList = New Long() {}
                End If
                Modcommon.OMDB.DeleteCustomGroup(dList)
            End If
            'Save updated date
            SaveCustomGroupUpdatedDate(m)
            ' Favourites are rebuilt only when the whole set was resent or this batch included the
            ' default group.
            If isFullRefresh OrElse haveFavorites Then
                SetFavoriteUsers()
            End If
            ' Completes the task waiting on this message ID with an empty body, signalling that
            ' the groups are now stored.
            If Not String.IsNullOrEmpty(m.Id) Then
                Dim mID = m.Id
                Dim m1 As New protocol.client.Message
                m1.Id = m.Id
                m1.Body = String.Empty
                ToDoDelegateArgTask.DoTask(mID, m1)
            End If
            StatusNotificationHelper.Reset()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An attribute missing from the reply is saved as an empty string, overwriting the previous
    ''' mark.
    ''' </summary>
    Private Shared Sub SaveCustomGroupUpdatedDate(m As protocol.client.Message)
        Try
            Dim updatedDate = String.Empty
            Dim refreshDate = String.Empty
            If m.HasAttribute("updateddate") Then
                updatedDate = m.GetAttribute("updateddate")
            End If
            If m.HasAttribute("refreshdate") Then
                refreshDate = m.GetAttribute("refreshdate")
            End If
            UserSettings.SetCustomGroupUpdatedDatesAttributes(New CustomGroupUpdatedDatesAttributes With {.UpdatedDate = updatedDate, .RefreshDate = refreshDate})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub AddCustomGroupToServer(messageID As String, serverCustomGroupID As Long,
                                         Optional customGroupName As String = "",
                                         Optional isDefault As Boolean = False,
                                         Optional users As String = "",
                                         Optional groups As String = "",
                                         Optional chatrooms As String = "",
                                         Optional sortorder As Integer = 0)
        Try
            Dim m As New protocol.client.Message
            m.Id = messageID
            m.Type = protocol.client.MessageType.headline
            m.From = ExClient.Client.MyJid
            m.SetAttribute("mt", MessageModeType.ManageData)
            m.SetAttribute("cmd", ManageDataCommand.AddCustomGroup)
            Dim b As String
            ' Same field order that ProcessCustomGroups parses, so a server echo of this body
            ' reads back as one group record.
            b = String.Format("{0}||{1}||{2}||{3}||{4}||{5}||{6}", serverCustomGroupID, customGroupName, CBit(isDefault), users, groups, chatrooms, sortorder)
            m.Body = b
            ExClient.Client.Send(m)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub AddCustomGroupUsersToServer(messageID As String, serverCustomGroupID As Long,
                                         Optional isAdd As Boolean = True,
                                         Optional users As String = "",
                                         Optional groups As String = "",
                                         Optional chatrooms As String = "")
        Try
            Dim m As New protocol.client.Message
            m.Id = messageID
            m.Type = protocol.client.MessageType.headline
            m.From = ExClient.Client.MyJid
            m.SetAttribute("mt", MessageModeType.ManageData)
            m.SetAttribute("cmd", ManageDataCommand.AddCustomGroupUsers)
            Dim b As String
            ' Second field is the add/remove flag, so this body is not in the group-record layout.
            b = String.Format("{0}||{1}||{2}||{3}||{4}", serverCustomGroupID, CBit(isAdd), users, groups, chatrooms)
            m.Body = b
            ExClient.Client.Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub AddFavoriteGroup(messageID As String)

        Try
            ' Looks up the server id of the locally stored default group and pushes it as the
            ' favourites group.
            Dim serverCustomGroupID As Long = Modcommon.OMDB.GetServerCustomGroupIDForDefault()


            AddFavoriteGroup(messageID, serverCustomGroupID)


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddFavoriteGroup(messageID As String, serverCustomGroupId As Long)
        Try
            ' Sends the current favourite users and chatrooms as the default group, with no group
            ' names and sort order 0.
            AddCustomGroupToServer(messageID, serverCustomGroupId, FAVORITE_GROUP, True, FavouriteHelper.GetFavouriteUsersByCommaSep, "", FavouriteHelper.GetFavouriteChatRoomsByCommaSep, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub SetFavoriteUsers()
        Try
            ' Cleared first, so when no favourites are stored the local favourites end up empty.
            FavouriteHelper.ClearMyFavourites()
            Dim usersInGroup = Modcommon.OMDB.GetFavoriteUsers()
            If usersInGroup Is Nothing OrElse usersInGroup.Count = 0 Then
            Else
                ' Only positive server user IDs count as users, and only non-empty chatroom keys
                ' count as chatrooms.
                FavouriteHelper.SetFavouriteUsers(usersInGroup.Where(Function(u) u.ServerUserID > 0).Select(Function(u) u.ServerUserID.ToString).ToList)
                FavouriteHelper.SetFavouriteChatRooms(usersInGroup.Where(Function(u) Not String.IsNullOrEmpty(u.ChatroomKey)).Select(Function(u) u.ChatroomKey).ToList)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
