' Handles pinned-message sync with the server, per-message status flags in the message log tables,
' offline message storage, first-run default settings taken from the config file, and the Windows
' startup registry entry. For pins, RequestPinMessage sends a GET carrying the last stored sync
' date. The server's answer goes to UpdatePinMessageFromServer, which stores the pins, refreshes
' any open chat forms and then calls SaveSyncDateForPinMessage to persist the new sync date. The
' acknowledgement, unread and delivery updaters share one rule: an empty table name falls back to
' OMLOGDB.CTableName(Now). Every method catches exceptions and hands them to LogData rather than
' letting them reach the caller.
Imports System.IO
Imports System.Management
Imports DevComponents.DotNetBar.Metro
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json
Imports NHunspellExtender
Imports NHunspellExtender.commands
Imports OM.ChatCommands
Imports OM.Client.handler
Imports OM.Common
Imports OM.Common.Com
Imports OM.Common.Imported.SharpZipLib
Imports OM.Common.Imports
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.RD
Imports BELREDOR.RDPro
Imports OM.User

Partial Module Actions

    ''' <summary>
    ''' Builds an iq request for pinned messages tagged with this client's session id. The fixed mt
    ''' and cmd values are sent unchanged, and the stored sync date is included so the server can
    ''' judge what this client already holds.
    ''' </summary>
    Public Sub RequestPinMessage()
        Try
            Dim syncDate = OMDB.GetSettingsValue("PinMessageSyncDate", "", False)
            ' Turns a Nothing result into an empty string so the syncdate attribute is always a
            ' string; on the first request, with nothing stored, it goes out empty.
            If String.IsNullOrEmpty(syncDate) Then syncDate = String.Empty
            Dim msg As New OM.Packet.protocol.client.Message
            ' Each request gets a fresh unique id.
            msg.Id = Func.GetUniqueAlphaNumericID
            msg.Type = OM.Packet.protocol.client.MessageType.iq
            msg.From = Client().MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 151)
            msg.SetAttribute("sessionid", Client().SessionID)
            msg.SetAttribute("mode", "GET")
            msg.SetAttribute("syncdate", syncDate)
            Client().Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Persists the sync date from a pin reply. It is called at the end of
    ''' UpdatePinMessageFromServer's list path, after the pins have been saved, so the date only
    ''' advances once the list has been processed.
    ''' </summary>
    Public Sub SaveSyncDateForPinMessage(ByVal m As OM.Packet.protocol.client.Message, Optional checkDevice As Boolean = True)
        Try
            ' A reply carrying another session's id is not stored; a fresh GET is sent for this
            ' session instead. Passing checkDevice = False skips this test, and a reply without a
            ' sessionid attribute also passes through.
            If checkDevice AndAlso m.HasAttribute("sessionid") AndAlso m.GetAttribute("sessionid") <> Client().SessionID Then
                RequestPinMessage()
                Exit Sub
            End If
            Dim newSyncDate = m.GetAttribute("syncdate")
            ' An empty syncdate leaves the previously stored date in place.
            If String.IsNullOrEmpty(newSyncDate) Then Exit Sub
            ' When syncdate2 is present and equal to syncdate, nothing is written. For example,
            ' syncdate "A" with syncdate2 "A" exits here, while syncdate "A" with no syncdate2 is
            ' saved.
            If m.HasAttribute("syncdate2") AndAlso m.GetAttribute("syncdate2") = newSyncDate Then Exit Sub
            OMDB.SaveSettingstoDB("PinMessageSyncDate", newSyncDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Takes one of two paths on the mode attribute. "Add" carries a single pin whose raw body
    ''' belongs to the sender. Any other mode carries a JSON array of outer records, each holding a
    ''' further JSON string with the pin details.
    ''' </summary>
    Public Sub UpdatePinMessageFromServer(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If msg.HasAttribute("mode") AndAlso msg.GetAttribute("mode") = "Add" Then
                ' The pin is stored under the sender's id and shown in the sender's chat form.
                OMDB.UpdatePinMessage(Modcommon.UserID(msg.From), msg.Body)
                ' CInt throws if the id part of From is not numeric; the catch below logs it and
                ' the UI is not refreshed, although the database update above has already run.
                Dim user = UserCollection.GetUser(CInt(Modcommon.UserID(msg.From)))
                ' Only a chat form that is already open is refreshed; closed chats get the pin
                ' from the database alone.
                If user IsNot Nothing AndAlso ICHAT_TABS.IsChatFormExsits(user.Key) Then
                    Dim extArg = ICHAT_TABS.GetExtendsArg(ChatMaster, user.Key)
                    ICHAT_TABS.GetChatForm(user.Key).DisplayPinMessage(extArg, msg.Body, True)
                End If
            Else
                If Not String.IsNullOrEmpty(msg.Body) Then
                    ' An empty body skips parsing but still reaches SaveSyncDateForPinMessage. If
                    ' the body deserializes to Nothing, the loop throws, the catch logs it, and
                    ' the sync date is left unchanged.
                    Dim pinMessageList = JsonConvert.DeserializeObject(Of List(Of PinMessageOuter))(msg.Body)
                    Dim pinMessageDetailsList As New List(Of PinMessageDetails)
                    For Each pinMessage In pinMessageList
                        ' The inner Message text is parsed a second time as PinMessageDetails;
                        ' entries that parse to Nothing are dropped from both display and storage.
                        Dim details = JsonConvert.DeserializeObject(Of PinMessageDetails)(pinMessage.Message)
                        If details IsNot Nothing Then
                            ' Overwrites the parsed field with the full inner JSON text, so both
                            ' the chat form and the database receive the raw record rather than
                            ' one field of it.
                            details.Message = pinMessage.Message
                            ' The target chat is chosen by the UserID inside the details, not by
                            ' the message sender as on the Add path.
                            Dim user = UserCollection.GetUser(CInt(details.UserID))
                            If user IsNot Nothing AndAlso ICHAT_TABS.IsChatFormExsits(user.Key) Then
                                Dim extArg = ICHAT_TABS.GetExtendsArg(ChatMaster, user.Key)
                                ICHAT_TABS.GetChatForm(user.Key).DisplayPinMessage(extArg, details.Message, True)
                            End If
                            ' All parsed pins are collected and written in one call after the
                            ' loop, even when the list ends up empty.
                            pinMessageDetailsList.Add(details)
                        End If
                    Next
                    OMDB.UpdatePinMessageList(pinMessageDetailsList)
                End If
                ' Only the list path advances the sync date; a single Add leaves it untouched.
                SaveSyncDateForPinMessage(msg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the unread and acknowledged flags to the log table. The isAcknowledge argument is
    ''' used only when the change is also recorded as offline.
    ''' </summary>
    Public Sub UpdateAcknowledgementMessage(toUserID As Long, messageID As String,
                                            Optional tableName As String = "", Optional isAcknowledge As Boolean = False,
                                            Optional isAcknowledged As Boolean = False, Optional needToSaveOfflineDB As Boolean = True,
                                            Optional isUnread As Boolean = True)
        Try

            ' Callers updating a message held in another table must pass that table name, because
            ' the default is derived from the current time.
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateAcknowledgementMessage(tableName, toUserID, messageID, isUnread, isAcknowledged)
            ' While the client is not authenticated, and only for a real user id above zero, the
            ' change is also stored through MessageAcknowledgement with no group key and no chat
            ' room.
            If needToSaveOfflineDB AndAlso
                Not Client().Authenticated AndAlso toUserID > 0 Then
                MessageAcknowledgement.SaveOfflineMessageIDs(toUserID, messageID, tableName, isAcknowledge, isAcknowledged, "", False, "")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Group variant of the acknowledgement update. The log write takes only isUnread;
    ''' isAcknowledge and isAcknowledged reach only the offline record.
    ''' </summary>
    Public Sub UpdateGroupChatAcknowledgementMessage(groupKey As String, messageID As String,
                                            Optional tableName As String = "", Optional isAcknowledge As Boolean = False,
                                            Optional isAcknowledged As Boolean = False, Optional needToSaveOfflineDB As Boolean = True,
                                            Optional isUnread As Boolean = True, Optional isChatRoom As Boolean = False)
        Try

            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateGroupChatAcknowledgementMessage(tableName, groupKey, messageID, isUnread)

            ' Unlike the single-chat version there is no id check; the offline record uses user id
            ' 0 and carries the group key and chat-room flag instead.
            If needToSaveOfflineDB AndAlso
                Not Client().Authenticated Then
                MessageAcknowledgement.SaveOfflineMessageIDs(0, messageID, tableName, isAcknowledge,
                                                            isAcknowledged, groupKey, isChatRoom, "")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the unread flag for several message ids of one group in a single call. The default
    ''' isUnread = False marks them as read.
    ''' </summary>
    Public Sub UpdateGroupUnreadMessage(key As String, messageIDs As String(), Optional tableName As String = "",
                                          Optional isUnread As Boolean = False)
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateGroupChatUnreadMessages(tableName, key, messageIDs, isUnread)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records the display name of a user who acknowledged a group message, in the given or default
    ''' table.
    ''' </summary>
    Public Sub UpdateGroupAcknowledgedUsers(key As String, messageID As String, displayName As String,
                                            Optional tableName As String = "")
        Try

            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateGroupChatAcknowledgedUsers(tableName, key, messageID, displayName)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Single-chat counterpart of UpdateGroupAcknowledgedUsers, keyed by the user id instead of a
    ''' group key.
    ''' </summary>
    Public Sub UpdateSingleChatAcknowledgedUser(userID As Long, messageID As String, displayName As String,
                                                Optional tableName As String = "")
        Try

            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateSingleChatAcknowledgedUser(tableName, userID, messageID, displayName)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The default isUnread = False marks the message as read; pass True to flag it unread again.
    ''' </summary>
    Public Sub UpdateUnreadMessage(toUserID As Long, messageID As String,
                                          Optional tableName As String = "", Optional isUnread As Boolean = False)
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateUnreadMessage(tableName, toUserID, messageID, isUnread)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Always writes True, so this path can set the delivered flag but never clear it.
    ''' </summary>
    Public Sub UpdateDeliveredMessage(toUserID As Long, messageID As String,
                                      Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateDeliveredMessage(tableName, toUserID, messageID, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets a separate server-delivered flag, again always True, through its own OMLOGDB call.
    ''' </summary>
    Public Sub UpdateServerDeliveredMessage(toUserID As Long, messageID As String,
                                            Optional tableName As String = "")
        Try
            If String.IsNullOrEmpty(tableName) Then tableName = OMLOGDB.CTableName(Now)
            OMLOGDB.UpdateServerDeliveredMessage(tableName, toUserID, messageID, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the arguments one-to-one into an OfflineMessage for OMLOGDB.AddOfflineMsg. The target
    ''' ToID is stored as UserID and replyId as ReplyMessageID; mtype defaults to True and every
    ''' other optional field defaults to empty or False.
    ''' </summary>
    Public Sub SaveOfflineMessage(ByVal createdTime As Date, ByVal FromID As Long, ByVal ToID As Long, ByVal ToName As String, ByVal FromName As String, ByVal messageId As String, ByVal Message As String, Optional ByVal format As String = "", Optional ByVal subject As String = "", Optional ByVal priority As String = "", Optional ByVal readusers As String = "", Optional ByVal isunread As Boolean = False, Optional ByVal isannouncement As Boolean = False, Optional ByVal ismail As Boolean = False, Optional ByVal isfile As Boolean = False, Optional ByVal filesattached As String = "", Optional filename As String = "", Optional filepath As String = "", Optional filesize As String = "", Optional filemode As String = "", Optional ByVal pluginid As Long = 0, Optional ByVal autoclose As String = "", Optional ByVal mtype As Boolean = True, Optional ByVal ccusers As String = "", Optional ByVal plugin As String = "", Optional ByVal serverkey As String = "", Optional ByVal ischatroom As Boolean = False, Optional ByVal sid As String = "", Optional ByVal isEdit As Boolean = False, Optional isRetryFile As Boolean = False, Optional ByVal replyId As String = "",
                                        Optional isAcknowledgement As Boolean = False,
                                        Optional isHtml As Boolean = False,
                                        Optional isReactedMessage As Boolean = False,
                                        Optional actionType As String = "")
        Try
            OMLOGDB.AddOfflineMsg(New OfflineMessage With {
                .CreatedTime = createdTime,
                .FromID = FromID,
                .UserID = ToID,
                .PluginID = pluginid,
                .FromName = FromName,
                .ToName = ToName,
                .CCusers = ccusers,
                .Message = Message,
                .Format = format,
                .MessageID = messageId,
                .Subject = subject,
                .MType = mtype,
                .Priority = priority,
                .ReadUsers = readusers,
                .IsUnread = isunread,
                .IsMail = ismail,
                .IsFile = isfile,
                .IsAnnouncement = isannouncement,
                .FilesAttached = filesattached,
                .AutoClose = autoclose,
                .FileName = filename,
                .FilePath = filepath,
                .FileSize = filesize,
                .Serverkey = serverkey,
                .IsChatRoom = ischatroom,
                .Plugin = plugin,
                .FileMode = filemode,
                .SID = sid,
                .IsEdit = isEdit,
                .IsRetryFile = isRetryFile,
                .ReplyMessageID = replyId,
                .IsAcknowledgement = isAcknowledgement,
                .IsHtml = isHtml,
                .IsReactMessage = isReactedMessage,
                .ActionType = actionType
            })
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the stored text of an offline message found by user id and message id; the other
    ''' two arguments sent are fixed as False and an empty string.
    ''' </summary>
    Public Sub EditOfflineLog(userID As Long, ByVal messageId As String, ByVal message As String, Optional isReactedMessage As Boolean = False)
        Try
            OMLOGDB.UpdateOfflineMessage(userID, messageId, message, False, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the new-user flag and font, then reads the config file. IsDebug and the Arabic font
    ''' apply on every call. The remaining presets are copied into the default attributes only when
    ''' the settings store is empty, so an existing user's choices are never overwritten.
    ''' </summary>
    Private Sub LoadDefaultAttributes()
        Try
            AM_NEW_USER = False
            ARABIC_FONT_FAMILY = Nothing
            Dim configs = ConfigHelper.ReadAll

            ' A settings count of zero marks a new user. This is decided before the config check,
            ' so AM_NEW_USER is set correctly even when no config file can be read.
            Dim setCount As Int16 = OMDB.GetSettingsCount()
            If setCount = 0 Then AM_NEW_USER = True
            If configs Is Nothing Then
                Exit Sub
            End If
            If Not String.IsNullOrEmpty(configs.IsDebug) Then Client.IsDebug = CBoolean(configs.IsDebug)
            If Not String.IsNullOrEmpty(configs.ArabicFontFamily) Then ARABIC_FONT_FAMILY = configs.ArabicFontFamily

            ' Existing settings mean this is not a first run, so the presets below are skipped.
            If setCount > 0 Then Exit Sub

            Dim attrib As New DefaultAttributes
            ' Replaces the freshly created instance with the stored defaults, so config keys that
            ' are absent keep those defaults.
            attrib = UserSettings.GetDefaultAttributes


            ' The meaning is inverted: ProfilePicture "true" gives HidePhoto False.
            If Not String.IsNullOrEmpty(configs.ProfilePicture) Then attrib.HidePhoto = Not CBoolean(configs.ProfilePicture)
            If Not String.IsNullOrEmpty(configs.FavoritesTab) Then attrib.FavouriteUsers = CBoolean(configs.FavoritesTab)
            If Not String.IsNullOrEmpty(configs.RecentTab) Then attrib.RecentUsers = CBoolean(configs.RecentTab)
            If Not String.IsNullOrEmpty(configs.WindowView) Then attrib.WindowView = configs.WindowView
            If Not String.IsNullOrEmpty(configs.ChatView) Then attrib.CompactView = ConfigHelper.ConvertChatViewToDisplay(configs.ChatView)
            If Not String.IsNullOrEmpty(configs.StatusNotification) Then attrib.StatusPopup = CBoolean(configs.StatusNotification)
            If Not String.IsNullOrEmpty(configs.OfflineUsersGroup) Then attrib.OfflineUser = CBoolean(configs.OfflineUsersGroup)
            If Not String.IsNullOrEmpty(configs.SignOutAll) Then attrib.SignOut = CBoolean(configs.SignOutAll)
            If Not String.IsNullOrEmpty(configs.MinimizeIdle) Then attrib.ChatIdle = CBoolean(configs.MinimizeIdle)
            If Not String.IsNullOrEmpty(configs.IncludeOfflineUsersGroup) Then attrib.AddOffline = CBoolean(configs.IncludeOfflineUsersGroup)
            If Not String.IsNullOrEmpty(configs.AutoSwitchNewTab) Then attrib.AutoSwitchNewTab = CBoolean(configs.AutoSwitchNewTab)
            If Not String.IsNullOrEmpty(configs.AutoFileDownload) Then attrib.AutoFileDownload = CBoolean(configs.AutoFileDownload)
            If Not String.IsNullOrEmpty(configs.MsgNotifyBottom) Then
                attrib.MsgNotifyBottom = CBoolean(configs.MsgNotifyBottom)
                ' MsgNotifyBottom = true forces Bottom on, but NewMessagePopup, applied later, can
                ' turn it off again. For example, MsgNotifyBottom "true" with NewMessagePopup
                ' "false" ends with Bottom False, so the order of these two checks matters.
                If attrib.MsgNotifyBottom Then attrib.Bottom = True
            End If
            If Not String.IsNullOrEmpty(configs.HistoryDefault) Then attrib.ChatHistory = ConfigHelper.ConvertChatHistoryToDisplay(configs.HistoryDefault)
            If Not String.IsNullOrEmpty(configs.NewChatPopup) Then attrib.Popup = ConfigHelper.ConvertChatPopupToDisplay(configs.NewChatPopup)
            If Not String.IsNullOrEmpty(configs.NewMessagePopup) Then attrib.Bottom = CBoolean(configs.NewMessagePopup)
            If Not String.IsNullOrEmpty(configs.RDColor) Then attrib.colormode = ConfigHelper.ConvertRDColorToDisplay(configs.RDColor)
            If Not String.IsNullOrEmpty(configs.RDInterval) Then
                Dim interval As Short
                ' A failed parse leaves interval at 0, so non-numeric values, values too large for
                ' a Short, and zero or negatives all keep the default. For example, "10" sets 10
                ' while "abc" changes nothing.
                Short.TryParse(configs.RDInterval, interval)
                If interval > 0 Then attrib.updateinterval = interval
            End If
            If Not String.IsNullOrEmpty(configs.RDShareCursor) Then attrib.sharecursor = CBoolean(configs.RDShareCursor)
            If Not String.IsNullOrEmpty(configs.RDAllowControl) Then attrib.controldesktop = CBoolean(configs.RDAllowControl)
            If Not String.IsNullOrEmpty(configs.SoundLogin) Then attrib.IsLoginSound = CBoolean(configs.SoundLogin)
            If Not String.IsNullOrEmpty(configs.SoundLogout) Then attrib.IsLogoutSound = CBoolean(configs.SoundLogout)
            If Not String.IsNullOrEmpty(configs.SoundMessage) Then attrib.IsMessageSound = CBoolean(configs.SoundMessage)
            If Not String.IsNullOrEmpty(configs.SoundRing) Then attrib.IsRingSound = CBoolean(configs.SoundRing)
            If Not String.IsNullOrEmpty(configs.SoundBuzz) Then attrib.IsBuzzSound = CBoolean(configs.SoundBuzz)
            If Not String.IsNullOrEmpty(configs.ShowToolbar) Then attrib.ShowToolBar = CBoolean(configs.ShowToolbar)
            If Not String.IsNullOrEmpty(configs.ShowUserPopupMessage) Then attrib.ShowPopupMessage = CBoolean(configs.ShowUserPopupMessage)
            If Not String.IsNullOrEmpty(configs.ConfirmExit) Then attrib.ConfirmationExit = CBoolean(configs.ConfirmExit)
            If Not String.IsNullOrEmpty(configs.WindowsStartup) Then
                attrib.LoadStartup = CBoolean(configs.WindowsStartup)
                ' Writes the Windows startup setting at once, even though the attributes
                ' themselves are saved only further down.
                SetWindowsStartupSettings(attrib.LoadStartup)
            End If

            If Not String.IsNullOrEmpty(configs.SpellChecker) Then attrib.SpellCheck = CBoolean(configs.SpellChecker)
            If Not String.IsNullOrEmpty(configs.SingleClickChat) Then attrib.ClickChat = CBoolean(configs.SingleClickChat)
            If Not String.IsNullOrEmpty(configs.ShowIdle) Then attrib.ShowIdle = CBoolean(configs.ShowIdle)
            If Not String.IsNullOrEmpty(configs.IdleInterval) Then
                Dim interval As Short
                ' Same rule as RDInterval: only a positive value that parses as a Short replaces
                ' the default idle minutes.
                Short.TryParse(configs.IdleInterval, interval)
                If interval > 0 Then attrib.IdleMinute = interval
            End If
            If Not String.IsNullOrEmpty(configs.AutoCopyText) Then attrib.AutoCopy = CBoolean(configs.AutoCopyText)
            If Not String.IsNullOrEmpty(configs.ConvertNetworkPath) Then attrib.NetworkPath = CBoolean(configs.ConvertNetworkPath)
            If Not String.IsNullOrEmpty(configs.DuplexMode) Then attrib.Duplex = CBoolean(configs.DuplexMode)
            If Not String.IsNullOrEmpty(configs.EchoCancellation) Then attrib.EchoCancel = CBoolean(configs.EchoCancellation)
            If Not String.IsNullOrEmpty(configs.DefaultLanguage) Then attrib.Language = configs.DefaultLanguage
            ' Any exception before this point means none of the preset attributes are saved. The
            ' catch below logs it.
            UserSettings.SetDefaultAttributes(attrib)

            ' Theme and keep-signed-in are applied after the attributes are saved, so a failure
            ' here leaves the saved presets in place.
            If Not String.IsNullOrEmpty(configs.DarkMode) Then ChangeTheme(CBoolean(configs.DarkMode))
            If Not String.IsNullOrEmpty(configs.KeepSignedIn) Then RegistryHelper.SaveKeepMeSignedIn(CBoolean(configs.KeepSignedIn))
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Reads the product's entry under the CurrentVersion registry key. On an exception the
    ''' variable is never assigned, so the function returns Nothing; callers convert that to an
    ''' empty string.
    ''' </summary>
    Public Function GetStartUpValue() As String
        Dim regKeyValue As String
        Try

            regKeyValue = RegistryHelper.GetValue(RegistryEnum.CurrentVersion, RegistryKeyword.PRIVORIO)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return regKeyValue
    End Function
    Public Sub SetStartUpValue()
        Try
            Dim prevValue As String = GetStartUpValue()
            If String.IsNullOrEmpty(prevValue) Then prevValue = String.Empty

            Dim value As String
            ' The "[Device]" marker is kept if the old value contains it in any letter case. It is
            ' always rewritten as " /m [Device]" after the quoted executable path.
            If prevValue.ToUpper.Contains("[DEVICE]") Then
                ' The executable path is quoted so that a folder name with spaces stays one
                ' argument.
                value = """" & Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), PRODUCT_EXE_NAME & ".EXE") & """" & " /m [Device]"
            Else
                value = """" & Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), PRODUCT_EXE_NAME & ".EXE") & """" & " /m"
            End If

            RegistryHelper.SetValue(RegistryEnum.CurrentVersion, RegistryKeyword.PRIVORIO, value)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns startup on only when neither the registry entry nor the stored startup setting exists,
    ''' so a user's earlier choice, including off, is left alone.
    ''' </summary>
    Public Sub SetDefualtStartUpValue()
        Try
            Dim value = GetStartUpValue()
            If Not String.IsNullOrEmpty(value) Then
                Exit Sub
            End If
            Dim settings = GetWindowsStartupSettings()
            If Not String.IsNullOrEmpty(settings) Then
                Exit Sub
            End If
            SetWindowsStartupSettings(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Module
