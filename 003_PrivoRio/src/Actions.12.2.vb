' Shared UI and messaging helpers for the chat client: showing message notifications, refreshing
' chat tab visuals, syncing group chat membership with the server, updating stored user photos and
' saving the main window geometry. Group chat sync flows from AddGroupChatUsers, which builds a
' member list from plugin tab info or the log database, into SendGroupChatUsersToServer, which
' wraps it in a groupchat message and sends it through ExClient.Client. The photo overloads all
' end in the interval-taking UpdatePhotoToDB, which may write through AddPhotoToDB and GetDTOPhoto
' and then request the vCard photo. The window methods read and write shared string globals
' (MAIN_WIDTH, MAIN_HEIGHT and the others) backed by the "Screen" registry section, and
' SetWindowSize must load them before any Save method compares against them. Most methods catch
' and log their own exceptions and return a default value instead of throwing.
Imports System.Data
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports OM.File
Imports OM.OMAddons
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.User
Imports PrivoRio.WebPage
Imports OM.WebServer
Imports OM.Client.OMServer
Imports System.Text
Imports OM.OMDB
Imports System.IO.Path
Imports OM.DragDrop
Imports OM.Plugin
Imports OM.Common

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Passes the original packet to the notifier only when chat history is turned off; otherwise
    ''' the notification gets Nothing for the message and relies on the display text alone.
    ''' </summary>
    Public Shared Sub ShowNotification(displayMessage As String, chatKey As String, msg As protocol.client.Message, Optional ByVal orgMessage As String = "")
        Try
            Dim newMsg As protocol.client.Message = Nothing
            ' Both sides are lowercased, so "None", "NONE" or "none" all count as history being
            ' off.
            If CHAT_HISTORY.ToLower.Equals("None".ToLower) = True Then
                newMsg = msg
            End If
            Modcommon.ShowMessageNotification(displayMessage, chatKey, Nothing, newMsg, orgMessage:=orgMessage)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates to the chat tabs object; any failure is logged under the method name rather than
    ''' propagated to the caller.
    ''' </summary>
    Public Shared Sub ResetChatToolIcons()
        Try
            ICHAT_TABS.ResetChatToolIcons()
        Catch ex As Exception
            Func.LogData("ResetChatToolIcons", ex)
        End Try
    End Sub
    Public Shared Sub ResetFont()
        Try
            ICHAT_TABS.ResetFont()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub ResetUserObject()
        Try
            ICHAT_TABS.ResetUserObject()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Re-enters an already open group chat window, keyed by the sender's bare JID, flagged as an
    ''' expired group chat; if no window is open for that key nothing happens.
    ''' </summary>
    Private Shared Sub AddGroupChat(msg As OM.Packet.protocol.client.Message)
        Try
            Dim fChat As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(msg.From.Bare) = True Then
                fChat = ICHAT_TABS.GetGroupChatForm(msg.From.Bare)
            End If
            ' fChat is only assigned when the form exists, so this one check covers both "no form"
            ' and a lookup that returned Nothing.
            If fChat Is Nothing Then
                Exit Sub
            End If
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(msg.From.Bare)
            ' The expired flag is set on the shared args before EnterRoom so that EnterRoom sees
            ' it.
            xArg.IsExpiredGroupChat = True
            ExtendsGroupChat.EnterRoom(fChat, xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends the group chat's member list to the server. For a non-plugin chat with an open window
    ''' it first lets ICHAT_TABS send the list and stops if that returns True; otherwise it builds
    ''' the list here from plugin tab info or the local group chat record.
    ''' </summary>
    Private Shared Sub AddGroupChatUsers(msg As OM.Packet.protocol.client.Message)
        Try
            Dim fChat As ChatMaster
            Dim gKey As String = msg.From.Bare
            Dim isPluginGC As Boolean = PluginServices.IsPluginGroupChat(gKey)

            If ICHAT_TABS.IsGroupChatFormExsits(gKey) = True Then
                fChat = ICHAT_TABS.GetGroupChatForm(gKey)
            End If
            If fChat IsNot Nothing AndAlso Not isPluginGC Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(fChat, gKey)
                If ICHAT_TABS.SendGroupChatUsers(fChat, xArg) = True Then
                    Exit Sub
                End If
            End If

            Dim sbUsers As New Text.StringBuilder
            Dim sbMissing As New Text.StringBuilder
            Dim ownerID As Long
            Dim groupMembers As List(Of GroupChatUser)
                ' remoteServerID is only taken from the stored group chat when it is a
                ' remote-server single chat; otherwise it stays 0 and no rsid attribute is sent.
                Dim gc As OM.OMDB.DTO.GroupChat = OMLOGDB.GetGroupChat(gKey)
                Dim isRSSingleChat As Boolean
                Dim remoteServerID As Long
                If gc IsNot Nothing Then
                    isRSSingleChat = gc.IsRSSingleChat.Value
                    If isRSSingleChat Then
                        remoteServerID = gc.RemoteServerID.Value
                    End If
                End If
                If isPluginGC Then
                    Dim pluginTabInfo = PluginServices.GetPluginTabInfo(PluginServices.GetPluginNameFromKey(gKey), gKey, True)
                    If pluginTabInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(pluginTabInfo.Users) Then
                        ' For plugin chats, the plugin's remote server ID replaces any value read
                        ' from the group chat record.
                        remoteServerID = pluginTabInfo.RemoteServerID
                        If pluginTabInfo.RemoteServerID > 0 Then
                            ' Joining a one-element array returns that element, so the plugin's
                            ' Users string goes through as is. For example, "5,7" becomes "5,7,"
                            ' here and loses the trailing comma below.
                            sbUsers.AppendFormat("{0},", String.Join(",", New String() {pluginTabInfo.Users}))
                        Else
                            ' For local plugin chats, Users is a comma-separated list of numeric
                            ' user IDs, and each ID found in UserCollection becomes "name||key,".
                            ' IDs with no known user are silently dropped, and a non-numeric entry
                            ' throws, which is logged and nothing is sent.
                            Dim userIDs() As Long = Split(pluginTabInfo.Users, ",").Select(Function(uid) CLng(uid)).ToArray
                            Dim filterUsers As List(Of OM.User.UserInfo) = UserCollection.GetUsers.Where(Function(u) userIDs.Contains(u.UserID)).ToList
                            If filterUsers IsNot Nothing AndAlso filterUsers.Count > 0 Then
                                For Each m In filterUsers
                                    sbUsers.AppendFormat("{0}||{1},", m.Name, m.Key)
                                Next
                            End If

                        End If

                    End If
                Else
                    ' A missing member list from the log database ends the method without sending
                    ' anything.
                    groupMembers = OMLOGDB.GetGroupChatUsers(gKey)
                    If groupMembers Is Nothing Then
                        Exit Sub
                    End If
                    For i As Integer = 0 To groupMembers.Count - 1
                        Dim m As GroupChatUser = groupMembers.Item(i)

                        Dim nm As String = m.DisplayName
                        ' Members are matched to known users by display name. Names that don't
                        ' match go into the missing list separated by ";", and names that do match
                        ' go into the user list as "name||bareJid,".
                        Dim u As LUser = UserCollection.GetUserByName(nm)
                        If u Is Nothing Then
                            sbMissing.AppendFormat("{0};", nm)
                        Else
                            ' If more than one member is flagged as owner, the last one in list
                            ' order wins.
                            If m.IsOwner.GetValueOrDefault = True Then
                                ownerID = u.UserId
                            End If
                            sbUsers.AppendFormat("{0}||{1},", nm, u.JKey.Bare)
                        End If

                    Next
                End If


            ' Trailing separators are trimmed. Example: Ann is found with key a@x and Bob is not,
            ' so users becomes "Ann||a@x" and missing becomes "Bob".
            If sbMissing.Length > 0 Then
                sbMissing.Remove(sbMissing.Length - 1, 1)
            End If
            If sbUsers.Length > 0 Then
                sbUsers.Remove(sbUsers.Length - 1, 1)
            End If
            SendGroupChatUsersToServer(msg.From, sbUsers.ToString, ownerID, sbMissing.ToString, remoteServerID:=remoteServerID, isRSSingleChat:=isRSSingleChat)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ID of the message being replaced when the packet has a "replace" child, so a
    ''' corrected message maps to its original. Otherwise it returns the packet's own Id, or an
    ''' empty string for a null packet or on error.
    ''' </summary>
    Public Shared Function GetMessageID(msg As OM.Packet.protocol.client.Message) As String
        Dim msgId As String = String.Empty
        Try
            If Not msg Is Nothing Then
                If Not msg.SelectSingleElement("replace") Is Nothing Then
                    msgId = msg.SelectSingleElement("replace").GetAttribute("id")
                Else
                    msgId = msg.Id
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return msgId
    End Function

    ''' <summary>
    ''' Builds a groupchat packet addressed to the group JID with mt=gcinfo and
    ''' cmd=AddGroupChatUsers, carrying the user list as the body. Each optional attribute is added
    ''' only when it differs from its default: a positive owner or rsid, a non-empty string, or a
    ''' True flag.
    ''' </summary>
    Public Shared Sub SendGroupChatUsersToServer(gKey As Packet.Jid, users As String, Optional ownerID As Long = 0, Optional missingUsers As String = "", Optional isNewGroupChat As Boolean = False, Optional prevGroupKey As String = "", Optional isRSSingleChat As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.Type = Packet.protocol.client.MessageType.groupchat
            m.To = gKey
            m.SetAttribute("mt", EnumMessageType.gcinfo)
            m.SetAttribute("cmd", EnumCommand.AddGroupChatUsers)
            If ownerID > 0 Then
                m.SetAttribute("owner", ownerID)
            End If
            If Not String.IsNullOrEmpty(missingUsers) Then
                m.SetAttribute("missingUsers", missingUsers)
            End If
            If isNewGroupChat = True Then
                m.SetAttribute("isnewgc", CInt(1))
            End If
            If Not String.IsNullOrEmpty(prevGroupKey) Then
                m.SetAttribute("prevgroupkey", prevGroupKey)
            End If
            If isRSSingleChat Then
                m.SetAttribute("rssinglechat", 1)
            End If
            If remoteServerID > 0 Then
                m.SetAttribute("rsid", remoteServerID)
            End If

            m.Body = users
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same packet shape as SendGroupChatUsersToServer, but with the groupchatuserslist command and
    ''' no optional attributes.
    ''' </summary>
    Public Shared Sub SendInviteGroupChatUsersToServer(gKey As Packet.Jid, users As String)
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.Type = Packet.protocol.client.MessageType.groupchat
            m.To = gKey
            m.SetAttribute("mt", EnumMessageType.gcinfo)
            m.SetAttribute("cmd", EnumCommand.groupchatuserslist)

            m.Body = users
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether a new message counts as already seen in this chat. The window must be in the
    ''' foreground, the app must not be minimized in default view or idle, in default view this chat
    ''' must be the selected tab, and the view must be neither scrolled up nor on the file filter
    ''' tab. Errors are swallowed and the value reached so far is returned.
    ''' </summary>
    Public Shared Function IsChatWindowActive(fChat As ChatMaster, xArg As ExtendsChatArgs) As Boolean
        Dim active As Boolean
        Try
            active = WinMod.IsActiveWindow(fChat.Handle)
            ' AndAlso binds tighter than OrElse, so user idleness alone forces inactive whatever
            ' the view mode, while minimization only matters in default view.
            If DEFAULTVIEW = True AndAlso frmMain.WindowState = FormWindowState.Minimized OrElse Modcommon.IsUserIdle = True Then
                active = False
            End If
            If active = True AndAlso DEFAULTVIEW = True Then
                active = ICHAT_TABS.IsActiveChatKey(xArg)
            End If

            If active = True Then
                If fChat.IsScrollInMiddle(xArg) = True OrElse xArg.IsFilterFileTab Then
                    active = False
                End If
            End If
        Catch ex As Exception
        End Try
        Return active
    End Function
    ''' <summary>
    ''' Loads the hidden user and group list from the database on first use and caches it in
    ''' HIDE_USER_GROUPS; later calls reuse the cache. On an exception the function returns Nothing.
    ''' </summary>
    Public Shared Function GetHideUserGroups() As List(Of HideUserGroup)
        Try
            If HIDE_USER_GROUPS Is Nothing Then
                HIDE_USER_GROUPS = OMDB.GetHideUserGroup
            End If
            Return HIDE_USER_GROUPS
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Two passes over the cached rules. The first hides on a matching user ID or a
    ''' case-insensitive group name. The second hides on rules without a user ID whose group name is
    ''' empty (applies to everyone) or matches. Example: a rule with no user and no group hides
    ''' every user.
    ''' </summary>
    Public Shared Function CheckHideUser(userID As Integer, gName As String)
        Try
            GetHideUserGroups()
            If HIDE_USER_GROUPS Is Nothing OrElse HIDE_USER_GROUPS.Count = 0 Then
                Return False
            End If
            Dim userGr As HideUserGroup = HIDE_USER_GROUPS.Where(Function(u) u.UserID = userID OrElse (u.GroupName IsNot Nothing AndAlso u.GroupName.ToLower = gName.ToLower)).FirstOrDefault
            If userGr IsNot Nothing Then
                Return True
            End If
            userGr = HIDE_USER_GROUPS.Where(Function(u) u.UserID Is Nothing AndAlso (u.GroupName Is Nothing OrElse u.GroupName.ToLower = gName.ToLower)).FirstOrDefault
            If userGr IsNot Nothing Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Func.LogData(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks the user up in the database first. If there is no row, it falls back to the in-memory
    ''' user and can only request the vCard photo by key, since nothing is written without a
    ''' database user. Both paths use the one-second request interval.
    ''' </summary>
    Public Shared Sub UpdatePhotoToDB(userID As Long, ByVal newPhotoKey As String)
        Try
            Dim u As OM.OMDB.DTO.User = OMDB.GetUser(userID)
            If u IsNot Nothing Then
                UpdatePhotoToDB(u, newPhotoKey, EnumToDoIntervalTaskSeconds.One)
            Else
                Dim u2 As LUser = UserCollection.GetUser(userID)
                If u2 IsNot Nothing Then
                    UpdatePhotoToDB(Nothing, newPhotoKey, EnumToDoIntervalTaskSeconds.One, u2.Key)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Convenience overload that uses the five-second vCard request interval.
    ''' </summary>
    Public Shared Function UpdatePhotoToDB(u As OM.OMDB.DTO.User, ByVal newPhotoKey As String, Optional saveToDb As Boolean = True) As Boolean
        Return UpdatePhotoToDB(u, newPhotoKey, EnumToDoIntervalTaskSeconds.Five, saveToDb:=saveToDb)
    End Function
    ''' <summary>
    ''' Returns True when the stored photo key changes, or would change when saveToDb is False. A
    ''' separate flag decides whether to ask the server for the photo: on a new or changed key, or
    ''' when the key is unchanged but the photo can't be shown or its file is missing.
    ''' </summary>
    Public Shared Function UpdatePhotoToDB(u As OM.OMDB.DTO.User, ByVal newPhotoKey As String, interval As EnumToDoIntervalTaskSeconds, Optional userKey As String = "", Optional saveToDb As Boolean = True) As Boolean
        Dim result As Boolean = False
        Try
            Dim reqProfilePic As Boolean
            Dim uKey As String
            If u IsNot Nothing Then
                ' An empty new key clears a stored photo by saving an empty key, and returns
                ' without requesting anything from the server.
                If String.IsNullOrEmpty(newPhotoKey) Then
                    If u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                        If saveToDb Then
                            AddPhotoToDB(u.ServerUserID, "")
                        End If
                        result = True
                    End If
                    Return result
                Else
                    If u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                        If Not String.IsNullOrEmpty(newPhotoKey) AndAlso Not newPhotoKey.Equals(u.UserPhoto.PhotoKey) Then
                            If saveToDb Then
                                AddPhotoToDB(u.ServerUserID, newPhotoKey)
                            End If
                            result = True
                            reqProfilePic = True
                        Else
                            ' The key is unchanged, so a request is needed only if applying the
                            ' stored photo fails or the new key's photo file isn't on disk.
                            reqProfilePic = frmUsers.SetUserPhoto(u.ServerUserID, u.UserPhoto.PhotoKey) = False
                            If Not reqProfilePic Then
                                reqProfilePic = CheckPhotoExists(newPhotoKey) = False
                            End If
                        End If
                    Else
                        If saveToDb Then
                            AddPhotoToDB(u.ServerUserID, newPhotoKey)
                        End If
                        result = True
                        reqProfilePic = True
                    End If
                    uKey = u.UserKey
                End If
            Else
                ' Without a database user, both a user key and a new photo key are required;
                ' otherwise the method returns False and does nothing.
                If String.IsNullOrEmpty(userKey) OrElse String.IsNullOrEmpty(newPhotoKey) Then
                    Return result
                End If
                uKey = userKey
                reqProfilePic = True
            End If

            ' A request already decided on is dropped when the photo file for the new key is
            ' present locally.
            If reqProfilePic Then
                reqProfilePic = CheckPhotoExists(newPhotoKey) = False
            End If

            If reqProfilePic Then
                ' Before fetching the new photo, an old photo file still on disk is copied to the
                ' user's letter image key, so something can be shown until the new photo arrives.
                If u IsNot Nothing AndAlso u.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.UserPhoto.PhotoKey) Then
                    Dim oldPhotoKey As String = u.UserPhoto.PhotoKey
                    Dim oldPhotoPath As String = IO.Path.Combine(PROFILE_PATH, oldPhotoKey)
                    If File.Exists(oldPhotoPath) Then
                        Dim user As LUser = UserCollection.GetUser(u.ServerUserID)
                        If user IsNot Nothing Then
                            LetterImage.CopyProfilePhotosToLetterPath(oldPhotoKey, user.PhotoLetterKey)
                        End If
                    End If
                End If
                RequestVCardPhotoOnly(uKey, interval)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the database's result for the added photo record, or 0 if building or saving it
    ''' throws.
    ''' </summary>
    Public Shared Function AddPhotoToDB(serverUserId As Long, photoKey As String, Optional photoFormat As String = "") As Integer
        Try
            Dim photo As OM.OMDB.DTO.Photo = GetDTOPhoto(UserCollection.GetUser(serverUserId), serverUserId, photoKey, photoFormat)
            Return OMDB.AddPhoto(photo)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Besides building the DTO, it updates the in-memory user's PhotoKey when a user is given. An
    ''' empty format defaults to the Jpeg ImageFormat name.
    ''' </summary>
    Public Shared Function GetDTOPhoto(u As LUser, serverUserId As Long, photoKey As String, Optional photoFormat As String = "") As OM.OMDB.DTO.Photo
        Try
            If u IsNot Nothing Then
                u.PhotoKey = photoKey
            End If
            If String.IsNullOrEmpty(photoFormat) Then
                photoFormat = System.Drawing.Imaging.ImageFormat.Jpeg.ToString
            End If

            Return New OM.OMDB.DTO.Photo With {
                .ServerUserID = serverUserId,
                .PhotoKey = photoKey,
                .PhotoFormat = photoFormat
            }
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Plugin group chats use "&lt;PluginName&gt;.png" from the temp folder when it exists, and
    ''' otherwise fall back to the built-in group icon. An empty plugin name leaves the path
    ''' Nothing, File.Exists returns False, and the icon is used. Remote-server single chats get a
    ''' user-style image from the chat name.
    ''' </summary>
    Public Shared Function GetGroupChatImage(xArg As ExtendsChatArgs, Optional cssClass As String = "tab-hash") As String
        Try
            Dim strPictureTag As String
            Dim pGCPath As String
            If xArg.IsPluginGroupChat Then
                If Not String.IsNullOrEmpty(xArg.PluginName) Then
                    pGCPath = IO.Path.Combine(TEMP_PATH, String.Format("{0}.png", xArg.PluginName))
                End If
                If File.Exists(pGCPath) Then
                    strPictureTag = HtmlHelper.EmbedImageToHtmlImage(pGCPath, cssClass:=cssClass)
                Else
                    strPictureTag = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", cssClass:=cssClass)
                End If
            ElseIf xArg.IsRSSingleChat Then
                strPictureTag = HtmlHelper.GetUserImage(Nothing, cssClass & " middle", "draggable='false'", xArg.Name)
            Else
                strPictureTag = HtmlHelper.EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", cssClass:=cssClass)
            End If

            Return strPictureTag
        Catch ex As Exception
            OM.Client.Func.AppendFile(ex)
        End Try
    End Function
    ''' <summary>
    ''' The view width is saved only when it differs from the cached string, and goes through
    ''' CheckCenterPanel2Collapsed first, so the stored value may differ from W.
    ''' </summary>
    Public Shared Sub SaveDefaultViewSize(W As Short, H As Short, L As Point)
        Try
            If Not DEFAULT_VIEW_WIDTH.Equals(CStr(W)) Then
                DEFAULT_VIEW_WIDTH = frmMain.CheckCenterPanel2Collapsed(W)
                RegistryHelper.SetValue("Screen", RegistryKeyword.DefaultViewWidth, DEFAULT_VIEW_WIDTH)
            End If
            SaveWindowHeight(H)
            SaveMainWindowLocation(L)
        Catch ex As Exception
            Func.LogData("SaveDefaultViewSize", ex)
        End Try
    End Sub
    Public Shared Sub SaveWindowWidth(ByVal W As Short)
        Try
            ' Writes only on change. Example: W = 350 with MAIN_WIDTH already "350" skips the
            ' registry write, and an empty cache always writes.
            If String.IsNullOrEmpty(MAIN_WIDTH) OrElse Not MAIN_WIDTH.Equals(CStr(W)) Then
                MAIN_WIDTH = W
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainWidth, MAIN_WIDTH)
            End If

        Catch ex As Exception
            Func.LogData("SaveWindowWidth", ex)
        End Try
    End Sub
    Public Shared Sub SaveWindowHeight(ByVal H As Short)
        Try
            ' Unlike the width, there is no empty check here, so MAIN_HEIGHT must already have
            ' been loaded by SetWindowSize; a Nothing value throws and is logged, and nothing is
            ' saved.
            If Not MAIN_HEIGHT.Equals(CStr(H)) Then
                MAIN_HEIGHT = H
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainHeight, MAIN_HEIGHT)
            End If
        Catch ex As Exception
            Func.LogData("SaveWindowHeight", ex)
        End Try
    End Sub
    Public Shared Sub SaveCenterSplitterWidth(ByVal W As Short)
        Try
            RegistryHelper.SetValue("Screen", RegistryKeyword.CenterSplitterWidth, W)
        Catch ex As Exception
            Func.LogData("SaveCenterSplitterWidth", ex)
        End Try
    End Sub
    Public Shared Function GetCenterSplitterWidth() As Integer
        Dim result As Integer
        Try
            ' Falls back to "270" when the registry has no value; on an exception the result stays
            ' 0.
            result = RegistryHelper.GetValue("Screen", RegistryKeyword.CenterSplitterWidth, "270")
        Catch ex As Exception
            Func.LogData("SaveCenterSplitterWidth", ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' The width with the right panel shown is kept under its own registry key, separate from the
    ''' normal main width, so each layout restores its own size.
    ''' </summary>
    Public Shared Sub SaveWindowSizewithRightPanel(W As Short, H As Short, L As Point)
        Try
            If String.IsNullOrEmpty(MAIN_RIGHT_WIDTH) OrElse Not MAIN_RIGHT_WIDTH.Equals(CStr(W)) Then
                MAIN_RIGHT_WIDTH = W
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainRightWidth, MAIN_RIGHT_WIDTH)
            End If
            SaveWindowHeight(H)
            SaveMainWindowLocation(L)
        Catch ex As Exception
            Func.LogData("SaveWindowSize", ex)
        End Try
    End Sub
    Public Shared Sub SaveWindowSize(W As Short, H As Short, L As Point)
        Try
            SaveWindowWidth(W)
            SaveWindowHeight(H)
            SaveMainWindowLocation(L)
        Catch ex As Exception
            Func.LogData("SaveWindowSize", ex)
        End Try
    End Sub
    ''' <summary>
    ''' X and Y are compared and written independently, so moving along one axis writes only that
    ''' coordinate.
    ''' </summary>
    Public Shared Sub SaveMainWindowLocation(L As Point)
        Try
            If Not MAIN_LOCATIONX.Equals(CStr(L.X)) Then
                MAIN_LOCATIONX = L.X
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationX, MAIN_LOCATIONX)
            End If
            If Not MAIN_LOCATIONY.Equals(CStr(L.Y)) Then
                MAIN_LOCATIONY = L.Y
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationY, MAIN_LOCATIONY)
            End If
        Catch ex As Exception
            Func.LogData("SaveMainWindowLocation", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads all geometry globals from the registry, with defaults when a value is missing. The
    ''' Save methods compare against these values, so this must run before them. The default view
    ''' width is raised to at least 750 (a stored 600 becomes 750) before the window location is
    ''' checked.
    ''' </summary>
    Public Shared Sub SetWindowSize()
        Try
            DEFAULT_VIEW_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.DefaultViewWidth, "750")
            MAIN_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.MainWidth, "350")
            MAIN_RIGHT_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.MainRightWidth, "700")
            MAIN_HEIGHT = RegistryHelper.GetValue("Screen", RegistryKeyword.MainHeight, "500")
            MAIN_LOCATIONX = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationX, "0")
            MAIN_LOCATIONY = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationY, "0")
            If DEFAULT_VIEW_WIDTH < 750 Then
                DEFAULT_VIEW_WIDTH = 750
            End If
            frmMain.CheckWindowLocation()
        Catch ex As Exception
            Func.LogData("SetWindowSize", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a FileTransfer from the incoming message and lets Init handle it; this method keeps
    ''' no reference to the transfer.
    ''' </summary>
    Private Shared Sub SendLateFileAccept(m As Packet.protocol.client.Message)
        Dim ft As FileTransfer
        Try
            ft = New FileTransfer
            ft.Init(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
