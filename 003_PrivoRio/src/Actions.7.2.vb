' Shared helpers on the partial Actions class that build and send protocol packets (vCard filter
' requests, user and system details, read-message queries), save settings rows, delete cached
' photo files, and pass incoming IQs on to the FileTransfer objects held in FileForms. Most
' methods wrap their work in Try/Catch and log through LogData, but a few swallow errors silently.
' The Thread* variants queue the matching save or send onto the thread pool. Photo requests can
' pass through several RequestVCardPhotoOnly overloads: the scheduling overload either hands the
' user ID to DownloadProfileHelper or registers an interval task that calls the String() overload.
' That overload calls the String overload, which ends in RequestFilterVCard.
Imports System.Threading
Imports OM.Common
Imports OM.File.Forms
Imports OM.File.Util
Imports OM.Client
Imports OM.UI.ChatRoom
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.provider
Imports OM.Packet.protocol.iq
Imports OM.File

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Acts only when the IQ carries pluginid. It builds a Message from the same sender, marked
    ''' filteruser=1 and also lastuser=1 when the IQ has lastuser, copies pluginid, and passes it to
    ''' MessageGrabber.OnElement rather than sending it through ExClient.Client.
    ''' </summary>
    Private Shared Sub SendResponseToFilterUserPlugin(ByVal iq As IQ)
        Try
            If iq.HasAttribute("pluginid") Then
                Dim pkt As New OM.Packet.protocol.client.Message
                pkt.From = iq.From
                pkt.SetAttribute("filteruser", 1)
                If iq.HasAttribute("lastuser") Then
                    pkt.SetAttribute("lastuser", 1)
                End If
                pkt.SetAttribute("pluginid", iq.GetAttribute("pluginid"))
                MessageGrabber.OnElement(pkt)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes email, phone and title as three settings rows to OMDB first, then pushes the same
    ''' list into the in-memory settings. If SaveSettings throws, the in-memory update is skipped
    ''' and the error is logged.
    ''' </summary>
    Public Shared Sub SaveCurrentUserInfo(ByVal u As LUser, ByVal title As String)
        Try

            Dim list As New List(Of OM.OMDB.DTO.Settings)
            list.Add(New OM.OMDB.DTO.Settings With {.Type = "email", .Value = u.Email})
            list.Add(New OM.OMDB.DTO.Settings With {.Type = "phone", .Value = u.Phone})
            list.Add(New OM.OMDB.DTO.Settings With {.Type = "UserTitle", .Value = title})
            OMDB.SaveSettings(list)
            OM.OMDB.OMRepository.UpdateSettingsInMemory(list)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a file-transfer notice to the recent tab, and does nothing when no chat tabs exist. The
    ''' message built here is only passed to the chat form for emoji conversion and is not sent.
    ''' </summary>
    Public Shared Sub UpdateFileInRecentTab(ByVal xArg As ExtendsChatArgs, ByVal toJid As OM.Packet.Jid, ByVal fileName As String, ByVal fromDisplayName As String, ByVal isGroupFile As Boolean)
        Try
            If Not ICHAT_TABS.IsTabExists() Then
                Exit Sub
            End If
            Dim xChat As ChatMaster = ICHAT_TABS.GetChatForm(xArg.Key)

            Dim xMsg = New OM.Packet.protocol.client.Message
            xMsg.Type = protocol.client.MessageType.chat
            xMsg.To = toJid
            xMsg.Body = ChangeLanguageForText("New File Transfer") & " :  " & fileName

            ' isVisible stays False when no chat form matches xArg.Key, so NewMessageExists
            ' becomes True and the entry counts as unread.
            Dim isVisible As Boolean
            If xChat IsNot Nothing Then
                xChat.ChangeEmojiMsgToCodeIntab(xArg, xMsg, True)
                isVisible = Actions.IsChatWindowActive(xChat, xArg)
            End If

            xArg.NewMessageExists = Not isVisible

            ' The grid text is "display name:  file name", so "Team" and "plan.pdf" give "Team:
            ' plan.pdf". The long run of positional flags must stay in the order
            ' ChangeRecentTabUserGrid expects.
            frmUsers.ChangeRecentTabUserGrid(xArg.Key, isVisible, String.Format("{0}:  {1}", fromDisplayName, fileName), isGroupFile, xArg.IsChatRoom, False, False, fromDisplayName, False, "", False, "", False, False, Nothing, "", False, True, False, False, False, False, False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Removes its own interval task first so it runs once. It then requests the central log and
    ''' afterwards triggers the RequestChatRoom task.
    ''' </summary>
    Private Shared Sub RequestViewLog()
        Try
            ToDoIntervalTask.RemoveTask("RequestViewLog")
            RequestCentralLog(ExClient.Client)
            ToDoTask.DoTask("RequestChatRoom")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a download already in FileForms has a SaveHash equal to the IQ's orghash.
    ''' A missing orghash is compared as an empty string. Any exception is swallowed, and the result
    ''' so far is returned, which is False unless a match was already found.
    ''' </summary>
    Private Shared Function CheckAlreadyFileInProgress(ByVal iq As IQ) As Boolean
        Dim isFound As Boolean = False
        Try
            Dim ohash As String = iq.GetAttribute("orghash")
            If ohash Is Nothing Then
                ohash = String.Empty
            End If

            Dim f As FileTransfer
            For Each k As String In FileForms.Keys
                f = FileForms.Item(k)
                If f.IsDownloadFile AndAlso f.SaveHash = ohash Then
                    isFound = True
                    Exit For
                End If
            Next

        Catch
        End Try
        Return isFound
    End Function


    Private Shared Sub DoTaskFileByteStream()
        Try
            ToDoTask.DoTask("BYTESTREAM")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Forwards the bytestream IQ to every FileTransfer whose SID equals the query's Sid, without
    ''' stopping at the first match. If the query is not a ByteStream, TryCast yields Nothing, and
    ''' the Sid access throws and is logged.
    ''' </summary>
    Private Shared Sub CheckFileByteStream(ByVal iq As IQ)
        Try
            Dim sid As String = TryCast(iq.Query, ByteStream).Sid
            Dim ft As FileTransfer
            For Each k In FileForms.Keys
                ft = FileForms.Item(k)
                If ft IsNot Nothing AndAlso ft.SID = sid Then
                    ft.OnIq(Nothing, iq)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub DeleteUserPhoto(ByVal photoKey As String)
        Try
            ' The guard keeps an empty key from reducing each Path.Combine to the bare folder
            ' path.
            If String.IsNullOrEmpty(photoKey) Then Exit Sub
            ' Removes the photo from all three profile locations; the large copy's path comes from
            ' GetProfileBigPath rather than a folder constant.
            DeleteFile(IO.Path.Combine(PROFILE_PATH, photoKey))
            DeleteFile(IO.Path.Combine(PROFILE_SMALL_PATH, photoKey))
            DeleteFile(GetProfileBigPath(photoKey))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors DeleteUserPhoto for chat-room photos, but all three paths, including the large one,
    ''' are combined directly from folder constants.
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


    ''' <summary>
    ''' The String() signature suits callbacks that pass argument arrays. Only the first element is
    ''' used, and an empty array throws and is logged.
    ''' </summary>
    Private Shared Sub ToDoTaskSingleArg(ByVal args As String())
        Try
            ToDoTask.DoTask(args(0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the conversation key for a message. With no sender it returns an empty string.
    ''' Otherwise it uses the sender's bare JID, or the full JID string when the bare part is empty,
    ''' replaced by the user's Key if that user is known.
    ''' </summary>
    Private Shared Function GetFromKey(ByVal msg As OM.Packet.protocol.client.Message) As String
        Dim fromKey As String = String.Empty

        Try
            If msg.From Is Nothing Then
                Return fromKey
            End If

            fromKey = msg.From.Bare
            Dim isJidKey As Boolean
            If String.IsNullOrEmpty(fromKey) Then
                fromKey = msg.From.ToString()
                isJidKey = True
            End If

            Dim fromUserID As Long = UserID(fromKey)
            Dim xUser As LUser = UserCollection.GetUser(fromUserID)

            ' The replacement applies only when the bare part was empty, so a normal bare JID is
            ' kept as is.
            If isJidKey AndAlso xUser IsNot Nothing Then
                fromKey = xUser.Key
            End If

            ' For a message from the current user, the key switches to the recipient, so a message
            ' to u2@host is keyed "u2@host". If To is Nothing, the sender key is returned
            ' unchanged.
            If fromUserID = ExClient.Client.UserId Then
                If msg.To Is Nothing Then
                    Return fromKey
                End If
                Dim toUserID As Long = UserID(msg.To)
                fromKey = msg.To.Bare.ToString()
                xUser = UserCollection.GetUser(toUserID)

                ' A recipient JID without a server part is mapped to the known user's Key instead
                ' of the bare string.
                If msg.To.Server Is Nothing AndAlso xUser IsNot Nothing Then
                    fromKey = xUser.Key
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return fromKey
    End Function

    ''' <summary>
    ''' Users and chat rooms share one path: both methods pass the message ID to
    ''' CustomGroupHelper.AddFavoriteGroup.
    ''' </summary>
    Public Shared Sub SaveFavouriteUsers(ByVal messageID As String)
        Try
            CustomGroupHelper.AddFavoriteGroup(messageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveFavouriteChatRooms(ByVal messageID As String)
        Try
            CustomGroupHelper.AddFavoriteGroup(messageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the save on the thread pool so the database write does not block the caller. Errors
    ''' inside the worker are caught by SaveFavUsersTab's own Try.
    ''' </summary>
    Public Shared Sub ThreadSaveFavUsersTab()
        Try
            ThreadPool.QueueUserWorkItem(Sub() SaveFavUsersTab())

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Same pattern as ThreadSaveFavUsersTab, for the recent-tab flag.
    ''' </summary>
    Public Shared Sub ThreadSaveRecentUsersTab()
        Try
            ThreadPool.QueueUserWorkItem(Sub() SaveRecentUsersTab())

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub SaveFavUsersTab()
        Try
            Dim list As New List(Of OM.OMDB.DTO.Settings)
            ' ALL_USERS_TAB_SELECTED is read when this runs, so a queued save stores the value
            ' current when the worker executes, not when it was queued.
            list.Add(New OM.OMDB.DTO.Settings With {.Type = "AllUsersTab", .Value = ALL_USERS_TAB_SELECTED})
            OMDB.SaveSettings(list)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SaveRecentUsersTab()
        Try
            Dim list As New List(Of OM.OMDB.DTO.Settings)
            ' Like SaveFavUsersTab, this stores RECENT_TAB_SELECTED as read when the worker runs,
            ' under the RecentTab setting.
            list.Add(New OM.OMDB.DTO.Settings With {.Type = "RecentTab", .Value = RECENT_TAB_SELECTED})
            OMDB.SaveSettings(list)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub RequestVCard(ByVal xClient As XMPPClient, ByVal key As String)
        ' Ignores xClient and asks only for PHOTO and PHOTOKEY, with clientinfo 0. Because photo
        ' is set without nickname, repeat requests for the same user are filtered by
        ' VCardUsersHelper.
        RequestFilterVCard(key, False, False, False, False, False, True, True, False, False, False, "", "", False, False)
    End Sub


    ''' <summary>
    ''' Does nothing without profile write permission. Newer servers get the numeric user ID queued
    ''' in DownloadProfileHelper. Otherwise an interval task keyed "PHOTO_" plus the key calls the
    ''' String() overload with uKey after the interval.
    ''' </summary>
    Public Shared Sub RequestVCardPhotoOnly(ByVal uKey As String, ByVal interval As Short)
        Try
            If Not HAVE_USER_PROFILE_WRITE_PERMISSION Then
                Exit Sub
            End If
            If Is_Above_1_8_1_Server() Then
                DownloadProfileHelper.AddUser(UserID(uKey), interval)
            Else
                ToDoIntervalTask.Add("PHOTO_" & uKey, AddressOf RequestVCardPhotoOnly, interval, New String() {uKey})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub RequestVCardPhotoOnly(ByVal args As String())
        Try
            RequestVCardPhotoOnly(args(0))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Because nickname is True here, RequestFilterVCard skips its VCardUsersHelper duplicate
    ''' check, so every call sends a request.
    ''' </summary>
    Public Shared Sub RequestVCardPhotoOnly(ByVal key As String)
        Try
            ' Requests every profile field, the photo and the photo key. Client info is requested
            ' too.
            RequestFilterVCard(key, True, True, True, True, True, True, True, True, True, True, "", "", False, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a vCard get IQ whose vcard-temp-filter child lists only the requested fields.
    ''' Children are always added in the fixed order NICKNAME, GENDER, GROUPNAME, MOBILE_PHONE,
    ''' EMAIL, TITLE, USERNAME, HOSTNAME, HOSTIP, PHOTO, PHOTOKEY, whatever the parameter order.
    ''' </summary>
    Public Shared Sub RequestFilterVCard(ByVal key As String, Optional ByVal nickname As Boolean = False,
                                         Optional ByVal gender As Boolean = False, Optional ByVal groupname As Boolean = False,
                                         Optional ByVal mobilephone As Boolean = False, Optional ByVal email As Boolean = False,
                                         Optional ByVal photo As Boolean = False, Optional ByVal photokey As Boolean = False,
                                         Optional ByVal systemUsername As Boolean = False, Optional ByVal hostname As Boolean = False,
                                         Optional ByVal hostip As Boolean = False,
                                         Optional vid As String = "", Optional ByVal dest As String = "", Optional ByVal needClientInfo As Boolean = False,
                                         Optional ByVal title As Boolean = False, Optional ByVal pluginID As String = "")
        Try
            Dim vcardUserID As Long = UserID(key)
            ' Photo-only requests are deduplicated: the first request records the user and later
            ' ones return early. The current user is removed first, so their own photo is always
            ' requested again.
            If photo AndAlso Not nickname Then
                If vcardUserID = ExClient.Client.UserId Then
                    VCardUsersHelper.RemoveUser(vcardUserID)
                End If

                If VCardUsersHelper.CheckUserExists(vcardUserID) Then
                    Exit Sub
                Else
                    VCardUsersHelper.AddUser(vcardUserID)
                End If
            End If

            Dim v As New OM.Packet.protocol.iq.VcardIq

            ' A caller-supplied vid lets the reply be matched by Id; otherwise the VcardIq keeps
            ' its default Id.
            If Not String.IsNullOrEmpty(vid) Then
                v.Id = vid
            End If

            v.Type = IqType.get
            v.To = New OM.Packet.Jid(key)
            If Not String.IsNullOrEmpty(dest) Then
                v.SetAttribute("dest", dest)
            End If

            Dim Filter As New OM.Packet.protocol.Element With {.TagName = "filter", .Namespace = "vcard-temp-filter"}
            Dim e As OM.Packet.protocol.Element
            If nickname Then
                e = New OM.Packet.protocol.Element With {.TagName = "NICKNAME"}
                Filter.AddChild(e)
            End If
            If gender Then
                e = New OM.Packet.protocol.Element With {.TagName = "GENDER"}
                Filter.AddChild(e)
            End If
            If groupname Then
                e = New OM.Packet.protocol.Element With {.TagName = "GROUPNAME"}
                Filter.AddChild(e)
            End If
            If mobilephone Then
                e = New OM.Packet.protocol.Element With {.TagName = "MOBILE_PHONE"}
                Filter.AddChild(e)
            End If
            If email Then
                e = New OM.Packet.protocol.Element With {.TagName = "EMAIL"}
                Filter.AddChild(e)
            End If

            If title Then
                e = New OM.Packet.protocol.Element With {.TagName = "TITLE"}
                Filter.AddChild(e)
            End If

            If systemUsername Then
                e = New OM.Packet.protocol.Element With {.TagName = "USERNAME"}
                Filter.AddChild(e)
            End If
            If hostname Then
                e = New OM.Packet.protocol.Element With {.TagName = "HOSTNAME"}
                Filter.AddChild(e)
            End If
            If hostip Then
                e = New OM.Packet.protocol.Element With {.TagName = "HOSTIP"}
                Filter.AddChild(e)
            End If
            If photo Then
                e = New OM.Packet.protocol.Element With {.TagName = "PHOTO"}
                Filter.AddChild(e)
            End If
            If photokey Then
                e = New OM.Packet.protocol.Element With {.TagName = "PHOTOKEY"}
                Filter.AddChild(e)
            End If

            v.Vcard.AddChild(Filter)
            ' clientinfo is always set, to CBit(False) when client info is not wanted, so the
            ' attribute is never absent.
            v.SetAttribute("clientinfo", CBit(needClientInfo))

            If Not String.IsNullOrEmpty(pluginID) Then
                ' The plugin ID travels as the pluginid2 attribute, not pluginid.
                v.SetAttribute("pluginid2", pluginID)
            End If


            ExClient.Client.Send(v)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only updates the current user's in-memory LUser with the OS user name, machine name and
    ''' LOCAL_IP_ADDRESS, and sends nothing itself. Errors are ignored without logging.
    ''' </summary>
    Public Shared Sub SendUserProfile()
        Try
            Dim xUser As LUser = UserCollection.GetUser(ExClient.Client.UserId)
            If xUser IsNot Nothing Then
                xUser.SystemUserName = Environment.UserName
                xUser.HostName = Environment.MachineName
                xUser.HostIP = LOCAL_IP_ADDRESS
            End If
        Catch
        End Try
    End Sub

    Public Shared Sub ThreadSendUserAndSystemInformation()
        Try
            ThreadPool.QueueUserWorkItem(Sub() SendUserAndSystemInformation())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a result-type VcardIq listing nickname, user name, host, OS, RAM, processor, OS
    ''' bitness, role and version. HOSTNAME carries UserDomainname from UserAndSystemInfo. Any
    ''' failure is swallowed without logging.
    ''' </summary>
    Public Shared Sub SendUserAndSystemInformation()
        Try
            Dim v As New OM.Packet.protocol.iq.VcardIq
            Dim userinfo As UserAndSystemInfoDetail = UserAndSystemInfo.Read()
            Dim e As OM.Packet.protocol.Element
            v.Type = OM.Packet.protocol.client.IqType.result
            e = New Element("NICKNAME")
            e.Value = ExClient.Client.Displayname
            v.Vcard.AddChild(e)
            e = New Element("USERNAME")
            e.Value = userinfo.Username
            v.Vcard.AddChild(e)
            e = New Element("HOSTNAME")
            e.Value = userinfo.UserDomainname
            v.Vcard.AddChild(e)
            e = New Element("OS")
            e.Value = userinfo.OS
            v.Vcard.AddChild(e)
            e = New Element("RAM")
            e.Value = userinfo.RAM
            v.Vcard.AddChild(e)
            e = New Element("PROCESSOR")
            e.Value = userinfo.Processor
            v.Vcard.AddChild(e)
            e = New Element("OSBIT")
            e.Value = userinfo.OSBit
            v.Vcard.AddChild(e)
            e = New Element("ROLE")
            e.Value = ExClient.Client.Role
            v.Vcard.AddChild(e)

            e = New Element("VERSION")
            e.Value = userinfo.Version
            v.Vcard.AddChild(e)

            ExClient.Client.Send(v)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' For type "S" or "R", the passed IDs are replaced by the last-read IDs from OMLOGDB. For "A",
    ''' they are replaced by the acknowledgement IDs for ackUserID. Any other type keeps the
    ''' caller's array.
    ''' </summary>
    Public Shared Sub RequestReadMessages(ByVal type As String, ByVal aLastMessageID() As String, Optional ByVal ackUserID As Long = 0)
        Try

            Select Case type
                Case "S", "R"
                    aLastMessageID = OMLOGDB.GetLastReadMessageID(type)
                Case "A"
                    aLastMessageID = OMLOGDB.GetAcknowledgementLastReadMessageID(ackUserID)
            End Select
            ' With no IDs to report, only the update time is recorded and no packet is sent.
            If aLastMessageID Is Nothing OrElse aLastMessageID.Count = 0 Then
                SaveMessageUpdatedDate()
                Exit Sub
            End If

            Dim updatedDate As String = OMDB.GetSettingsValue("ReadMessageUpdatedDate", "", False)
            Dim p As New OM.Packet.protocol.client.Message
            p.Type = OM.Packet.protocol.client.MessageType.normal
            p.From = ExClient.Client.MyJid
            p.SetAttribute("mt", 5)
            p.SetAttribute("cmd", 74)
            ' mid is the first ID, with "|ackUserID" appended when ackUserID is above zero, and
            ' amid joins all IDs. So {"m9","m7"} with ackUserID 42 gives mid "m9|42" and amid
            ' "m9,m7".
            p.SetAttribute("mid", aLastMessageID(0) & IIf(ackUserID > 0, $"|{ackUserID}", ""))

            p.SetAttribute("amid", String.Join(",", aLastMessageID))

            p.SetAttribute("rmtype", type)

            ' dt is sent only when an earlier ReadMessageUpdatedDate exists. The stored UTC value
            ' is converted to local time before UTCFormatDate formats it.
            If String.IsNullOrEmpty(updatedDate) = False Then
                p.SetAttribute("dt", StringHelper.UTCFormatDate(OM.Common.ToDateTime(updatedDate).ToLocalTime))
            End If
            ExClient.Client.Send(p)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Records the current UTC time as ReadMessageUpdatedDate, but only when chat-log saving is on.
    ''' Otherwise the old value stays, and later requests keep sending it as dt.
    ''' </summary>
    Public Shared Sub SaveMessageUpdatedDate()
        Try
            If Not CHATLOG_SAVE Then Exit Sub
            OMDB.SaveSettingstoDB("ReadMessageUpdatedDate", OM.OMDB.Common.ConvertFullDate(Now.ToUniversalTime))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets both shared ID caches to Nothing rather than emptying them, so later readers must
    ''' handle Nothing.
    ''' </summary>
    Private Shared Sub ClearUnreadMessageIDs()
        UNREAD_MESSAGE_IDS = Nothing
        ACKNOWLEDGEMENT_MESSAGE_IDS = Nothing
    End Sub

    ''' <summary>
    ''' Wraps ProcessAcknowledgementMessage so its exceptions are logged instead of reaching the
    ''' caller.
    ''' </summary>
    Private Shared Sub UpdateAcknowledgementMessages(ByVal m As OM.Packet.protocol.client.Message)
        Try
            ProcessAcknowledgementMessage(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
