' Builds and sends client commands for leave, reminder, task and calendar views, device sign-in
' data, device history and message reactions, and handles a few replies that come back in. Plugin
' windows are opened by sending a Message with flag attributes to a named plugin through
' PluginServices. Server requests are Message objects sent through ExClient.Client and carry "mt"
' and "cmd" attributes. Device identity flows from the per-user data folder (GetAppDataPath) into
' GetDeviceId and then into AssignDeviceInfo, which fills the shared ExClient.Client fields.
' Reactions are first written to the local log database and then sent, and the FormatReactMessage
' pair builds their preview text. Every routine catches its own exceptions, and most log them
' through LogData.
Imports System.Runtime.InteropServices
Imports OM
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Helper
Imports OM.Common.Packet
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.db
Imports OM.Packet.protocol.x
Imports OM.Plugin
Imports OM.User
Imports Newtonsoft.Json

Partial Friend NotInheritable Class Actions

    Public Shared Sub OpenLeave(ByVal eventID As String, Optional ByVal approver As Long = 0, Optional ByVal isPopupView As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            Dim msg As New Message
            ' The event ID travels as the message Id. The optional approver, popup flag and remote
            ' server ID are added only when they are set, so a value of 0 or False leaves the
            ' attribute out entirely.
            msg.Id = eventID
            msg.SetAttribute("openleave", 1)
            If approver > 0 Then
                msg.SetAttribute("aid", approver)
            End If
            If isPopupView Then
                msg.SetAttribute("popupview", 1)
            End If
            If remoteServerID > 0 Then
                msg.SetAttribute("rsid", remoteServerID)
            End If
            PluginServices.SendMessageToPlugin("Meeting", msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenNewReminder(Optional ByVal reminderUser As Long = 0)
        Try
            Dim msg As New Message
            ' The "ruid" attribute is sent only for a positive user ID. With the default of 0, the
            ' plugin receives only the "newreminder" flag.
            msg.SetAttribute("newreminder", 1)
            If reminderUser > 0 Then
                msg.SetAttribute("ruid", reminderUser)
            End If
            PluginServices.SendMessageToPlugin("Meeting", msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenNewTask(Optional ByVal assignee As Long = 0, Optional ByVal projectName As String = "")
        Try
            Dim msg As New Message
            ' The project name is used twice, as the message Id and as "tasktype". The default
            ' empty string therefore sends an empty Id and an empty task type.
            msg.Id = projectName
            msg.SetAttribute("newtask", 1)
            msg.SetAttribute("tasktype", projectName)
            msg.SetAttribute("source", "")
            If assignee > 0 Then
                msg.SetAttribute("assignee", assignee)
            End If
            PluginServices.SendMessageToPlugin("Meeting", msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestUserLeave(ByVal userJID As Jid, Optional ByVal isToolTip As Boolean = False)
        Try
            Dim msgLeave As New Message
            ' This uses the same "cmd" value as RequestTodayTomoLeaves. The server tells the two
            ' requests apart only by the "leavemode" attribute.
            msgLeave.Type = CType(4, MessageType)
            msgLeave.From = UserServices.GetCurrentUser.JKey
            msgLeave.To = userJID

            msgLeave.SetAttribute("mt", 5)
            msgLeave.SetAttribute("cmd", 134)
            ' The target plugin is looked up by ID at send time rather than named in the message.
            msgLeave.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Reminders"))
            msgLeave.SetAttribute("leavemode", "USERLEAVENOTIFY")
            ' The sender's current time offset is attached. ProcessWhoLeave bounces a notification
            ' back whenever one arrives without "tz" and the time zones differ.
            msgLeave.SetAttribute("tz", GetCurrentOffset())
            If isToolTip Then
                msgLeave.SetAttribute("tooltip", "1")
            End If
            ExClient.Client.Send(msgLeave)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenMonthCalendar()
        Try
            Dim msg As New Message
            msg.SetAttribute("openmonthcalendar", 1)
            PluginServices.SendMessageToPlugin("Meeting", msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    Public Shared Sub OpenTaskBoardCalendar()
        Try
            Dim msg As New Message
            msg.SetAttribute("opentaskboardcalendar", 1)
            PluginServices.SendMessageToPlugin("Task", msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AssignDeviceInfo()
        Try
            ExClient.Client.DeviceID = GetDeviceId()
            ' The access key is reset first. It is filled from the stored token only when "keep me
            ' signed in" is on and the password-only save mode is off, so in every other case it
            ' stays empty.
            ExClient.Client.AccessKey = String.Empty
            If ExClient.Client.IsKeepMeSignedIn AndAlso Not IS_SAVE_PASSW_ONLY Then
                ExClient.Client.AccessKey = IACCESS_TOKEN.GetToken()
            End If
            ExClient.Client.DeviceInfo = String.Empty

            ' The descriptive device details (user, host, OS, processor, app version) are
            ' serialized only when no access key is available. When a token is present, DeviceInfo
            ' stays empty.
            If String.IsNullOrEmpty(ExClient.Client.AccessKey) Then
                Dim userAndSystemInfo As UserAndSystemInfoDetail = UserAndSystemInfo.Read()
                Dim deviceInfor As New DeviceInfoDetails
                deviceInfor.Device = "Windows"
                deviceInfor.UserName = userAndSystemInfo.Username
                deviceInfor.HostName = userAndSystemInfo.UserDomainname
                deviceInfor.OS = userAndSystemInfo.OS
                deviceInfor.Processor = userAndSystemInfo.Processor
                deviceInfor.Version = My.Application.Info.Version.ToString
                ExClient.Client.DeviceInfo = ToObjectToString(deviceInfor)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearDeviceInfo()
        Try
            ExClient.Client.DeviceID = String.Empty
            ExClient.Client.DeviceInfo = String.Empty
            ' Besides blanking the in-memory key, this also deletes the stored token, so the next
            ' AssignDeviceInfo call cannot reuse it.
            ClearAccessKey()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearAccessKey(Optional isClearDeviceID As Boolean = False)
        Try
            ExClient.Client.AccessKey = String.Empty
            ' The isClearDeviceID parameter is not read. Both the in-memory key and the stored
            ' token are cleared whatever value is passed.
            IACCESS_TOKEN.DeleteToken()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Load startup and window size"

    Public Shared Function GetDeviceId() As String
        Try
            Dim appDataPath As String = GetAppDataPath()
            If Not String.IsNullOrEmpty(appDataPath) Then
                ' The settings database lives inside the per-user data folder. The method returns
                ' Nothing when that folder cannot be resolved or the database file does not exist
                ' yet, so callers must handle a missing device ID.
                appDataPath = System.IO.Path.Combine(ToDbPath(appDataPath), "OM.db3")
                If Not System.IO.File.Exists(appDataPath) Then
                    Return Nothing
                End If

                Dim installService = New OM.OMDB.Provider.InstallService()
                ' The install service is initialized before the repository is opened on the
                ' database file.
                installService.Initialize()
                Dim oDB = New OMRepository(appDataPath)
                ' The empty string is the default passed for a missing "DeviceID" setting.
                Return oDB.GetSettingsValue("DeviceID", "", False)
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Shared Sub SaveLoadAtWindowsStartup(ByVal val As Boolean)
        Try
            SetWindowsStartupSettings(val)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function GetWindowsStartupSettings() As String
        Try
            Return CStr(RegistryHelper.GetValue("Settings", RegistryKeyword.LoadStartup, ""))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub SetWindowsStartupSettings(ByVal val As Boolean)
        Try
            ' The user's choice is stored first. Then the startup entry itself is either written
            ' through SetStartUpValue or removed from the CurrentVersion key. The removal passes
            ' False as its last argument.
            RegistryHelper.SetValue("Settings", RegistryKeyword.LoadStartup, val)
            If val Then
                SetStartUpValue()
            Else
                RegistryHelper.DeleteValue(RegistryEnum.CurrentVersion, RegistryKeyword.PRIVORIO, False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function GetAppDataPath() As String
        Try
            ' Only a positive stored user ID produces a path. Otherwise the method falls through
            ' and returns Nothing.
            Dim currentUserID As Long = RegistryHelper.GetUserID
            If currentUserID > 0 Then
                Dim myDocPath As String = KnownFolders.GetPath(KnownFolder.MyDocuments)
                ' The folder name is derived from the user ID times 1000. For example, user 7
                ' gives 7000, which is converted by Number2String. IDs above 2,147,483 overflow
                ' CInt; the exception is logged and Nothing is returned.
                Dim strUserid As String = Number2String(CInt(currentUserID * 1000))
                Dim strPath As String = CStr(RegistryHelper.GetValue("Settings", "FOLDERPATH" & strUserid))
                ' A custom folder stored under "FOLDERPATH" plus that derived string takes
                ' priority. Without one, the path is Documents, then the product folder, then the
                ' derived string.
                If String.IsNullOrEmpty(strPath) Then
                    Return System.IO.Path.Combine(System.IO.Path.Combine(myDocPath, PRODUCT_FOLDER_NAME), strUserid)
                Else
                    Return strPath
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return Nothing
    End Function

#End Region


    Public Shared Sub RequestDeviceHistory(ByVal userID As Long)
        Try
            Dim msgLeave As New Message
            msgLeave.Type = CType(4, MessageType)
            msgLeave.From = ExClient.Client.MyJid
            ' The request is addressed to the user whose history is wanted, not to a server
            ' address.
            msgLeave.To = CreateJID(CStr(userID))
            msgLeave.SetAttribute("mt", 5)
            msgLeave.SetAttribute("cmd", 135)
            ExClient.Client.Send(msgLeave)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestClearDeviceToken(ByVal userID As Long, ByVal deviceInfoID As Long)
        Try
            Dim msg As New Message
            ' The device record to clear is identified by the message Id rather than by an
            ' attribute.
            msg.Id = CStr(deviceInfoID)
            msg.Type = CType(4, MessageType)
            msg.From = ExClient.Client.MyJid
            msg.To = CreateJID(CStr(userID))
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 136)
            ExClient.Client.Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Response for history device.
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Private Shared Sub ResponseDeviceHistory(m As Message)
        Try
            ' The sender's user part must parse as an integer ID. Replies from users not in the
            ' local collection are silently dropped.
            Dim user As LUser = UserCollection.GetUser(CInt(m.From.User))
            If user Is Nothing Then Exit Sub

            user.RaiseEvent_OnDeviceHistory(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SignoutOtherDevice(ByVal sID As String)
        Try
            Dim msgLeave As New Message
            msgLeave.Type = CType(4, MessageType)
            msgLeave.From = ExClient.Client.MyJid
            msgLeave.SetAttribute("mt", 5)
            msgLeave.SetAttribute("cmd", 103)
            ' No recipient is set. The session ID to sign out is carried in the message body.
            msgLeave.Body = sID
            ExClient.Client.Send(msgLeave)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub RemoveGroupChatUserInDB(pres As Presence)
        Try
            ' The room is taken from the bare JID and the member from the presence resource.
            OMLOGDB.DeleteGroupChatUser(pres.From.Bare, pres.From.Resource)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Kiểm tra trạng thái connect
    ''' </summary>
    ''' <param name="xArg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidConnection(xArg As ExtendsChatArgs) As Boolean
        Try
            ' Returns True when the client is authenticated and either the chat is not a chat room
            ' or the client is not a peer client. In every other case, including an exception, the
            ' function ends without a Return and yields False.
            If ExClient.Client.Authenticated AndAlso (Not xArg.IsChatRoom OrElse Not ExClient.Client.IsPeerClient) Then
                Return True
            End If
        Catch ex As Exception
            OM.Client.Func.AppendFile(ex)
        End Try
    End Function

    Public Shared Sub RequestTodayTomoLeaves()
        Try

            Dim msg As New Message
            msg.Type = CType(4, MessageType)
            ' A fresh unique ID is generated for each request.
            msg.Id = OM.Common.Func.GetUniqueAlphaNumericID
            msg.From = UserServices.GetCurrentUser.JKey
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 134)
            msg.SetAttribute("leavemode", "TODAYTOMOLEAVES")
            msg.SetAttribute("tz", GetCurrentOffset())
            ExClient.Client.Send(msg)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function ProcessTodayTomoLeaves(msg As Message) As Boolean
        Try
            ' Returns False only for messages of another leave mode. For a matching mode it
            ' returns True even when the body is empty or cannot be parsed.
            If msg.GetAttribute("leavemode").ToUpper <> "TODAYTOMOLEAVES" Then
                Return False
            End If
            ' Both leave lists are cleared before being refilled. An empty or unreadable body
            ' therefore leaves no one marked as on leave.
            UserLeavesHelper.ClearAll()
            If Not String.IsNullOrEmpty(msg.Body) Then
                Dim obj As LeaveTodayTomoArgs = ToClassObject(Of LeaveTodayTomoArgs)(msg.Body)
                If obj IsNot Nothing Then
                    UserLeavesHelper.SetLeaves(obj.D1, obj.D2)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    Public Shared Sub ProcessWhoLeave(ByVal msg As Message)
        Try
            ' When the server and client time zones differ and the notification has no "tz", the
            ' message is swapped, stripped of its body and sent back with this client's offset. No
            ' local leave state changes in that case.
            If Not IS_SAME_SERVER_TIME_ZONE AndAlso Not msg.HasAttribute("tz") Then
                msg.Swap()
                msg.SetAttribute("mt", 5)
                msg.Body = String.Empty
                msg.SetAttribute("tz", GetCurrentOffset())
                ExClient.Client.Send(msg)
                Exit Sub
            End If
            Dim uID As Long = CLng(msg.From.User)
            If Not String.IsNullOrEmpty(msg.Body) Then
                ' The body is a comma-separated list of codes. For example, "D1,RD2" adds the
                ' sender to today's leave and removes them from tomorrow's. Unknown codes are
                ' ignored.
                For Each k As String In Split(msg.Body, ",")
                    Select Case k
                        Case "D1"
                            UserLeavesHelper.AddTodayLeave(uID)
                        Case "D2"
                            UserLeavesHelper.AddTomorrowLeave(uID)
                        Case "RD1"
                            UserLeavesHelper.RemoveUserInTodayLeave(uID)
                        Case "RD2"
                            UserLeavesHelper.RemoveUserInTomorrowLeave(uID)
                    End Select
                Next
                ' The leave-changed event is raised only on this path. An empty body clears the
                ' sender from both days without raising it.
                EventHandlers.RaiseSetUserLeave(uID)
            Else
                UserLeavesHelper.RemoveUserInBothLeave(uID)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function SendReactMessage([to] As Jid, mid As String, reactMessage As String, Optional tableName As String = "", Optional isOTR As Boolean = False, Optional isChatRoom As Boolean = False, Optional remoteServerID As Long = 0, Optional createdTime As Date = #1/1/1900#, Optional ByVal isServerOffline As Boolean = False) As String
        Try
            ' The reaction is recorded locally under this client's own display name before
            ' anything is sent. Passing 0 as the user ID keeps that name rather than looking one
            ' up. The returned string from this update is what the function finally returns.
            Dim ret As String = UpdateReactMessageUsers(mid, reactMessage, ExClient.Client.Displayname, 0, tableName, createdTime, True)
            Dim m As New Message
            If [to].Server.Contains("conference.") Then
                m.Type = MessageType.groupchat
                If isChatRoom Then
                    m.SetAttribute("chatroom", "1")
                    If remoteServerID > 0 Then
                        m.SetAttribute("remoteserver", "1")
                        m.SetAttribute("rsid", remoteServerID)
                    End If
                End If
                [to] = New Jid(String.Format("{0}/{1}", [to].Bare, ExClient.Client.Displayname))
            Else
                m.Type = MessageType.chat
            End If
            m.To = [to]
            m.From = ExClient.Client.MyJid
            If Not String.IsNullOrEmpty(tableName) Then
                m.SetAttribute("mtable", tableName)
            End If
            ' The default creation date of 1/1/1900 means "unknown", so "dt" is sent only for
            ' later years.
            If createdTime.Year > 1900 Then
                m.SetAttribute("dt", StringHelper.UTCFormatDate(createdTime))
            End If
            If isOTR Then
                m.SetAttribute("otr", "1")
            End If
            m.SetAttribute("rm", reactMessage)
            ' The event's Id points at the message being reacted to, not at this new message.
            m.XEvent = New x.Event() With {.Reacted = True, .Id = mid}
            ExClient.Client.Send(m)
            Return ret
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function UpdateReactMessageUsers(messageID As String, reactMessage As String, Optional displayName As String = "", Optional uID As Long = 0, Optional tableName As String = "", Optional reactDate As Date = #1/1/1900#, Optional saveToDb As Boolean = True) As String
        Try
            ' When a positive user ID matches a known user, that user's name replaces the
            ' displayName argument. An unknown ID keeps the name that was passed in.
            If uID > 0 Then
                Dim u As LUser = UserCollection.GetUser(CInt(uID))
                If u IsNot Nothing Then
                    displayName = u.Name
                End If
            End If

            If String.IsNullOrEmpty(tableName) Then
                ' Without a table name, the table is derived from the current time.
                tableName = OMLOGDB.CTableName(Now)
            End If

            Return OMLOGDB.UpdateReactMessageUsers(tableName, messageID, displayName, reactMessage, reactDate, saveToDb)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function SetReactMessageInRecentTab(ByVal monthTable As String, ByVal key As String, ByVal messageID As String, ByVal name As String, Optional content As String = "", Optional isActive As Boolean = False, Optional isGroupChat As Boolean = False, Optional ByVal isChatRoom As Boolean = False) As Boolean
        Try
            Dim isMyMessage As Boolean, isVotedMessage As Boolean
            Dim msg As String = FormatReactMessage(monthTable, messageID, name, content, isMyMessage, , , isVotedMessage)
            ' A reaction to someone else's message always marks the recent-tab row as active. A
            ' reaction to the user's own message keeps the caller's isActive value.
            If Not isActive AndAlso Not isMyMessage Then
                isActive = True
            End If
            frmUsers.ChangeRecentTabUserGrid(key, isActive, msg, isGroupChat, isChatRoom, False, False, name, False, "", False, "", False, False, Nothing, "", False, False, True, isVotedMessage, False, False, False)

            Return isMyMessage
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function FormatReactMessage(ByVal monthTable As String, ByVal messageID As String, ByVal name As String, ByVal content As String, ByRef isMyMessage As Boolean, Optional convertToImg As Boolean = False, Optional ByRef dt As Date = #1/1/1900#, Optional ByRef isVotedMessage As Boolean = False) As String
        Try
            Dim msgStatus As String
            ' The reacted-to message is fetched from the given table so it can be quoted in the
            ' preview.
            Dim rootLog As UserLog = OMLOGDB.GetLogMessage(monthTable, 0, messageID, "", False, False, False, 0)
            If convertToImg Then
                content = ReplaceEmojiSymbolToImage(content)
            End If
            If rootLog IsNot Nothing Then
                dt = OM.Common.Modcommon.ConvertDateString(rootLog.CreatedTime)
                ' Preview source is chosen in order: the file name for file messages, then the
                ' reply's child content, then the message text with HTML tags removed.
                If rootLog.IsFile AndAlso Not String.IsNullOrEmpty(rootLog.FileName) Then
                    msgStatus = rootLog.FileName
                ElseIf Not String.IsNullOrEmpty(rootLog.ReplyMessageID) Then
                    msgStatus = CStr(HtmlHelper.GetChildReplyMessage(rootLog.Message, rootLog.ReplyMessageID, False, False, True))
                    ' A reply ID of "4" also sets the isVotedMessage output.
                    If rootLog.ReplyMessageID = "4" Then
                        isVotedMessage = True
                    End If
                Else
                    msgStatus = RegexHelper.RemoveHTMLTag(rootLog.Message.Trim(), True)
                End If
                ' The message counts as the user's own when its sender name equals this client's
                ' display name.
                isMyMessage = rootLog.FromName.Equals(ExClient.Client.Displayname)
                msgStatus = FormatReactMessage(name, content, msgStatus)
            Else
                ' When the original message is not found, the preview carries no quoted text. dt
                ' and isMyMessage are then left as the caller passed them.
                msgStatus = FormatReactMessage(name, content, "")
            End If
            Return msgStatus
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function FormatReactMessage(ByVal name As String, ByVal message As String, Optional formatMessage As String = "") As String
        Try
            ' The user's own display name is shown as "Me". For example, when the display name is
            ' "Alice", the call ("Alice", "like", "hello") returns "Me reacted like to: hello",
            ' and the call ("Bob", "like") returns "Bob reacted like".
            name = CStr(IIf(name = ExClient.Client.Displayname, "Me", name))
            If Not String.IsNullOrEmpty(formatMessage) Then
                message = $"{name} reacted {message} to: {formatMessage}"
            Else
                message = $"{name} reacted {message}"
            End If
            Return message
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

End Class
