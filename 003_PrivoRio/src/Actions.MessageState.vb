' Keeps message state in step with the server and the local databases: pin-message sync,
' acknowledgement, unread and delivery flags, offline message storage, first-run defaults and the
' Windows startup entry. Pin sync is a round trip: RequestPinMessage sends the stored sync date,
' UpdatePinMessageFromServer saves and shows the pins it gets back, then SaveSyncDateForPinMessage
' stores the new date that the next request will send. The flag updaters write to the log table
' for today's date unless given a table name, and the acknowledgement ones also queue IDs offline
' while the client is not authenticated. Each public method catches and logs its own exceptions,
' so callers never see a failure.
Imports System.IO
Imports Newtonsoft.Json
Imports OM.Common
Imports OM.OMDB
Imports OM.OMDB.ENTITIES
Imports OM.OMDB.DTO
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports PrivoRio.My

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Sends a GET request for pin messages changed since the saved sync date; the reply is handled
    ''' by UpdatePinMessageFromServer.
    ''' </summary>
    Public Shared Sub RequestPinMessage()
        Try
            Dim syncDate As String = Modcommon.OMDB.GetSettingsValue("PinMessageSyncDate", "", False)
            ' A missing setting becomes an empty string, so the syncdate attribute is still sent.
            If syncDate Is Nothing Then syncDate = String.Empty
            Dim msg As New Message
            msg.Id = OM.Common.Func.GetUniqueAlphaNumericID
            msg.Type = OM.Packet.protocol.client.MessageType.Headline
            msg.From = ExClient.Client.MyJid
            msg.SetAttribute("mt", MessageType.JSON)
            msg.SetAttribute("cmd", JSONMessageType.PinMessage)
            ' The session ID lets SaveSyncDateForPinMessage tell a reply to this session from a
            ' message meant for another session of the same user.
            msg.SetAttribute("sessionid", ExClient.Client.SessionID)
            msg.SetAttribute("mode", "GET")
            msg.SetAttribute("syncdate", syncDate)
            ' A send failure is only logged; there is no retry, and the saved sync date stays as
            ' it was.
            ExClient.Client.Send(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With checkDevice on, a message that carries a different session ID is not trusted for the
    ''' date. The client re-requests with its own saved date, so it fetches the changes itself.
    ''' Example: saved date D1, another session's message says D2, so a GET with D1 goes out and the
    ''' date is stored only from the reply that carries this session's ID.
    ''' </summary>
    Public Shared Sub SaveSyncDateForPinMessage(m As Message, Optional checkDevice As Boolean = True)
        Try
            If checkDevice AndAlso m.HasAttribute("sessionid") AndAlso m.GetAttribute("sessionid") <> ExClient.Client.SessionID Then
                RequestPinMessage()
                Exit Sub
            End If
            Dim syncDate As String = m.GetAttribute("syncdate")
            ' An empty or absent syncdate keeps the previously saved date.
            If String.IsNullOrEmpty(syncDate) Then Exit Sub
            ' When syncdate2 matches syncdate, the stored setting is not rewritten.
            If m.HasAttribute("syncdate2") AndAlso m.GetAttribute("syncdate2") = syncDate Then Exit Sub
            ' This stored value is what the next RequestPinMessage reads and sends.
            Modcommon.OMDB.SaveSettingstoDB("PinMessageSyncDate", syncDate)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles two body shapes. When mode is "Add", the body is one pin for the sender. Otherwise
    ''' the body is a JSON array whose items each hold a second JSON string in Message.
    ''' </summary>
    Public Shared Sub UpdatePinMessageFromServer(msg As Message)
        Try
            If msg.HasAttribute("mode") AndAlso msg.GetAttribute("mode") = "Add" Then
                ' The sender's user ID is derived from the From address, and the pin is stored
                ' before any display so that a display failure does not lose it.
                Modcommon.OMDB.UpdatePinMessage(Modcommon.UserID(msg.From), msg.Body)
                Dim user As LUser = UserCollection.GetUser(Modcommon.UserID(msg.From))
                ' Only a chat that is already open is refreshed; users with no open chat form just
                ' get the database row.
                If user IsNot Nothing AndAlso Modcommon.ICHAT_TABS.IsChatFormExsits(user.Key) Then
                    Dim ExtendsArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(My.Forms.ChatMaster, user.Key)
                    Modcommon.ICHAT_TABS.GetChatForm(user.Key).DisplayPinMessage(ExtendsArg, msg.Body, True)
                End If
            Else
                ' An empty body skips the list update, but the sync date is still recorded below.
                If Not String.IsNullOrEmpty(msg.Body) Then
                    Dim lstPinMessage As List(Of PinMessageOuter) = JsonConvert.DeserializeObject(Of List(Of PinMessageOuter))(msg.Body)
                    Dim lstSavePinMessage As New List(Of PinMessageDetails)
                    For Each item As PinMessageOuter In lstPinMessage
                        ' Each item's Message is parsed a second time; an inner value that parses
                        ' to Nothing is skipped and neither shown nor saved.
                        Dim obj As PinMessageDetails = JsonConvert.DeserializeObject(Of PinMessageDetails)(item.Message)
                        If obj Is Nothing Then
                            Continue For
                        End If
                        ' Puts the raw inner JSON string back on the details object, so the
                        ' database and the chat form receive the original text.
                        obj.Message = item.Message
                        Dim user As LUser = UserCollection.GetUser(obj.UserID)
                        If user IsNot Nothing AndAlso Modcommon.ICHAT_TABS.IsChatFormExsits(user.Key) Then
                            Dim ExtendsArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(My.Forms.ChatMaster, user.Key)
                            Modcommon.ICHAT_TABS.GetChatForm(user.Key).DisplayPinMessage(ExtendsArg, obj.Message, True)
                        End If
                        lstSavePinMessage.Add(obj)
                    Next
                    ' The batch is saved once, after the loop. If any item throws, the catch skips
                    ' this save and the sync date, so the next request asks again from the old
                    ' date.
                    Modcommon.OMDB.UpdatePinMessageList(lstSavePinMessage)
                End If
                ' The date is recorded only in the list branch; an "Add" push leaves it unchanged.
                SaveSyncDateForPinMessage(msg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Update Acknowledgement Flag For Unsend Message"
    ''' <summary>
    ''' Writes unread and acknowledged state to the log table, where isAcknowledge only reaches the
    ''' offline queue. While signed out, the ID is queued for a later send, but only for a positive
    ''' user ID.
    ''' </summary>
    Public Shared Sub UpdateAcknowledgementMessage(toUserID As Long, messageID As String, Optional tableName As String = "", Optional isAcknowledge As Boolean = False, Optional isAcknowledged As Boolean = False, Optional needToSaveOfflineDB As Boolean = True, Optional isUnread As Boolean = True)
        Try
            ' Defaulting to today's table means a message logged on an earlier date needs its
            ' tableName passed in, or the update targets the wrong table.
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateAcknowledgementMessage(tableName, toUserID, messageID, isUnread, isAcknowledged)
            If needToSaveOfflineDB AndAlso Not ExClient.Client.Authenticated AndAlso toUserID > 0 Then
                MessageAcknowledgement.SaveOfflineMessageIDs(toUserID, messageID, tableName, isAcknowledge, isAcknowledged, "", False, "")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group counterpart: the log update takes only the unread flag, while the offline entry uses
    ''' user ID 0 with the group key and chat-room flag to mark it as a group message.
    ''' </summary>
    Public Shared Sub UpdateGroupChatAcknowledgementMessage(groupKey As String, messageID As String, Optional tableName As String = "", Optional isAcknowledge As Boolean = False,
                                                            Optional isAcknowledged As Boolean = False, Optional needToSaveOfflineDB As Boolean = True, Optional isUnread As Boolean = True, Optional isChatRoom As Boolean = False)
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateGroupChatAcknowledgementMessage(tableName, groupKey, messageID, isUnread)
            If needToSaveOfflineDB AndAlso Not ExClient.Client.Authenticated Then MessageAcknowledgement.SaveOfflineMessageIDs(0, messageID, tableName, isAcknowledge, isAcknowledged, groupKey, isChatRoom, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the unread flag for several message IDs in one group at once; the default isUnread
    ''' of False marks them read.
    ''' </summary>
    Public Shared Sub UpdateGroupUnreadMessage(key As String, messageIDs As String(), Optional tableName As String = "", Optional isUnread As Boolean = False)
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateGroupChatUnreadMessages(tableName, key, messageIDs, isUnread)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records displayName as a user who acknowledged the group message.
    ''' </summary>
    Public Shared Sub UpdateGroupAcknowledgedUsers(key As String, messageID As String, displayName As String, Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateGroupChatAcknowledgedUsers(tableName, key, messageID, displayName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records displayName as the acknowledging user on a one-to-one message.
    ''' </summary>
    Public Shared Sub UpdateSingleChatAcknowledgedUser(userID As Long, messageID As String, displayName As String, Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateSingleChatAcknowledgedUser(tableName, userID, messageID, displayName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The default isUnread of False marks the message as read.
    ''' </summary>
    Public Shared Sub UpdateUnreadMessage(toUserID As Long, messageID As String, Optional tableName As String = "", Optional isUnread As Boolean = False)
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateUnreadMessage(tableName, toUserID, messageID, isUnread)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The delivered flag is always set to True; this method cannot clear it.
    ''' </summary>
    Public Shared Sub UpdateDeliveredMessage(toUserID As Long, messageID As String, Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateDeliveredMessage(tableName, toUserID, messageID, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the server-delivered flag to True, a separate flag from the recipient-delivered one
    ''' above.
    ''' </summary>
    Public Shared Sub UpdateServerDeliveredMessage(toUserID As Long, messageID As String, Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = Modcommon.OMLOGDB.CTableName(Now)
            Modcommon.OMLOGDB.UpdateServerDeliveredMessage(tableName, toUserID, messageID, True)
        Catch Ex As Exception
            Func.LogData(Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores one message in the offline table. Most parameters pass through unchanged; ToID lands
    ''' in UserID, and autoclose and filesize are converted to nullable values by the two helpers
    ''' below.
    ''' </summary>
    Public Shared Sub SaveOfflineMessage(createdTime As DateTime, FromID As Long, ToID As Long, ToName As String, FromName As String, messageId As String, Message As String, _
                              Optional format As String = "", Optional subject As String = "", Optional priority As String = "", Optional readusers As String = "", Optional isunread As Boolean = False, _
                              Optional isannouncement As Boolean = False, Optional ismail As Boolean = False, Optional isfile As Boolean = False, Optional filesattached As String = "",
                              Optional filename As String = "", Optional filepath As String = "", Optional filesize As String = "", Optional filemode As String = "", Optional pluginid As Long = 0, _
                              Optional autoclose As String = "", Optional mtype As Boolean = True, Optional ccusers As String = "", _
                              Optional plugin As String = "", Optional serverkey As String = "", Optional ischatroom As Boolean = False, Optional sid As String = "", Optional isEdit As Boolean = False, _
                              Optional isRetryFile As Boolean = False, Optional replyId As String = "", Optional isAcknowledgement As Boolean = False, Optional isHtml As Boolean = False, Optional isReactedMessage As Boolean = False, Optional actionType As String = "")
        Try
            ' The whole row is built in one object initialiser, so a failing conversion would
            ' abort the add and only be logged.
            Modcommon.OMLOGDB.AddOfflineMsg(New DTO.OfflineMessage With {.CreatedTime = createdTime, .FromID = FromID, .UserID = ToID, .PluginID = pluginid, .FromName = FromName, .ToName = ToName, .CCusers = ccusers, .Message = Message, .Format = format, .MessageID = messageId, _
                                                          .Subject = subject, .MType = mtype, .Priority = priority, .ReadUsers = readusers, .IsUnread = isunread, .IsMail = ismail, .IsFile = isfile, .IsAnnouncement = isannouncement, .FilesAttached = filesattached, _
                                                          .AutoClose = OfflineFlag(autoclose), .FileName = filename, .FilePath = filepath, .FileSize = OfflineFileSize(filesize), .Serverkey = serverkey, .IsChatRoom = ischatroom, .Plugin = plugin,
                                                          .FileMode = filemode, .SID = sid, .IsEdit = isEdit, .IsRetryFile = isRetryFile, .ReplyMessageID = replyId, .IsAcknowledgement = isAcknowledgement, .IsHtml = isHtml, .IsReactMessage = isReactedMessage, .ActionType = actionType})
        Catch Ex As Exception
            Func.LogData(Ex)
        End Try
    End Sub

    ''' <summary>The offline table keeps the close attribute ("1"/"true" or empty) as a flag.</summary>
    Private Shared Function OfflineFlag(value As String) As Boolean?
        If String.IsNullOrEmpty(value) Then Return Nothing
        ' Examples: "1" or "TRUE" gives True, "0" or "yes" gives False, and an empty value stays
        ' Nothing, meaning not set.
        Return value = "1" OrElse value.Equals("true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The file size as the offline table keeps it (bytes), nothing when not a number.</summary>
    Private Shared Function OfflineFileSize(value As String) As Long?
        Dim n As Long
        ' Examples: "2048" gives 2048, while an empty, missing or non-numeric value such as "2 KB"
        ' gives Nothing.
        If Long.TryParse(value, n) Then Return n
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the stored text of an offline message found by user and message ID, passing False
    ''' and an empty string as fixed final arguments.
    ''' </summary>
    Public Shared Sub EditOfflineLog(userID As Long, messageId As String, message As String, Optional isReactedMessage As Boolean = False)
        Try
            Modcommon.OMLOGDB.UpdateOfflineMessage(userID, messageId, message, False, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions here are logged. A failure before SetDefaultAttributes leaves
    ''' no defaults saved, though the debug flag, font and startup entry may already be set.
    ''' </summary>
    Private Shared Sub LoadDefaultAttributes()
        ' Resets the two globals, then reads the config. The debug flag and font come from the
        ' config on every run, but the remaining defaults apply only when the settings table is
        ' empty, i.e. on a new user's first run.
        Try
            ' Reset first so values from an earlier load do not survive when the config omits
            ' them.
            AM_NEW_USER = False
            ARABIC_FONT_FAMILY = Nothing
            Dim config As ConfigOpt = ConfigHelper.ReadAll()
            Dim SettingsCount As Short = Modcommon.OMDB.GetSettingsCount()
            If SettingsCount = 0 Then
                AM_NEW_USER = True
            End If
            ' Without a config file, only the new-user flag is set.
            If config Is Nothing Then Exit Sub
            If Not String.IsNullOrEmpty(config.IsDebug) Then ExClient.Client.IsDebug = Func.CBoolean(config.IsDebug)
            If Not String.IsNullOrEmpty(config.ArabicFontFamily) Then ARABIC_FONT_FAMILY = config.ArabicFontFamily
            ' Existing users keep their saved settings; the config never overwrites them.
            If SettingsCount > 0 Then Exit Sub
            Dim r As New DefaultAttributes
            ' The base values come from UserSettings, and each config entry that is present
            ' overrides one field.
            r = UserSettings.GetDefaultAttributes()
            ' The config names what is shown, so its value is inverted: ProfilePicture "true" sets
            ' HidePhoto to False.
            If Not String.IsNullOrEmpty(config.ProfilePicture) Then r.HidePhoto = Not Func.CBoolean(config.ProfilePicture)
            If Not String.IsNullOrEmpty(config.FavoritesTab) Then r.FavouriteUsers = Func.CBoolean(config.FavoritesTab)
            If Not String.IsNullOrEmpty(config.RecentTab) Then r.RecentUsers = Func.CBoolean(config.RecentTab)
            If Not String.IsNullOrEmpty(config.WindowView) Then r.WindowView = config.WindowView
            If Not String.IsNullOrEmpty(config.ChatView) Then r.CompactView = ConfigHelper.ConvertChatViewToDisplay(config.ChatView)
            If Not String.IsNullOrEmpty(config.StatusNotification) Then r.StatusPopup = Func.CBoolean(config.StatusNotification)
            If Not String.IsNullOrEmpty(config.OfflineUsersGroup) Then r.OfflineUser = Func.CBoolean(config.OfflineUsersGroup)
            If Not String.IsNullOrEmpty(config.SignOutAll) Then r.SignOut = Func.CBoolean(config.SignOutAll)
            If Not String.IsNullOrEmpty(config.MinimizeIdle) Then r.ChatIdle = Func.CBoolean(config.MinimizeIdle)
            If Not String.IsNullOrEmpty(config.IncludeOfflineUsersGroup) Then r.AddOffline = Func.CBoolean(config.IncludeOfflineUsersGroup)
            If Not String.IsNullOrEmpty(config.AutoSwitchNewTab) Then r.AutoSwitchNewTab = Func.CBoolean(config.AutoSwitchNewTab)
            If Not String.IsNullOrEmpty(config.AutoFileDownload) Then r.AutoFileDownload = Func.CBoolean(config.AutoFileDownload)
            If Not String.IsNullOrEmpty(config.MsgNotifyBottom) Then
                r.MsgNotifyBottom = Func.CBoolean(config.MsgNotifyBottom)
                If r.MsgNotifyBottom Then
                    r.Bottom = True
                End If
            End If
            If Not String.IsNullOrEmpty(config.HistoryDefault) Then r.ChatHistory = ConfigHelper.ConvertChatHistoryToDisplay(config.HistoryDefault)
            If Not String.IsNullOrEmpty(config.NewChatPopup) Then r.Popup = ConfigHelper.ConvertChatPopupToDisplay(config.NewChatPopup)
            If Not String.IsNullOrEmpty(config.NewMessagePopup) Then r.Bottom = Func.CBoolean(config.NewMessagePopup)
            If Not String.IsNullOrEmpty(config.RDColor) Then r.colormode = CInt(ConfigHelper.ConvertRDColorToDisplay(config.RDColor))
            If Not String.IsNullOrEmpty(config.RDInterval) Then
                Dim val As Short
                ' A failed parse leaves 0, so text, zero, negative numbers or values beyond the
                ' Short range keep the default. Example: "5" sets 5, while "abc" changes nothing.
                Short.TryParse(config.RDInterval, val)
                If val > 0 Then r.updateinterval = val
            End If
            If Not String.IsNullOrEmpty(config.RDShareCursor) Then r.sharecursor = Func.CBoolean(config.RDShareCursor)
            If Not String.IsNullOrEmpty(config.RDAllowControl) Then r.controldesktop = Func.CBoolean(config.RDAllowControl)
            If Not String.IsNullOrEmpty(config.SoundLogin) Then r.IsLoginSound = Func.CBoolean(config.SoundLogin)
            If Not String.IsNullOrEmpty(config.SoundLogout) Then r.IsLogoutSound = Func.CBoolean(config.SoundLogout)
            If Not String.IsNullOrEmpty(config.SoundMessage) Then r.IsMessageSound = Func.CBoolean(config.SoundMessage)
            If Not String.IsNullOrEmpty(config.SoundRing) Then r.IsRingSound = Func.CBoolean(config.SoundRing)
            If Not String.IsNullOrEmpty(config.SoundBuzz) Then r.IsBuzzSound = Func.CBoolean(config.SoundBuzz)
            If Not String.IsNullOrEmpty(config.ShowToolbar) Then r.ShowToolBar = Func.CBoolean(config.ShowToolbar)
            If Not String.IsNullOrEmpty(config.ShowUserPopupMessage) Then r.ShowPopupMessage = Func.CBoolean(config.ShowUserPopupMessage)
            If Not String.IsNullOrEmpty(config.ConfirmExit) Then r.ConfirmationExit = Func.CBoolean(config.ConfirmExit)
            If Not String.IsNullOrEmpty(config.WindowsStartup) Then
                r.LoadStartup = Func.CBoolean(config.WindowsStartup)
                ' The startup registry entry is written here at once, not by the later save.
                SetWindowsStartupSettings(r.LoadStartup)
            End If
            If Not String.IsNullOrEmpty(config.SpellChecker) Then r.SpellCheck = Func.CBoolean(config.SpellChecker)
            If Not String.IsNullOrEmpty(config.SingleClickChat) Then r.ClickChat = Func.CBoolean(config.SingleClickChat)
            If Not String.IsNullOrEmpty(config.ShowIdle) Then r.ShowIdle = Func.CBoolean(config.ShowIdle)
            If Not String.IsNullOrEmpty(config.IdleInterval) Then
                Dim val As Short
                Short.TryParse(config.IdleInterval, val)
                If val > 0 Then r.IdleMinute = val
            End If
            If Not String.IsNullOrEmpty(config.AutoCopyText) Then r.AutoCopy = Func.CBoolean(config.AutoCopyText)
            If Not String.IsNullOrEmpty(config.ConvertNetworkPath) Then r.NetworkPath = Func.CBoolean(config.ConvertNetworkPath)
            If Not String.IsNullOrEmpty(config.DuplexMode) Then r.Duplex = Func.CBoolean(config.DuplexMode)
            If Not String.IsNullOrEmpty(config.EchoCancellation) Then r.EchoCancel = Func.CBoolean(config.EchoCancellation)
            If Not String.IsNullOrEmpty(config.DefaultLanguage) Then r.Language = config.DefaultLanguage

            ' Persists the assembled defaults, which is also what makes the settings count
            ' non-zero for later loads.
            UserSettings.SetDefaultAttributes(r)

            ' Theme and keep-signed-in are applied after saving and, like the rest, only on a
            ' first run.
            If Not String.IsNullOrEmpty(config.DarkMode) Then ChangeTheme(Func.CBoolean(config.DarkMode))
            If Not String.IsNullOrEmpty(config.KeepSignedIn) Then RegistryHelper.SaveKeepMeSignedIn(Func.CBoolean(config.KeepSignedIn))

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the startup command stored in the registry, or Nothing when it is absent or reading
    ''' fails.
    ''' </summary>
    Public Shared Function GetStartUpValue() As String
        Try
            Return CStr(RegistryHelper.GetValue(RegistryEnum.CurrentVersion, RegistryKeyword.PRIVORIO))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the startup command from the current executable path, so a moved install gets a
    ''' fresh path. A "[Device]" marker is matched case-insensitively and rewritten as "/m
    ''' [Device]"; otherwise the command ends with plain "/m".
    ''' </summary>
    Public Shared Sub SetStartUpValue()
        Try
            Dim curValue As String = GetStartUpValue()
            If String.IsNullOrEmpty(curValue) Then curValue = String.Empty
            Dim value As String = ""
            If curValue.ToUpper.Contains("[DEVICE]") Then
                value = """" & Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), PRODUCT_EXE_NAME & ".EXE") & """ /m [Device]"
            Else
                value = """" & Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), PRODUCT_EXE_NAME & ".EXE") & """ /m"
            End If
            RegistryHelper.SetValue(RegistryEnum.CurrentVersion, RegistryKeyword.PRIVORIO, value)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns startup on only when both the registry entry and the stored setting are empty, as on a
    ''' fresh install; a stored setting, even a disabled one, is left alone.
    ''' </summary>
    Public Shared Sub SetDefualtStartUpValue()
        Try
            Dim val As String = GetStartUpValue()
            Dim setting As String = GetWindowsStartupSettings()
            If String.IsNullOrEmpty(val) AndAlso String.IsNullOrEmpty(setting) Then SetWindowsStartupSettings(True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
