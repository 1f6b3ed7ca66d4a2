' Gathers the client's user-profile and vCard traffic and the small settings and file helpers
' around it. RequestFilterVCard is the hub: the photo and plain vCard requests build their filter
' flags and pass them to it, and it sends one vCard get IQ whose filter element lists the
' requested fields. Own contact, title and tab choices go to OMDB settings, and the tab saves can
' be pushed onto the thread pool. File-transfer helpers scan OM.File.Util.FileForms to match
' incoming IQs against open transfers. Almost every method catches and logs its own exceptions, so
' callers never see a failure.
Imports System.IO
Imports System.Security.Permissions
Imports OM.Common
Imports OM.Common.Common
Imports OM.File
Imports OM.Messanger
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.advanced
Imports System.Threading
Imports OM.Packet.protocol
Imports OM.Common.Common.Interface
Imports OM.OMDB
Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Builds a local Message from the IQ's sender and feeds it straight into
    ''' MessageGrabber.OnElement rather than sending it, so the plugin named by the IQ's pluginid
    ''' receives a filteruser notice (plus lastuser when the IQ carries it). IQs without pluginid
    ''' are ignored.
    ''' </summary>
    Private Shared Sub SendResponseToFilterUserPlugin(ByVal iq As OM.Packet.protocol.client.IQ)
        Try
            If iq.HasAttribute("pluginid") Then
                Dim m As New Message()
                m.From = iq.From
                m.SetAttribute("filteruser", 1)
                If iq.HasAttribute("lastuser") Then m.SetAttribute("lastuser", 1)
                m.SetAttribute("pluginid", iq.GetAttribute("pluginid"))
                MessageGrabber.OnElement(m)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores email, phone and title as three settings rows. They are written to the database first
    ''' and then applied to the in-memory settings, so a database failure skips the memory update as
    ''' well.
    ''' </summary>
    Public Shared Sub SaveCurrentUserInfo(ByVal u As LUser, ByVal title As String)
        Try
            Dim a As New List(Of OM.OMDB.DTO.Settings)
            Dim s As OM.OMDB.DTO.Settings
            s = New OM.OMDB.DTO.Settings
            s.Type = "email"
            s.Value = u.Email
            a.Add(s)
            s = New OM.OMDB.DTO.Settings
            s.Type = "phone"
            s.Value = u.Phone
            a.Add(s)
            s = New OM.OMDB.DTO.Settings
            s.Type = "UserTitle"
            s.Value = title
            a.Add(s)
            OMDB.SaveSettings(a)
            OMRepository.UpdateSettingsInMemory(a)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows an incoming file in the recent tab as "sender:  filename". With no tab there is
    ''' nothing to update. When no chat form is open for the key, chatActive stays False, so the
    ''' entry is flagged as a new, unseen message.
    ''' </summary>
    Public Shared Sub UpdateFileInRecentTab(ByVal xArg As ExtendsChatArgs, ByVal toJid As OM.Packet.Jid, ByVal fileName As String, ByVal fromDisplayName As String,
                                            ByVal isGroupFile As Boolean)

        Try
            If Not ICHAT_TABS.IsTabExists() Then Exit Sub
            Dim frm As ChatMaster = ICHAT_TABS.GetChatForm(xArg.Key)
            ' This message is only used to adjust emoji text inside the open tab. It is never
            ' sent.
            Dim msg As New Message()
            msg.Type = MessageType.chat
            msg.To = toJid
            msg.Body = ChangeLanguageForText("New File Transfer") & " :  " & fileName
            Dim chatActive As Boolean
            If frm IsNot Nothing Then
                frm.ChangeEmojiMsgToCodeIntab(xArg, msg, True)
                chatActive = IsChatWindowActive(frm, xArg)
            End If
            xArg.NewMessageExists = Not chatActive
            frmUsers.ChangeRecentTabUserGrid(xArg.Key, chatActive, $"{fromDisplayName}:  {fileName}",
                                           isGroupFile, xArg.IsChatRoom, False, False, fromDisplayName, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes its own interval entry first, then requests the central log and the chat room
    ''' messages, and then runs the queued RequestChatRoom task.
    ''' </summary>
    Private Shared Sub RequestViewLog()
        Try
            ToDoIntervalTask.RemoveTask("RequestViewLog")
            RequestCentralLog(ExClient.Client)
            ChatRoom.RequestChatroomMessage()
            ToDoTask.DoTask("RequestChatRoom")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a download is already open whose SaveHash equals the IQ's orghash. A
    ''' missing orghash is compared as an empty string. Any exception is swallowed and the result
    ''' found so far is returned.
    ''' </summary>
    Private Shared Function CheckAlreadyFileInProgress(ByVal iq As OM.Packet.protocol.client.IQ) As Boolean
        Dim rst As Boolean = False
        Try
            Dim orgHash As String = iq.GetAttribute("orghash")
            If orgHash Is Nothing Then orgHash = String.Empty
            Dim f As OM.File.FileTransfer
            For Each key As String In OM.File.Util.FileForms.Keys
                f = OM.File.Util.FileForms.Item(key)
                If f.IsDownloadFile AndAlso f.SaveHash = orgHash Then
                    rst = True
                    Exit For
                End If
            Next
        Catch
        End Try
        Return rst
    End Function

    Private Shared Sub DoTaskFileByteStream()
        Try
            ToDoTask.DoTask("BYTESTREAM")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands a bytestream IQ to every open transfer with the same SID, not only the first match. A
    ''' query that is not a ByteStream makes TryCast return Nothing, and reading Sid then throws,
    ''' which is logged.
    ''' </summary>
    Private Shared Sub CheckFileByteStream(ByVal iq As OM.Packet.protocol.client.IQ)
        Try
            Dim sid As String = TryCast(iq.Query, OM.Packet.protocol.advanced.ByteStream).Sid
            Dim f As OM.File.FileTransfer
            For Each key In OM.File.Util.FileForms.Keys
                f = OM.File.Util.FileForms.Item(key)
                If f Is Nothing Then Continue For
                If f.SID = sid Then
                    f.OnIq(Nothing, iq)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Delete Files"
    ''' <summary>
    ''' Removes the normal, small and big copies of a profile photo. The empty-key guard matters
    ''' because Path.Combine with an empty second part returns the folder path itself.
    ''' </summary>
    Public Shared Sub DeleteUserPhoto(ByVal photoKey As String)
        Try
            If String.IsNullOrEmpty(photoKey) Then Exit Sub
            DeleteFile(IO.Path.Combine(PROFILE_PATH, photoKey))
            DeleteFile(IO.Path.Combine(PROFILE_SMALL_PATH, photoKey))
            DeleteFile(GetProfileBigPath(photoKey))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same three-size removal as DeleteUserPhoto, using the chat room photo folders.
    ''' </summary>
    Public Shared Sub DeleteRoomPhoto(ByVal photoKey As String)
        Try
            If String.IsNullOrEmpty(photoKey) Then Exit Sub
            DeleteFile(IO.Path.Combine(CHATROOM_PHOTO_PATH, photoKey))
            DeleteFile(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey))
            DeleteFile(IO.Path.Combine(CHATROOM_PHOTO_BIG_PATH, photoKey))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Runs the task named by the first element only. An empty array throws and is logged.
    ''' </summary>
    Private Shared Sub ToDoTaskSingleArg(ByVal args As String())
        Try
            ToDoTask.DoTask(args(0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the conversation key for a message, meaning the other party's key. If From has no
    ''' bare part, the full JID is used, and it is replaced by the known user's Key when one exists.
    ''' When the message came from the current user, the key switches to the recipient's bare JID,
    ''' or to the recipient's Key when To has no server. A null From gives an empty string.
    ''' </summary>
    Private Shared Function GetFromKey(ByVal msg As OM.Packet.protocol.client.Message) As String
        Dim nBare As Boolean
        Dim rst As String = String.Empty
        Try
            If msg.From Is Nothing Then Exit Try
            rst = msg.From.Bare
            If String.IsNullOrEmpty(rst) Then
                rst = msg.From.ToString
                nBare = True
            End If
            Dim fromUserId As Long = UserID(rst)
            Dim u As LUser = UserCollection.GetUser(fromUserId)
            If nBare AndAlso u IsNot Nothing Then rst = u.Key
            If fromUserId = ExClient.Client.UserId Then
                If msg.To Is Nothing Then Exit Try
                Dim toUserid As Long = UserID(msg.To)
                rst = msg.To.Bare.ToString
                u = UserCollection.GetUser(toUserid)
                If msg.To.Server Is Nothing AndAlso u IsNot Nothing Then rst = u.Key
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return rst
    End Function

    ''' <summary>
    ''' Both favourite savers pass the message ID to the same CustomGroupHelper.AddFavoriteGroup
    ''' call.
    ''' </summary>
    Public Shared Sub SaveFavouriteUsers(ByVal messageID As String)
        Try
            CustomGroupHelper.AddFavoriteGroup(messageID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveFavouriteChatRooms(ByVal messageID As String)
        Try
            CustomGroupHelper.AddFavoriteGroup(messageID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the save on the thread pool and returns at once. ALL_USERS_TAB_SELECTED is read when
    ''' the work item runs, not when this is called.
    ''' </summary>
    Public Shared Sub ThreadSaveFavUsersTab()
        Try
            ThreadPool.QueueUserWorkItem(Sub()
                                             SaveFavUsersTab()
                                         End Sub)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ThreadSaveRecentUsersTab()
        Try
            ThreadPool.QueueUserWorkItem(Sub()
                                             SaveRecentUsersTab()
                                         End Sub)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "User Profile"
    ''' <summary>
    ''' Persists which users tab is selected under the AllUsersTab setting. Unlike
    ''' SaveCurrentUserInfo, it does not update the in-memory settings.
    ''' </summary>
    Public Shared Sub SaveFavUsersTab()
        Try
            Dim a As New List(Of OM.OMDB.DTO.Settings)
            Dim s As OM.OMDB.DTO.Settings
            s = New OM.OMDB.DTO.Settings
            s.Type = "AllUsersTab"
            s.Value = ALL_USERS_TAB_SELECTED
            a.Add(s)
            OMDB.SaveSettings(a)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Persists the recent-tab selection under RecentTab, with the same database-only write as
    ''' SaveFavUsersTab.
    ''' </summary>
    Public Shared Sub SaveRecentUsersTab()
        Try
            Dim a As New List(Of OM.OMDB.DTO.Settings)
            Dim s As OM.OMDB.DTO.Settings
            s = New OM.OMDB.DTO.Settings
            s.Type = "RecentTab"
            s.Value = RECENT_TAB_SELECTED
            a.Add(s)
            OMDB.SaveSettings(a)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Requests only PHOTO and PHOTOKEY. Because nickname is False, the request goes through
    ''' RequestFilterVCard's per-user duplicate check, so a user already in VCardUsersHelper is not
    ''' asked for again.
    ''' </summary>
    Public Shared Sub RequestVCard(ByVal xClient As OM.Client.XMPPClient, ByVal key As String)
        RequestFilterVCard(key, False, False, False, False, False, True, True, False, False, False, "", "", False, False, "")
    End Sub

    ''' <summary>
    ''' Needs profile write permission. Servers that pass Is_Above_1_8_1_Server queue the user in
    ''' DownloadProfileHelper with the interval. Older servers get an interval task named "PHOTO_"
    ''' plus the key, which later calls the String() overload below.
    ''' </summary>
    Public Shared Sub RequestVCardPhotoOnly(ByVal uKey As String, ByVal interval As Short)
        Try
            If Not HAVE_USER_PROFILE_WRITE_PERMISSION Then Exit Sub
            If Is_Above_1_8_1_Server() Then
                DownloadProfileHelper.AddUser(UserID(uKey), interval)
            Else
                ToDoIntervalTask.Add("PHOTO_" & uKey, New IntervalTaskArgDelegate(AddressOf RequestVCardPhotoOnly), interval, New String() {uKey})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adapter for the interval-task delegate, which passes the user key as the first array
    ''' element.
    ''' </summary>
    Public Shared Sub RequestVCardPhotoOnly(ByVal args As String())
        Try
            RequestVCardPhotoOnly(args(0))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestVCardPhotoOnly(ByVal key As String)
        Try
            ' Asks for every filtered field, the photo included. The nickname keeps it clear of the
            ' duplicate check, so a changed photo is fetched again.
            RequestFilterVCard(key, True, True, True, True, True, True, True, True, True, True, "", "", False, True, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one vCard get IQ to the key's JID. Each True flag adds an empty child to a
    ''' vcard-temp-filter element, in the order nickname, gender, group, mobile, email, title,
    ''' username, hostname, hostip, photo, photokey. vid overrides the IQ id, and dest and pluginID
    ''' are attached as attributes only when non-empty.
    ''' </summary>
    Public Shared Sub RequestFilterVCard(ByVal key As String, Optional ByVal nickname As Boolean = False, Optional ByVal gender As Boolean = False,
                                         Optional ByVal groupname As Boolean = False, Optional ByVal mobilephone As Boolean = False,
                                         Optional ByVal email As Boolean = False, Optional ByVal photo As Boolean = False,
                                         Optional ByVal photokey As Boolean = False, Optional ByVal systemUsername As Boolean = False,
                                         Optional ByVal hostname As Boolean = False, Optional ByVal hostip As Boolean = False,
                                         Optional ByVal vid As String = "", Optional ByVal dest As String = "",
                                         Optional ByVal needClientInfo As Boolean = False, Optional ByVal title As Boolean = False,
                                         Optional ByVal pluginID As String = "")
        Try
            Dim uid As Long = UserID(key)
            ' The duplicate check applies only to photo requests without nickname. The current
            ' user is removed from the helper first, so the own photo is always fetched again.
            ' Every other user is requested at most once while it stays in the helper.
            If photo AndAlso Not nickname Then
                If uid = ExClient.Client.UserId Then
                    VCardUsersHelper.RemoveUser(uid)
                End If
                If VCardUsersHelper.CheckUserExists(uid) Then Exit Sub
                VCardUsersHelper.AddUser(uid)
            End If
            Dim viq As New OM.Packet.protocol.iq.VcardIq()
            If Not String.IsNullOrEmpty(vid) Then viq.Id = vid
            viq.Type = IqType.get
            viq.To = New OM.Packet.Jid(key)
            If Not String.IsNullOrEmpty(dest) Then viq.SetAttribute("dest", dest)
            Dim filter As New OM.Packet.protocol.Element()
            filter.TagName = "filter"
            filter.Namespace = "vcard-temp-filter"
            Dim el As OM.Packet.protocol.Element
            If nickname Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "NICKNAME"
                filter.AddChild(el)
            End If
            If gender Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "GENDER"
                filter.AddChild(el)
            End If
            If groupname Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "GROUPNAME"
                filter.AddChild(el)
            End If
            If mobilephone Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "MOBILE_PHONE"
                filter.AddChild(el)
            End If
            If email Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "EMAIL"
                filter.AddChild(el)
            End If
            If title Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "TITLE"
                filter.AddChild(el)
            End If
            If systemUsername Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "USERNAME"
                filter.AddChild(el)
            End If
            If hostname Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "HOSTNAME"
                filter.AddChild(el)
            End If
            If hostip Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "HOSTIP"
                filter.AddChild(el)
            End If
            If photo Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "PHOTO"
                filter.AddChild(el)
            End If
            If photokey Then
                el = New OM.Packet.protocol.Element()
                el.TagName = "PHOTOKEY"
                filter.AddChild(el)
            End If
            viq.Vcard.AddChild(filter)
            ' clientinfo is always set, with the Boolean converted through Func.CBit.
            viq.SetAttribute("clientinfo", Func.CBit(needClientInfo))
            If Not String.IsNullOrEmpty(pluginID) Then viq.SetAttribute("pluginid2", pluginID)
            ExClient.Client.Send(viq)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the current user's in-memory record with the Windows user name, machine name and
    ''' LOCAL_IP_ADDRESS. If the user is missing, nothing changes, and errors are swallowed without
    ''' logging.
    ''' </summary>
    Public Shared Sub SendUserProfile()
        Try
            Dim u As LUser = UserCollection.GetUser(ExClient.Client.UserId)
            If u IsNot Nothing Then
                u.SystemUserName = Environment.UserName
                u.HostName = Environment.MachineName
                u.HostIP = LOCAL_IP_ADDRESS
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub ThreadSendUserAndSystemInformation()
        Try
            ThreadPool.QueueUserWorkItem(Sub()
                                             SendUserAndSystemInformation()
                                         End Sub)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a vCard set IQ with no To, carrying the display name, role and the details read from
    ''' UserAndSystemInfo. HOSTNAME takes UserDomainname. Any exception is swallowed without
    ''' logging.
    ''' </summary>
    Public Shared Sub SendUserAndSystemInformation()
        Try
            Dim viq As New OM.Packet.protocol.iq.VcardIq()
            Dim el As OM.Packet.protocol.Element
            Dim info As UserAndSystemInfoDetail = UserAndSystemInfo.Read()
            viq.Type = IqType.[set]
            el = New OM.Packet.protocol.Element("NICKNAME")
            el.Value = ExClient.Client.Displayname
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("USERNAME")
            el.Value = info.Username
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("HOSTNAME")
            el.Value = info.UserDomainname
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("OS")
            el.Value = info.OS
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("RAM")
            el.Value = info.RAM
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("PROCESSOR")
            el.Value = info.Processor
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("OSBIT")
            el.Value = info.OSBit
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("ROLE")
            el.Value = ExClient.Client.Role
            viq.Vcard.AddChild(el)
            el = New OM.Packet.protocol.Element("VERSION")
            el.Value = info.Version
            viq.Vcard.AddChild(el)
            ExClient.Client.Send(viq)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds command 74 (mt 5) asking for read-state updates. For types S, R and A the passed
    ''' array is replaced by IDs from OMLOGDB, while any other type uses the caller's array as
    ''' given.
    ''' </summary>
    Public Shared Sub RequestReadMessages(ByVal type As String, ByVal aLastMessageID As String(), Optional ByVal ackUserID As Long = 0)
        Try
            Dim lastDate As String
            Dim m As Message
            Select Case type
                Case "S", "R"
                    aLastMessageID = OMLOGDB.GetLastReadMessageID(type)
                Case "A"
                    aLastMessageID = OMLOGDB.GetAcknowledgementLastReadMessageID(ackUserID)
            End Select
            ' With nothing to report, only the updated date is stored and nothing is sent.
            If aLastMessageID Is Nothing OrElse aLastMessageID.Count = 0 Then
                SaveMessageUpdatedDate()
                Exit Sub
            End If
            lastDate = OMDB.GetSettingsValue("ReadMessageUpdatedDate", "", False)
            m = New Message()
            m.Type = MessageType.system
            m.From = ExClient.Client.MyJid
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 74)
            ' The first ID goes in mid, with "|userid" appended for acknowledgements. For example,
            ' IDs {"m9","m7"} and ackUserID 42 give mid "m9|42" and amid "m9,m7".
            m.SetAttribute("mid", aLastMessageID(0) & IIf(ackUserID > 0, String.Format("|{0}", ackUserID), ""))
            m.SetAttribute("amid", String.Join(",", aLastMessageID))
            m.SetAttribute("rmtype", type)
            If Not String.IsNullOrEmpty(lastDate) Then
                ' The stored date was saved as UTC by SaveMessageUpdatedDate. It is converted to
                ' local time before StringHelper formats it for dt, and dt is omitted when no date
                ' is stored.
                m.SetAttribute("dt", StringHelper.UTCFormatDate(OM.Common.Modcommon.ToDateTime(lastDate).ToLocalTime()))
            End If
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the current UTC time as ReadMessageUpdatedDate, which RequestReadMessages later
    ''' sends as dt. It is skipped when chat logs are not saved.
    ''' </summary>
    Public Shared Sub SaveMessageUpdatedDate()
        Try
            If Not CHATLOG_SAVE Then Exit Sub
            OMDB.SaveSettingstoDB("ReadMessageUpdatedDate", OM.OMDB.Common.ConvertFullDate(Now.ToUniversalTime()))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drops both cached ID collections by setting them to Nothing rather than emptying them.
    ''' </summary>
    Private Shared Sub ClearUnreadMessageIDs()
        UNREAD_MESSAGE_IDS = Nothing
        ACKNOWLEDGEMENT_MESSAGE_IDS = Nothing
    End Sub

    Private Shared Sub UpdateAcknowledgementMessages(ByVal m As Message)
        Try
            ProcessAcknowledgementMessage(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
