' Builds and sends client messages for drive-file downloads, leave and reminder requests, device
' sign-in details and message reactions, and handles some of the replies by updating the chat or
' view-log pages or the local leave lists. Outgoing requests go two ways: straight to the server
' through ExClient.Client.Send or UserServices.SendMessage, or to a local plugin through
' PluginServices.SendMessageToPlugin. Device data is kept on the shared ExClient.Client object,
' whose DeviceID, AccessKey and DeviceInfo are set or cleared together. Each public entry point
' catches and logs its own exceptions, so callers are never given an error.
Imports OM.Plugin
Imports System.Text
Imports OM.OMDB.Provider
Imports OM.DragDrop
Imports OM.Common.JSON
Imports OM.OMDB
Imports OM.Common
Imports OM.Common.Str
Imports PrivoRio.Miscellaneous
Imports System.IO
Imports Newtonsoft.Json
Imports OM.Common.JSON.Str
Imports OM.Common.Html.Str
Imports OM.Packet.protocol.x
Imports System.Web
Imports System.Management
Imports Microsoft.Win32
Imports System.ComponentModel
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol
Imports OM.Common.Img.Format
Imports OM.Common.Img
Imports OM.User

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Asks for a drive file by sending a normal message that carries the file path and a drive
    ''' flag, with messageID as its id so the reply can be matched to it.
    ''' </summary>
    Public Shared Sub DownloadDriveFile(ByVal toJid As Jid, ByVal filePath As String, ByVal messageID As String, Optional ByVal sourceFrom As String = "", Optional ByVal remoteServerID As Long = 0)
        Try
            ' The key this call returns is not used here, and the path sent below is the one that
            ' was passed in.
            Modcommon.ConvertToDriveFileKey(filePath)
            Dim msg As New OM.Packet.protocol.client.Message
            msg.Type = MessageType.normal
            msg.Id = messageID
            msg.To = toJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 66)
            msg.SetAttribute("filename", filePath)
            msg.SetAttribute("drivefile", 1)
            ' The remote server id is only sent when it is positive, so the default 0 means the
            ' local server.
            If remoteServerID > 0 Then
                msg.SetAttribute("rsid", remoteServerID)
            End If
            ' Any non-empty sourceFrom has the same effect: the message id is registered with the
            ' view-log download helper and "viewlog" is sent, whatever text was passed.
            If Not String.IsNullOrEmpty(sourceFrom) Then
                ViewLogDownloadFileHelper.AddFile(messageID)
                msg.SetAttribute("sourcefrom", "viewlog")
            End If
            UserServices.SendMessage(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the name of the folder that holds the file, not the file's own name: "C:\a\b\c.txt"
    ''' gives "b".
    ''' </summary>
    Private Shared Function ConvertToDriveFileKey(ByVal fPath As String) As String
        Return Path.GetFileName(Path.GetDirectoryName(fPath))
    End Function

    ''' <summary>
    ''' Closes the chat-tab plugin for every known announcement except the new ones, and removes its
    ''' browser entry from the chat tabs.
    ''' </summary>
    Public Shared Sub CloseGroupAnnouncements(ByVal chatForm As ChatMaster)
        Try
            Dim xlist As New List(Of String)
            Dim plgDetail As Details
            Dim xArg As ExtendsChatArgs
            ' The keys are copied to an array first, so the loop is not affected if the
            ' announcement dictionary changes while plugins are being closed.
            Dim keys(OM.File.Util.AnnouncementForms.Keys.Count - 1) As String
            OM.File.Util.AnnouncementForms.Keys.CopyTo(keys, 0)
            For Each kvp As String In keys
                plgDetail = OM.File.Util.AnnouncementForms(kvp)
                If Modcommon.IsNewAnnouncement(plgDetail) Then Continue For

                ' An announcement with no extends argument in the chat tabs has no open plugin, so
                ' it is skipped.
                xArg = Modcommon.ICHAT_TABS.GetExtendsArg(plgDetail.Key)
                If xArg IsNot Nothing Then
                    Modcommon.ICHAT_TABS.RemoveBrowserChatCollection(plgDetail.Key)
                    chatForm.ClosePlugin(xArg)
                End If
            Next kvp
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a semicolon-separated list of JIDs in the message body into an HTML list of the
    ''' matching users' names, sorted by name, and shows it in the view log or the group chat
    ''' window.
    ''' </summary>
    Private Shared Sub ProcessLastSeenRoomUsers(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            Dim sb As New StringBuilder
            Dim fromUser As String = msg.From.Bare
            Dim msgBody As String = msg.Body
            If Not String.IsNullOrEmpty(msgBody) Then
                ' A body such as "a@x;b@x" gives two JIDs, and only users whose JID is in that
                ' list are kept.
                Dim ackList() As String = msgBody.Split({";"c})
                Dim users() As UserInfo = UserCollection.GetUsers()
                users = users.Where(Function(u) ackList.Contains(u.JID)).OrderBy(Function(u) u.Name).ToArray
                If users IsNot Nothing AndAlso users.Count > 0 Then
                    For Each user As LUser In users
                        sb.Append("<li class='ack-item'>")
                        ' Names are HTML-encoded because the text is inserted into the page as
                        ' markup.
                        sb.AppendFormat("<span class='ack-user'>{0}</span>", System.Net.WebUtility.HtmlEncode(user.Name))
                        sb.Append("</li>")
                    Next user
                End If
            Else
                sb.Append("<li class='ack-item'>")
                sb.Append("<span class='ack-user'>-</span>")
                sb.Append("</li>")
            End If
            ' The viewlog attribute routes the list to the view-log window, which is only updated
            ' while it is visible. Otherwise the list goes to the open group chat for the sender's
            ' bare JID.
            If msg.HasAttribute("viewlog") Then
                If frmViewLog.Visible Then
                    frmViewLog.webViewLog.Document.InvokeScript("showlastseenusers", New String() {fromUser, msg.Id, sb.ToString})
                End If
            Else
                If Modcommon.ICHAT_TABS.IsGroupChatFormExsits(fromUser) Then
                    Dim chatF As ChatMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(fromUser)
                    If chatF IsNot Nothing Then
                        ' createseenusers receives BrowserHelper's markup before showlastseenusers
                        ' receives this message's list.
                        chatF.webChat.Document.InvokeScript("createseenusers", New String() {BrowserHelper.GetSeenUsersInnerHtml})
                        chatF.webChat.Document.InvokeScript("showlastseenusers", New String() {fromUser, msg.Id, sb.ToString})
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows when a message was seen, taking the date from the local log database, in the view log
    ''' or in the chat window for cKey.
    ''' </summary>
    Public Shared Sub ShowMessageSeenDate(ByVal messageID As String, ByVal cKey As String, ByVal msgTime As Date, Optional ByVal isViewLog As Boolean = False)
        Try
            Dim sb As New StringBuilder
            Dim sDate As Date = Modcommon.OMLOGDB.GetSeenDate(messageID, msgTime)
            ' A year of 1900 or earlier is treated as "no seen date", and the method then returns
            ' without changing either page.
            If sDate.Year > 1900 Then
                sb.Append("<li class='ack-item'>")
                sb.AppendFormat("<span class='ack-user'>{0}</span>", StringHelper.GetDateString(sDate))
                sb.Append("</li>")
            Else
                Exit Sub
            End If

            If isViewLog Then
                If frmViewLog.Visible Then
                    frmViewLog.webViewLog.Document.InvokeScript("showlastseenusers", New String() {cKey, messageID, sb.ToString})
                End If
            Else
                If Modcommon.ICHAT_TABS.IsChatFormExsits(cKey) Then
                    Dim cf As ChatMaster = Modcommon.ICHAT_TABS.GetChatForm(cKey)
                    If cf IsNot Nothing Then
                        cf.webChat.Document.InvokeScript("createseenusers", New String() {BrowserHelper.GetSeenUsersInnerHtml})
                        cf.webChat.Document.InvokeScript("showlastseenusers", New String() {cKey, messageID, sb.ToString})
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the Meeting plugin to open a leave. Approver, popup view and remote server are each
    ''' added only when they are set, meaning a positive id or a true flag.
    ''' </summary>
    Public Shared Sub OpenLeave(ByVal eventID As String, Optional ByVal approver As Long = 0, Optional ByVal isPopupView As Boolean = False, Optional ByVal remoteServerID As Long = 0)
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.Id = eventID
            m.SetAttribute("openleave", 1)
            If approver > 0 Then
                m.SetAttribute("aid", approver)
            End If
            If isPopupView Then
                m.SetAttribute("popupview", 1)
            End If
            If remoteServerID > 0 Then
                m.SetAttribute("rsid", remoteServerID)
            End If
            PluginServices.SendMessageToPlugin("Meeting", m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the Meeting plugin for a new reminder, adding the reminder user only when the id is
    ''' positive.
    ''' </summary>
    Public Shared Sub OpenNewReminder(Optional ByVal reminderUser As Long = 0)
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.SetAttribute("newreminder", 1)
            If reminderUser > 0 Then
                m.SetAttribute("ruid", reminderUser)
            End If
            PluginServices.SendMessageToPlugin("Meeting", m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the Meeting plugin for a new task. projectName is used both as the message id and as
    ''' the task type, and an empty source attribute is always sent.
    ''' </summary>
    Public Shared Sub OpenNewTask(Optional ByVal assignee As Long = 0, Optional ByVal projectName As String = "")
        Try

            Dim m As New OM.Packet.protocol.client.Message
            m.Id = projectName
            m.SetAttribute("newtask", 1)
            m.SetAttribute("tasktype", projectName)
            m.SetAttribute("source", String.Empty)
            If assignee > 0 Then
                m.SetAttribute("assignee", assignee)
            End If
            PluginServices.SendMessageToPlugin("Meeting", m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server about a user's leave. It uses the same command code as
    ''' RequestTodayTomoLeaves and is told apart by leavemode. The local time zone offset is
    ''' included.
    ''' </summary>
    Public Shared Sub RequestUserLeave(ByVal userJID As Jid, Optional ByVal isToolTip As Boolean = False)
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.Type = MessageType.normal
            m.From = UserServices.GetCurrentUser.JKey
            m.To = userJID
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 134)
            ' The plugin id is looked up by name each time a request is sent.
            m.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Reminders"))
            m.SetAttribute("leavemode", "USERLEAVENOTIFY")
            m.SetAttribute("tz", Func.GetCurrentOffset)
            ' The tooltip flag is sent only when the request comes from a tooltip.
            If isToolTip Then
                m.SetAttribute("tooltip", "1")
            End If
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenMonthCalendar()
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.SetAttribute("openmonthcalendar", 1)
            PluginServices.SendMessageToPlugin("Meeting", m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenTaskBoardCalendar()
        Try
            Dim m As New OM.Packet.protocol.client.Message
            m.SetAttribute("opentaskboardcalendar", 1)
            PluginServices.SendMessageToPlugin("Task", m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the client's device fields before sign-in: the device id comes from the local settings
    ''' database, and a saved access token is used only when keep-me-signed-in is on and only the
    ''' password is not being saved.
    ''' </summary>
    Public Shared Sub AssignDeviceInfo()
        Try

            ExClient.Client.DeviceID = GetDeviceId()
            ' The access key is reset first, so a token from an earlier session is never reused
            ' when the conditions below fail.
            ExClient.Client.AccessKey = String.Empty
            If ExClient.Client.IsKeepMeSignedIn AndAlso Not Modcommon.IS_SAVE_PASSW_ONLY Then
                ExClient.Client.AccessKey = Modcommon.IACCESS_TOKEN.GetToken
            End If
            ExClient.Client.DeviceInfo = String.Empty
            ' The device description is sent only when there is no access key. It is built from
            ' user and system info plus the application version, then serialized to a string.
            If String.IsNullOrEmpty(ExClient.Client.AccessKey) Then
                Dim uinfo As UserAndSystemInfoDetail = UserAndSystemInfo.Read
                Dim device As New DeviceInfoDetails
                device.Device = "Windows"
                device.UserName = uinfo.Username
                device.HostName = uinfo.UserDomainname
                device.OS = uinfo.OS
                device.Processor = uinfo.Processor
                device.Version = My.Application.Info.Version.ToString
                ExClient.Client.DeviceInfo = Modcommon.ToObjectToString(device)
            End If
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Clears the device id and description, then removes the access key and the stored token
    ''' through ClearAccessKey.
    ''' </summary>
    Public Shared Sub ClearDeviceInfo()
        Try
            ExClient.Client.DeviceID = String.Empty
            ExClient.Client.DeviceInfo = String.Empty
            ClearAccessKey(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The isClearDeviceID argument is not read. Both the in-memory key and the stored token are
    ''' always removed.
    ''' </summary>
    Public Shared Sub ClearAccessKey(Optional ByVal isClearDeviceID As Boolean = False)
        Try
            ExClient.Client.AccessKey = String.Empty
            Modcommon.IACCESS_TOKEN.DeleteToken()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the DeviceID setting from the user's OM.db3 database. It returns Nothing when there is
    ''' no data path, no database file or an error.
    ''' </summary>
    Public Shared Function GetDeviceId() As String
        Dim deviceID As String
        Try

            Dim sdbPath As String = GetAppDataPath()
            ' Exit Try jumps to the Return below, leaving deviceID unassigned, which is Nothing
            ' for a String.
            If String.IsNullOrEmpty(sdbPath) Then Exit Try
            sdbPath = Path.Combine(Modcommon.ToDbPath(sdbPath), "OM.db3")
            If Not File.Exists(sdbPath) Then Exit Try
            Dim Installer As New InstallService
            ' The install service is initialized before the repository is opened on the database
            ' file.
            Installer.Initialize()
            Dim oRep As New OMRepository(sdbPath)
            deviceID = oRep.GetSettingsValue("DeviceID", "", False)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
        Return deviceID
    End Function

    Public Shared Sub SaveLoadAtWindowsStartup(val As Boolean)
        Try
            SetWindowsStartupSettings(val)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored startup setting as a string, with "" when it is missing and Nothing if
    ''' reading throws.
    ''' </summary>
    Public Shared Function GetWindowsStartupSettings() As String
        Dim val As String

        Try

            val = CStr(RegistryHelper.GetValue("Settings", RegistryKeyword.LoadStartup, ""))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return val
    End Function

    ''' <summary>
    ''' Stores the flag and then either registers the startup entry or deletes the PRIVORIO value
    ''' under CurrentVersion, so the stored setting and the run entry change together.
    ''' </summary>
    Public Shared Sub SetWindowsStartupSettings(val As Boolean)
        Try
            RegistryHelper.SetValue("Settings", RegistryKeyword.LoadStartup, val)
            If val Then
                SetStartUpValue()
            Else
                RegistryHelper.DeleteValue(RegistryEnum.CurrentVersion, RegistryKeyword.PRIVORIO, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Works out the user's data folder. A folder path stored in the registry for this user takes
    ''' priority. Otherwise the folder is roaming AppData\product folder\key, where the key is built
    ''' from the user id times 1000 (id 7 gives Number2String(7000)).
    ''' </summary>
    Public Shared Function GetAppDataPath() As String
        Dim dataPath As String
        Try

            Dim userID As Long = RegistryHelper.GetUserID
            ' No registered user (id 0 or below) returns Nothing.
            If userID <= 0 Then Exit Try
            Dim f As String = KnownFolders.GetPath(KnownFolder.RoamingAppData)
            ' CInt overflows for ids above about 2.1 million, because id times 1000 no longer
            ' fits. The exception is logged and Nothing is returned.
            Dim rkey As String = Modcommon.Number2String(CInt(userID * 1000))
            Dim rpath As String = CStr(RegistryHelper.GetValue("Settings", "FOLDERPATH" & rkey))
            If String.IsNullOrEmpty(rpath) Then
                dataPath = Path.Combine(Path.Combine(f, Modcommon.PRODUCT_FOLDER_NAME), rkey)
            Else
                dataPath = rpath
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return dataPath
    End Function

    ''' <summary>
    ''' Asks the server for a user's device history. The reply is handled by ResponseDeviceHistory.
    ''' </summary>
    Public Shared Sub RequestDeviceHistory(ByVal userID As Long)
        Try
            Dim m As New OM.Packet.protocol.client.Message()
            m.Type = MessageType.normal
            m.From = ExClient.Client.MyJid
            m.To = Modcommon.CreateJID(CStr(userID))
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 135)
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to clear one device's token, identified by the device info id sent as the
    ''' message id.
    ''' </summary>
    Public Shared Sub RequestClearDeviceToken(ByVal userID As Long, ByVal deviceInfoID As Long)
        Try
            Dim m As New OM.Packet.protocol.client.Message()
            m.Id = CStr(deviceInfoID)
            m.Type = MessageType.normal
            m.From = ExClient.Client.MyJid
            m.To = Modcommon.CreateJID(CStr(userID))
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 136)
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Passes a device-history reply to the user object named by the sender's user part. Replies
    ''' for users not in the collection are ignored.
    ''' </summary>
    Private Shared Sub ResponseDeviceHistory(ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim user As LUser = UserCollection.GetUser(CInt(m.From.User))
            If user Is Nothing Then Exit Sub
            user.RaiseEvent_OnDeviceHistory(m)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to sign out another session. The session id travels in the body, and no
    ''' recipient is set.
    ''' </summary>
    Public Shared Sub SignoutOtherDevice(ByVal sID As String)
        Try
            Dim m As New OM.Packet.protocol.client.Message()
            m.Type = MessageType.normal
            m.From = ExClient.Client.MyJid
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 103)
            m.Body = sID
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Removes a group chat member from the log database, using the room's bare JID and the
    ''' presence resource as the member.
    ''' </summary>
    Private Shared Sub RemoveGroupChatUserInDB(ByVal pres As OM.Packet.protocol.client.Presence)
        Try
            Modcommon.OMLOGDB.DeleteGroupChatUser(pres.From.Bare, pres.From.Resource)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' A connection is valid only when authenticated, and a chat room is not valid on a peer
    ''' client.
    ''' </summary>
    Public Shared Function IsValidConnection(ByVal xArg As ExtendsChatArgs) As Boolean
        Dim valid As Boolean
        Try
            If ExClient.Client.Authenticated Then
                If Not xArg.IsChatRoom OrElse Not ExClient.Client.IsPeerClient Then
                    valid = True
                End If

            End If
        Catch ex As Exception
            OM.Common.Func.AppendFile(ex)
        End Try
        Return valid
    End Function

    ''' <summary>
    ''' Requests today's and tomorrow's leaves with a fresh unique id and the local time zone
    ''' offset. ProcessTodayTomoLeaves accepts the reply whose leavemode is TODAYTOMOLEAVES.
    ''' </summary>
    Public Shared Sub RequestTodayTomoLeaves()
        Try

            Dim m As New OM.Packet.protocol.client.Message()
            m.Type = MessageType.normal
            m.Id = Func.GetUniqueAlphaNumericID
            m.From = UserServices.GetCurrentUser.JKey
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 134)
            m.SetAttribute("leavemode", "TODAYTOMOLEAVES")
            m.SetAttribute("tz", Func.GetCurrentOffset)
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only for a message with another leavemode. All cached leaves are cleared
    ''' first, so an empty or unreadable body leaves no leaves. True is returned even when an
    ''' exception was logged.
    ''' </summary>
    Public Shared Function ProcessTodayTomoLeaves(ByVal msg As OM.Packet.protocol.client.Message) As Boolean
        Try
            Dim leaveMode As String = msg.GetAttribute("leavemode").ToUpper
            If leaveMode <> "TODAYTOMOLEAVES" Then Return False
            UserLeavesHelper.ClearAll()
            Dim msgBody As String = msg.Body
            If Not String.IsNullOrEmpty(msgBody) Then
                Dim oReminder As LeaveTodayTomoArgs = Modcommon.ToClassObject(Of LeaveTodayTomoArgs)(msgBody)
                If oReminder IsNot Nothing Then
                    UserLeavesHelper.SetLeaves(oReminder.D1, oReminder.D2)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Applies leave changes for the sender. If server and client time zones differ and the message
    ''' has no tz, it is sent back with Swap, an empty body and this client's offset, and nothing is
    ''' applied yet.
    ''' </summary>
    Public Shared Sub ProcessWhoLeave(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If Not Modcommon.IS_SAME_SERVER_TIME_ZONE AndAlso Not msg.HasAttribute("tz") Then
                msg.Swap()
                msg.SetAttribute("mt", 5)
                msg.Body = String.Empty
                msg.SetAttribute("tz", Func.GetCurrentOffset)
                ExClient.Client.Send(msg)
                Exit Sub
            End If
            Dim userID As Long = CLng(msg.From.User)
            If Not String.IsNullOrEmpty(msg.Body) Then
                ' The body is a comma list of codes: "D1,RD2" adds today's leave and removes
                ' tomorrow's for this user. Unknown codes are ignored, and the leave event is
                ' raised once afterwards.
                Dim vals() As String = Split(msg.Body, ",")
                For Each v As String In vals
                    Select Case v
                        Case "D1"
                            UserLeavesHelper.AddTodayLeave(userID)
                        Case "D2"
                            UserLeavesHelper.AddTomorrowLeave(userID)
                        Case "RD1"
                            UserLeavesHelper.RemoveUserInTodayLeave(userID)
                        Case "RD2"
                            UserLeavesHelper.RemoveUserInTomorrowLeave(userID)
                    End Select
                Next v
                EventHandlers.RaiseSetUserLeave(userID)
            Else
                ' An empty body removes the user from both days, and no leave event is raised.
                UserLeavesHelper.RemoveUserInBothLeave(userID)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the current user's reaction in the local store first, then sends it. The result of
    ''' that local update is returned, or Nothing if an exception is logged.
    ''' </summary>
    Public Shared Function SendReactMessage(ByVal [to] As Jid, ByVal mid As String, ByVal reactMessage As String, Optional ByVal tableName As String = "", Optional ByVal isOTR As Boolean = False, Optional ByVal isChatRoom As Boolean = False, Optional ByVal remoteServerID As Long = 0, Optional ByVal createdTime As Date = #1/1/1900#, Optional isServerOffline As Boolean = False) As String
        Try
            Dim value As String = UpdateReactMessageUsers(mid, reactMessage, ExClient.Client.Displayname, 0, tableName, createdTime, True)

            Dim m As New OM.Packet.protocol.client.Message()
            If Not [to].Server.Contains("conference.") Then
                m.Type = MessageType.chat
            Else
                m.Type = MessageType.groupchat
                If isChatRoom Then
                    m.SetAttribute("chatroom", "1")
                    If remoteServerID > 0 Then
                        m.SetAttribute("remoteserver", "1")
                        m.SetAttribute("rsid", remoteServerID)
                    End If
                End If
                [to] = New Jid(String.Format("{0}/{1}", [to].Bare, ExClient.Client.Displayname))
            End If
            m.To = [to]
            m.From = ExClient.Client.MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                m.SetAttribute("mtable", tableName)
            End If
            ' The default created time of 1/1/1900 fails this check, so dt is only sent for a real
            ' creation time.
            If createdTime.Year > 1900 Then
                m.SetAttribute("dt", StringHelper.UTCFormatDate(createdTime))
            End If
            If isOTR Then
                m.SetAttribute("otr", "1")
            End If
            m.SetAttribute("rm", reactMessage)
            ' The reaction is carried as an event marked Reacted, whose id is the original message
            ' id.
            m.XEvent = New OM.Packet.protocol.x.Event
            m.XEvent.Reacted = True
            m.XEvent.Id = mid
            ExClient.Client.Send(m)
            Return value

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

End Class
