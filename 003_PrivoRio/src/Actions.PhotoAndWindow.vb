' Shared helpers on Actions for chat notifications, group-chat member lists, user photos, group
' chat images and titles, and main window geometry. AddGroupChatUsers builds a member list from
' plug-in tab info or from the stored group chat, then passes it to SendGroupChatUsersToServer,
' which sends it as a command message over the XMPP client. The UpdatePhotoToDB overloads all
' funnel into the one taking an interval. That overload writes photo keys through AddPhotoToDB and
' GetDTOPhoto, and requests a vCard photo when no file for the key is in PROFILE_PATH. The
' window-size savers compare new values against shared string fields that SetWindowSize loads from
' the registry "Screen" section, and they write the registry only on change.
Imports System.IO
Imports System.Text
Imports OM.File
Imports OM.Client
Imports OM.RD
Imports OM.OMDB.DTO
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Plugin

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Raises a message notification for a chat. The original message is passed along only when
    ''' chat history is set to "None", so in every other mode the notification gets Nothing in its
    ''' place.
    ''' </summary>
    Public Shared Sub ShowNotification(ByVal displayMessage As String, ByVal chatKey As String, ByVal msg As client.Message, Optional ByVal orgMessage As String = "")
        Try
            Dim nMsg As client.Message
            nMsg = Nothing
            ' Both sides are lowercased, so "None", "NONE" and "none" all match.
            If CHAT_HISTORY.ToLower.Equals("None".ToLower) Then
                nMsg = msg
            End If
            ShowMessageNotification(displayMessage, chatKey, Nothing, nMsg, False, "", "", False, orgMessage, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ResetChatToolIcons, ResetFont and ResetUserObject are thin wrappers over ICHAT_TABS that log
    ''' any exception instead of letting it reach the caller.
    ''' </summary>
    Public Shared Sub ResetChatToolIcons()
        Try
            ICHAT_TABS.ResetChatToolIcons()
        Catch ex As Exception
            LogData("ResetChatToolIcons", ex)
        End Try
    End Sub

    Public Shared Sub ResetFont()
        Try
            ICHAT_TABS.ResetFont()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ResetUserObject()
        Try
            ICHAT_TABS.ResetUserObject()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-enters an open group chat form for the sender's bare address after marking its chat
    ''' arguments as an expired group chat.
    ''' </summary>
    Private Shared Sub AddGroupChat(ByVal msg As client.Message)
        Dim fChat As ChatMaster
        Try
            If ICHAT_TABS.IsGroupChatFormExsits(msg.From.Bare) Then
                fChat = ICHAT_TABS.GetGroupChatForm(msg.From.Bare)
            End If
            ' fChat stays Nothing when no group chat form exists for this sender, so nothing
            ' happens in that case.
            If fChat Is Nothing Then Exit Sub
            Dim xArg As ExtendsChatArgs
            xArg = ICHAT_TABS.GetExtendsArg(msg.From.Bare)
            ' The flag is set before EnterRoom so that the room entry sees the chat as expired.
            xArg.IsExpiredGroupChat = True
            ExtendsGroupChat.EnterRoom(fChat, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the member list of the sender's group chat to the server. If a non-plug-in form is
    ''' open and ICHAT_TABS.SendGroupChatUsers reports success, nothing more is done. Otherwise the
    ''' list is rebuilt from plug-in tab info or from the stored group chat users. Entries take the
    ''' form "name||key" and are joined by commas, and unmatched names are joined by semicolons.
    ''' </summary>
    Private Shared Sub AddGroupChatUsers(ByVal msg As client.Message)
        Dim fChat As ChatMaster
        Try
            Dim gKey As String = msg.From.Bare
            Dim isPluginGroupChat As Boolean = PluginServices.IsPluginGroupChat(gKey)
            If ICHAT_TABS.IsGroupChatFormExsits(gKey) Then
                fChat = ICHAT_TABS.GetGroupChatForm(gKey)
            End If
            ' Plug-in group chats always skip the form path and take the rebuild below.
            If fChat IsNot Nothing AndAlso isPluginGroupChat = False Then
                Dim xArg = ICHAT_TABS.GetExtendsArg(fChat, gKey)
                If ICHAT_TABS.SendGroupChatUsers(fChat, xArg, Nothing) Then Exit Sub
            End If

            Dim gcUsers As List(Of GroupChatUser)
            Dim usersSb As New StringBuilder
            Dim missingUsersSb As New StringBuilder
            Dim ownerID As Long
            Dim gc As GroupChat
            gc = OMLOGDB.GetGroupChat(gKey, False)
            Dim isRSSingleChat As Boolean
            Dim remoteServerId As Long
            ' The remote-server id is taken from the stored group chat only when it is flagged as
            ' an RS single chat. A plug-in chat with users overwrites it below.
            If gc IsNot Nothing Then
                isRSSingleChat = gc.IsRSSingleChat
                If isRSSingleChat Then remoteServerId = gc.RemoteServerID
            End If
            Dim pi As PluginTabInfo
            If isPluginGroupChat Then
                pi = PluginServices.GetPluginTabInfo(PluginServices.GetPluginNameFromKey(gKey), gKey, True)
                If pi IsNot Nothing AndAlso Not String.IsNullOrEmpty(pi.Users) Then
                    remoteServerId = pi.RemoteServerID
                    ' With a remote server, the plug-in's Users value goes into the list without
                    ' being resolved against UserCollection.
                    If pi.RemoteServerID > 0 Then
                        usersSb.AppendFormat("{0},", String.Join(",", pi.Users))
                    Else
                        ' Users is split on commas and each part is converted to Long. For
                        ' example, "12,34" gives {12, 34}, and each known user with one of those
                        ' ids adds "Name||Key,". A non-numeric part throws, so the catch logs it
                        ' and nothing is sent.
                        Dim userArg As Long() = Split(pi.Users, ",").Select(Function(uid) CType(uid, Long)).ToArray()
                        Dim users = UserCollection.GetUsers.Where(Function(u) userArg.Contains(u.UserId)).ToList()
                        If users IsNot Nothing AndAlso users.Count > 0 Then
                            For Each user In users
                                usersSb.AppendFormat("{0}||{1},", user.Name, user.Key)
                            Next
                        End If
                    End If
                End If
            Else
                gcUsers = OMLOGDB.GetGroupChatUsers(gKey)
                ' When no stored users come back, the method exits without sending anything to the
                ' server.
                If gcUsers Is Nothing Then Exit Sub
                For i = 0 To gcUsers.Count - 1
                    Dim user As GroupChatUser
                    user = gcUsers(i)
                    Dim userDisplayName As String
                    userDisplayName = user.DisplayName
                    Dim foundUser As LUser
                    ' Members are matched to known users by display name. Names with no match go
                    ' to the missing list and are left out of the member list.
                    foundUser = UserCollection.GetUserByName(userDisplayName)
                    If foundUser Is Nothing Then
                        missingUsersSb.AppendFormat("{0};", userDisplayName)
                        Continue For
                    Else
                        ' If several entries are flagged as owner, the last matched one sets
                        ' ownerID.
                        If user.IsOwner Then
                            ownerID = foundUser.UserId
                        End If
                        usersSb.AppendFormat("{0}||{1},", userDisplayName, foundUser.JKey.Bare)
                    End If
                Next
            End If

            ' Each builder ends with a trailing separator, which is dropped here. For example,
            ' "A||a@x,B||b@x," becomes "A||a@x,B||b@x". Empty builders are left alone.
            If missingUsersSb.Length > 0 Then missingUsersSb.Remove(missingUsersSb.Length - 1, 1)
            If usersSb.Length > 0 Then usersSb.Remove(usersSb.Length - 1, 1)
            ' The new-group-chat flag and the previous group key keep their defaults here.
            SendGroupChatUsersToServer(msg.From, usersSb.ToString, ownerID, missingUsersSb.ToString,,, isRSSingleChat, remoteServerId)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the id named by a "replace" child element when there is one, else the message's own
    ''' Id. The result is an empty string for a Nothing message or on error.
    ''' </summary>
    Public Shared Function GetMessageID(ByVal msg As client.Message) As String
        Dim id As String = String.Empty
        Try
            If Not msg Is Nothing Then
                If Not msg.SelectSingleElement("replace") Is Nothing Then
                    id = msg.SelectSingleElement("replace").GetAttribute("id")
                Else
                    id = msg.Id
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return id
    End Function

    ''' <summary>
    ''' Builds a chat-type message to the group's address, with mt set to ServerMessage, cmd set to
    ''' GetGroupChatUsers and the member list as its body. Each optional attribute is added only
    ''' when set: owner and rsid when above zero, missingUsers and prevgroupkey when not empty,
    ''' isnewgc and rssinglechat as 1 when True. Send failures are logged and not rethrown.
    ''' </summary>
    Public Shared Sub SendGroupChatUsersToServer(ByVal gKey As Jid, ByVal users As String, Optional ByVal ownerID As Long = 0,
                                                 Optional ByVal missingUsers As String = "",
                                                 Optional ByVal isNewGroupChat As Boolean = False, Optional ByVal prevGroupKey As String = "", Optional ByVal isRSSingleChat As Boolean = False, Optional ByVal remoteServerID As Long = 0)
        Try
            Dim nMsg As New client.Message
            nMsg.Type = client.MessageType.chat
            nMsg.To = gKey
            nMsg.SetAttribute("mt", MessageFlag.ServerMessage)
            nMsg.SetAttribute("cmd", CommandType.GetGroupChatUsers)
            If ownerID > 0 Then
                nMsg.SetAttribute("owner", ownerID)
            End If
            If Not String.IsNullOrEmpty(missingUsers) Then
                nMsg.SetAttribute("missingUsers", missingUsers)
            End If
            If isNewGroupChat Then
                nMsg.SetAttribute("isnewgc", 1)
            End If
            If Not String.IsNullOrEmpty(prevGroupKey) Then
                nMsg.SetAttribute("prevgroupkey", prevGroupKey)
            End If
            If isRSSingleChat Then
                nMsg.SetAttribute("rssinglechat", 1)
            End If
            If remoteServerID > 0 Then
                nMsg.SetAttribute("rsid", remoteServerID)
            End If
            nMsg.Body = users
            Dim omClient As XMPPClient = ExClient.Client()
            omClient.Send(nMsg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same framing as SendGroupChatUsersToServer, but with the InviteGroupChatUsers command and no
    ''' optional attributes.
    ''' </summary>
    Public Shared Sub SendInviteGroupChatUsersToServer(ByVal gKey As Jid, ByVal users As String)
        Try
            Dim nMsg As New client.Message

            nMsg.Type = client.MessageType.chat
            nMsg.To = gKey
            nMsg.SetAttribute("mt", MessageFlag.ServerMessage)

            nMsg.SetAttribute("cmd", CommandType.InviteGroupChatUsers)
            nMsg.Body = users
            Dim omClient As XMPPClient = ExClient.Client()
            omClient.Send(nMsg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the user is looking at this chat. The check starts from whether the form's
    ''' handle is the active window, then each following check can only turn the result off. An
    ''' exception returns whatever value had been reached.
    ''' </summary>
    Public Shared Function IsChatWindowActive(ByVal fChat As ChatMaster, xArg As ExtendsChatArgs) As Boolean
        Dim isLocalWindowActive As Boolean
        Try
            isLocalWindowActive = WinMod.IsActiveWindow(fChat.Handle)
            ' AndAlso binds tighter than OrElse. This reads as (default view with the main window
            ' minimized) or the user is idle, and either case means not active.
            If DEFAULTVIEW AndAlso frmMain.WindowState = FormWindowState.Minimized OrElse IsUserIdle() Then
                isLocalWindowActive = False
            End If
            ' In the default view one window holds many tabs, so the tab for xArg must also be the
            ' active chat key.
            If isLocalWindowActive AndAlso DEFAULTVIEW Then
                isLocalWindowActive = ICHAT_TABS.IsActiveChatKey(xArg)
            End If
            If isLocalWindowActive Then
                ' A chat scrolled away from the bottom, or a file-filter tab, counts as not
                ' active.
                If fChat.IsScrollInMiddle(xArg) OrElse xArg.IsFilterFileTab Then
                    isLocalWindowActive = False
                End If
            End If
        Catch ex As Exception
        End Try

        Return isLocalWindowActive
    End Function

    ''' <summary>
    ''' Loads the hide-user groups from the database on first use and caches them in
    ''' HIDE_USER_GROUPS. If the load returns Nothing, the next call tries again. The result is
    ''' Nothing on error.
    ''' </summary>
    Public Shared Function GetHideUserGroups() As List(Of HideUserGroup)
        Try
            If HIDE_USER_GROUPS Is Nothing Then HIDE_USER_GROUPS = OMDB.GetHideUserGroup
            Return HIDE_USER_GROUPS
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the user is hidden either by a type 1 entry with the same user id or by a type 2
    ''' entry whose Container equals gName. An empty or unavailable list gives False.
    ''' </summary>
    Public Shared Function CheckHideUser(ByVal userID As Integer, ByVal gName As String)
        Try
            GetHideUserGroups()
            If HIDE_USER_GROUPS Is Nothing OrElse HIDE_USER_GROUPS.Count = 0 Then Return False
            If HIDE_USER_GROUPS.FirstOrDefault(Function(gp) gp.GroupType = 1 AndAlso gp.UserId = userID) IsNot Nothing Then
                Return True
            ElseIf HIDE_USER_GROUPS.FirstOrDefault(Function(gp) gp.GroupType = 2 AndAlso gp.Container = gName) IsNot Nothing Then
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Updates a user's photo key with a one-second vCard interval. When the database has no such
    ''' user, the in-memory user's key is used with no database record, so only the file check and
    ''' vCard request can happen.
    ''' </summary>
    Public Shared Sub UpdatePhotoToDB(ByVal userID As Long, ByVal newPhotoKey As String)
        Try
            Dim u As OM.OMDB.DTO.User = OMDB.GetUser(userID)
            If u IsNot Nothing Then
                UpdatePhotoToDB(u, newPhotoKey, EnumToDoIntervalTaskSeconds.One)
            Else
                Dim bU As LUser
                bU = UserCollection.GetUser(userID)
                If bU IsNot Nothing Then UpdatePhotoToDB(Nothing, newPhotoKey, EnumToDoIntervalTaskSeconds.One, bU.Key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>True when the photo saved under the key exists in PROFILE_PATH.</summary>
    Private Shared Function CheckPhotoExists(photoKey As String) As Boolean
        If String.IsNullOrEmpty(photoKey) Then Return False
        Return IO.File.Exists(Path.Combine(PROFILE_PATH, photoKey))
    End Function

    ''' <summary>
    ''' Shows the photo saved under the key in the user list. False (nothing shown) when the
    ''' file is missing, so the caller fetches it.
    ''' </summary>
    Private Shared Function SetUserPhotoFromKey(userId As Long, photoKey As String) As Boolean
        If Not CheckPhotoExists(photoKey) Then Return False
        Dim img As Image = ImageFromFile(Path.Combine(PROFILE_PATH, photoKey))
        ' A file that exists but cannot be loaded as an image also reports False, so the caller
        ' fetches the photo again.
        If img Is Nothing Then Return False
        frmUsers.SetUserPhoto(userId, img)
        Return True
    End Function

    ''' <summary>
    ''' Convenience overload with a five-second vCard interval.
    ''' </summary>
    Public Shared Function UpdatePhotoToDB(ByVal u As OM.OMDB.DTO.User, ByVal newPhotoKey As String, Optional ByVal saveToDb As Boolean = True) As Boolean
        Return UpdatePhotoToDB(u, newPhotoKey, EnumToDoIntervalTaskSeconds.Five, , saveToDb)
    End Function

    ''' <summary>
    ''' Syncs a user's photo key and returns True only when the stored key changes, including when
    ''' it is cleared. isNotification marks that the photo should be fetched. It is cancelled later
    ''' when the file for the new key is already in PROFILE_PATH. For example, with stored "a.jpg",
    ''' new "b.jpg" and b.jpg present, the database is updated, True is returned and no vCard is
    ''' requested.
    ''' </summary>
    Public Shared Function UpdatePhotoToDB(ByVal u As OM.OMDB.DTO.User, ByVal newPhotoKey As String, ByVal interval As EnumToDoIntervalTaskSeconds,
                                           Optional ByVal userKey As String = "", Optional saveToDb As Boolean = True) As Boolean
        Dim isPhotoChange As Boolean = False
        Try
            Dim isNotification As Boolean
            Dim key As String
            If u IsNot Nothing Then
                ' An empty new key clears an existing stored photo and returns at once without any
                ' fetch.
                If String.IsNullOrEmpty(newPhotoKey) Then
                    If u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                        If saveToDb Then AddPhotoToDB(u.ServerUserID, "", "")
                        isPhotoChange = True
                    End If
                    Return isPhotoChange
                ElseIf u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                    If Not String.IsNullOrEmpty(newPhotoKey) AndAlso Not newPhotoKey.Equals(u.UserPhoto.PhotoKey) Then
                        If saveToDb Then AddPhotoToDB(u.ServerUserID, newPhotoKey, "")
                        isPhotoChange = True
                        isNotification = True
                    Else
                        ' Same key as stored: the cached file is shown if possible. A fetch is
                        ' needed only when it cannot be shown or when the file for newPhotoKey is
                        ' missing.
                        isNotification = Not SetUserPhotoFromKey(u.ServerUserID, u.UserPhoto.PhotoKey)
                        If Not isNotification Then isNotification = Not CheckPhotoExists(newPhotoKey)
                    End If
                Else
                    ' No stored photo yet, so the new key is written and counted as a change.
                    If saveToDb Then AddPhotoToDB(u.ServerUserID, newPhotoKey, "")
                    isPhotoChange = True
                    isNotification = True
                End If
                key = u.UserKey
            Else
                ' Without a database user, both keys are needed. The file check below then decides
                ' whether to fetch.
                If String.IsNullOrEmpty(userKey) OrElse String.IsNullOrEmpty(newPhotoKey) Then Return False
                key = userKey
                isNotification = True
            End If
            If isNotification Then
                isNotification = Not CheckPhotoExists(newPhotoKey)
            End If
            If isNotification Then
                ' Before fetching, an existing old photo file is copied to the user's letter-image
                ' path under PhotoLetterKey.
                If u IsNot Nothing AndAlso u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                    Dim oldPhotoKey As String = u.UserPhoto.PhotoKey
                    If File.Exists(Path.Combine(PROFILE_PATH, oldPhotoKey)) Then
                        Dim lu As LUser
                        lu = UserCollection.GetUser(u.ServerUserID)
                        If lu IsNot Nothing Then LetterImage.CopyProfilePhotosToLetterPath(oldPhotoKey, lu.PhotoLetterKey)
                    End If
                End If
                RequestVCardPhotoOnly(key, interval)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return isPhotoChange
    End Function

    ''' <summary>
    ''' Builds a Photo record and returns OMDB.AddPhoto's result. On an exception it logs and falls
    ''' through to the Integer default of 0. An empty photoKey, as used by UpdatePhotoToDB, stores a
    ''' cleared photo.
    ''' </summary>
    Public Shared Function AddPhotoToDB(ByVal serverUserId As Long, ByVal photoKey As String, Optional ByVal photoFormat As String = "") As Integer
        Try
            Dim p As Photo
            p = GetDTOPhoto(UserCollection.GetUser(serverUserId), serverUserId, photoKey, photoFormat)
            Return OMDB.AddPhoto(p)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Also sets PhotoKey on the in-memory user when one is given, so the list's key matches what
    ''' is about to be stored. An empty format becomes ImageFormat.Jpeg's name, "Jpeg".
    ''' </summary>
    Public Shared Function GetDTOPhoto(ByVal u As LUser, ByVal serverUserId As Long, ByVal photoKey As String, Optional ByVal photoFormat As String = "") As Photo
        Try
            If u IsNot Nothing Then u.PhotoKey = photoKey
            If String.IsNullOrEmpty(photoFormat) Then photoFormat = Imaging.ImageFormat.Jpeg.ToString
            Dim p As New Photo With {.ServerUserID = serverUserId, .PhotoKey = photoKey, .PhotoFormat = photoFormat}
            Return p
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns HTML for a group chat's tab image. A plug-in chat uses
    ''' TEMP_PATH\&lt;PluginName&gt;.png when it exists (for example "Board" gives Board.png), else
    ''' the embedded c_gc resource. An RS single chat gets a user image built from the chat name.
    ''' Other chats get c_gc. Errors are written with AppendFile and return Nothing.
    ''' </summary>
    Public Shared Function GetGroupChatImage(ByVal xArg As ExtendsChatArgs, Optional ByVal cssClass As String = "tab-hash") As String
        Try
            Dim src As String
            Dim imgFile As String
            If xArg.IsPluginGroupChat Then
                If Not String.IsNullOrEmpty(xArg.PluginName) Then
                    imgFile = Path.Combine(TEMP_PATH, String.Format("{0}.png", xArg.PluginName))
                End If
                If File.Exists(imgFile) Then
                    src = HtmlHelper.EmbedImageToHtmlImage(imgFile, "", cssClass, "", 0, 0)
                Else
                    src = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", cssClass, "", True)
                End If

            ElseIf xArg.IsRSSingleChat Then
                src = HtmlHelper.GetUserImage(Nothing, cssClass & " middle", "draggable='false'", xArg.Name, False)
            Else
                src = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", "", cssClass, "", True)
            End If
            Return src
        Catch ex As Exception
            AppendFile(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>The title of a group chat or room: its tab name, else the room's stored name, else the name given.</summary>
    Public Shared Function GetGroupTitle(xArg As ExtendsChatArgs, isChatRoom As Boolean, Optional defaultName As String = "") As String
        Try
            If xArg IsNot Nothing AndAlso Not String.IsNullOrEmpty(xArg.Name) Then Return xArg.Name
            ' The stored room name is looked up by xArg.Key only for chat rooms, and only after an
            ' empty tab name.
            If isChatRoom AndAlso xArg IsNot Nothing Then
                Dim room = Modcommon.OMDB.GetChatRoom(xArg.Key)
                If room IsNot Nothing Then Return room.GetRoomName
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return defaultName
    End Function

    ''' <summary>
    ''' The photo file of a room (big or small copy) or of a plug-in group chat; empty when it has none.
    ''' </summary>
    Public Shared Function GetGroupPhotoPath(xArg As ExtendsChatArgs, isBig As Boolean, isChatRoom As Boolean, Optional key As String = "") As String
        Try
            ' When xArg is given, its Key replaces the key argument and its IsChatRoom flag can
            ' only turn isChatRoom on.
            If xArg IsNot Nothing Then
                key = xArg.Key
                isChatRoom = isChatRoom OrElse xArg.IsChatRoom
            End If
            If isChatRoom AndAlso Not String.IsNullOrEmpty(key) Then
                Dim photoKey As String = Modcommon.OMDB.GetChatRoomPhoto(key)
                ' A path is returned only when RoomProfileHelper.ProfileExists accepts the stored
                ' photo key. isBig chooses between the big and small photo folders.
                If RoomProfileHelper.ProfileExists(photoKey) Then
                    Return Path.Combine(If(isBig, CHATROOM_PHOTO_BIG_PATH, CHATROOM_PHOTO_SMALL_PATH), photoKey)
                End If
            ElseIf xArg IsNot Nothing AndAlso xArg.IsPluginGroupChat AndAlso Not String.IsNullOrEmpty(xArg.PluginName) Then
                Dim imgFile = Path.Combine(TEMP_PATH, String.Format("{0}.png", xArg.PluginName))
                If File.Exists(imgFile) Then Return imgFile
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' The stored default view width is the value returned by
    ''' frmMain.CheckCenterPanel2Collapsed(W), not W itself. It is written only when it differs from
    ''' the current string, and height and location are saved after it.
    ''' </summary>
    Public Shared Sub SaveDefaultViewSize(ByVal W As Short, ByVal H As Short, ByVal L As Point)
        Try
            If Not DEFAULT_VIEW_WIDTH.Equals(CStr(CInt(W))) Then
                DEFAULT_VIEW_WIDTH = frmMain.CheckCenterPanel2Collapsed(W)
                RegistryHelper.SetValue("Screen", RegistryKeyword.DefaultViewWidth, DEFAULT_VIEW_WIDTH)
            End If
            SaveWindowHeight(H)
            SaveMainWindowLocation(L)
        Catch ex As Exception
            LogData("SaveDefaultViewSize", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The fields hold strings, so W is compared as CStr(CInt(W)). For example, 350 compares as
    ''' "350", and the registry is written only when the value differs or the field is empty.
    ''' </summary>
    Public Shared Sub SaveWindowWidth(ByVal W As Short)
        Try
            If String.IsNullOrEmpty(MAIN_WIDTH) OrElse Not MAIN_WIDTH.Equals(CStr(CInt(W))) Then
                MAIN_WIDTH = W
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainWidth, MAIN_WIDTH)
            End If
        Catch ex As Exception
            LogData("SaveWindowWidth", ex)
        End Try
    End Sub

    Public Shared Sub SaveWindowHeight(ByVal H As Short)
        Try
            ' MAIN_HEIGHT is used without a Nothing check, so SetWindowSize must have loaded it
            ' first. Otherwise the catch logs the error and nothing is saved.
            If Not MAIN_HEIGHT.Equals(CStr(CInt(H))) Then
                MAIN_HEIGHT = H
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainHeight, MAIN_HEIGHT)
            End If
        Catch ex As Exception
            LogData("SaveWindowHeight", ex)
        End Try
    End Sub

    Public Shared Sub SaveCenterSplitterWidth(ByVal W As Short)
        Try
            ' Written every time, with no compare against a cached value.
            RegistryHelper.SetValue("Screen", RegistryKeyword.CenterSplitterWidth, W)
        Catch ex As Exception
            LogData("SaveCenterSplitterWidth", ex)
        End Try
    End Sub

    Public Shared Function GetCenterSplitterWidth() As Integer
        Try
            ' Falls back to "270" when the registry has no value, and the string becomes the
            ' Integer result. On an exception the method returns 0.
            Return RegistryHelper.GetValue("Screen", RegistryKeyword.CenterSplitterWidth, "270")
        Catch ex As Exception
            LogData("SaveCenterSplitterWidth", ex)
        End Try
    End Function

    ''' <summary>
    ''' Right-panel variant of SaveWindowSize: the width goes to MainRightWidth instead of
    ''' MainWidth.
    ''' </summary>
    Public Shared Sub SaveWindowSizewithRightPanel(ByVal W As Short, ByVal H As Short, ByVal L As Point)
        Try
            If String.IsNullOrEmpty(MAIN_RIGHT_WIDTH) OrElse Not MAIN_RIGHT_WIDTH.Equals(CStr(CInt(W))) Then
                MAIN_RIGHT_WIDTH = W
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainRightWidth, MAIN_RIGHT_WIDTH)
            End If

            SaveWindowHeight(H)
            SaveMainWindowLocation(L)
        Catch ex As Exception
            LogData("SaveWindowSize", ex)
        End Try
    End Sub

    Public Shared Sub SaveWindowSize(ByVal W As Short, ByVal H As Short, ByVal L As Point)
        Try
            SaveWindowWidth(W)
            SaveWindowHeight(H)
            SaveMainWindowLocation(L)
        Catch ex As Exception
            LogData("SaveWindowSize", ex)
        End Try
    End Sub

    Public Shared Sub SaveMainWindowLocation(ByVal L As Point)
        Try
            ' X and Y are compared and written separately, so moving along one axis writes only
            ' that coordinate.
            If Not MAIN_LOCATIONX.Equals(CStr(L.X)) Then
                MAIN_LOCATIONX = L.X
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationX, MAIN_LOCATIONX)
            End If
            If Not MAIN_LOCATIONY.Equals(CStr(L.Y)) Then
                MAIN_LOCATIONY = L.Y
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationY, MAIN_LOCATIONY)
            End If

        Catch ex As Exception
            LogData("SaveMainWindowLocation", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads all window geometry fields from the registry with defaults of 750, 350, 700, 500, 0
    ''' and 0. It must run before the savers, which compare against these fields.
    ''' </summary>
    Public Shared Sub SetWindowSize()
        Try
            DEFAULT_VIEW_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.DefaultViewWidth, "750")
            MAIN_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.MainWidth, "350")
            MAIN_RIGHT_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.MainRightWidth, "700")
            MAIN_HEIGHT = RegistryHelper.GetValue("Screen", RegistryKeyword.MainHeight, "500")
            MAIN_LOCATIONX = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationX, "0")
            MAIN_LOCATIONY = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationY, "0")
            ' The string is compared with 750 as a number. A stored "600" is raised to 750, so the
            ' default view never opens narrower than that.
            If DEFAULT_VIEW_WIDTH < 750 Then
                DEFAULT_VIEW_WIDTH = 750
            End If
            ' Runs after every field is loaded, so frmMain's location check sees the final values.
            frmMain.CheckWindowLocation()
        Catch ex As Exception
            LogData("SetWindowSize", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands a late file-accept message to a new FileTransfer through Init. Any exception is
    ''' logged.
    ''' </summary>
    Private Shared Sub SendLateFileAccept(ByVal m As client.Message)
        Try
            Dim f As New FileTransfer
            f.Init(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
