' Keeps this client's preset messages, escape messages, custom statuses, hidden users and
' departments, reaction emojis, chat appearance and display options in step with copies exchanged
' as IQ messages tagged mt 5 and the SyncClientSettings command. On the way out,
' SendClientSettings reads the chosen sections from the local database, serializes them into the
' message body and sends them under an ADD-style mode, while RequestClientSettings sends a GET
' carrying the last stored sync date. Incoming messages enter through Process: GET payloads are
' applied locally by UpdateClientSettings, and ADD-style ones go to SaveClientSettingsSyncDate.
' The stored ClientSettingsSyncDate setting is the state shared by these paths, and an ADD message
' stamped with another session triggers a fresh GET instead of storing the date.
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Common

''' <summary>
''' All members are Shared, and every method wraps its work in Try/Catch and only logs failures, so
''' a broken sync never surfaces to the caller.
''' </summary>
Public Class SyncClientSettings
    Public Shared Sub Process(ByVal m As OM.Packet.protocol.client.Message)
        Try
            ' A missing or unrecognised mode matches no case, so the message is ignored.
            Select Case m.GetAttribute("mode")
                Case "GET"
                    ' Passing isAll as True makes UpdateClientSettings consider every section
                    ' present in the body.
                    UpdateClientSettings(m, True)
                Case "ADD", "ADDMULTIPLE", "ADDPRESETMESSAGES", "ADDESCAPEMESSAGES", "ADDCUSTOMSTATUSES",
                    "ADDHIDEUSERSDEPARTMENTS", "ADDREACTEMOJI", "ADDCHATAPPEARANCE", "ADDDISPLAYOPTIONS"
                    ' The ADD-style modes listed here are the same command strings
                    ' SendClientSettings can produce.
                    SaveClientSettingsSyncDate(m)
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub RequestClientSettings()
        Try
            ' Reads the date recorded by SaveClientSettingsSyncDate after the last successful
            ' sync.
            Dim syncDate As String = Modcommon.OMDB.GetSettingsValue("ClientSettingsSyncDate", "", False)
            ' Normalised so the syncdate attribute is always set, even before the first sync has
            ' stored anything.
            If syncDate Is Nothing Then syncDate = String.Empty
            Dim m As New OM.Packet.protocol.client.Message()
            m.Id = OM.Common.Func.GetUniqueAlphaNumericID()
            m.Type = OM.Packet.protocol.client.MessageType.IQ
            m.From = ExClient.Client().MyJid
            ' The mt and cmd values must match those in SendClientSettings, since both build the
            ' same kind of sync message.
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", protocol.client.IQSubTypeCommand.SyncClientSettings)
            m.SetAttribute("mode", "GET")
            m.SetAttribute("syncdate", syncDate)
            ExClient.Client().Send(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SendChatAppearanceSettings()
        Try
            ' Because isMultiple is checked before the individual flags, the command becomes
            ' ADDMULTIPLE, while the body still holds only the chat appearance section.
            SendClientSettings(isMultiple:=True, isChatAppearance:=True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SendDisplayOptionSettings()
        Try
            ' As with chat appearance, this sends ADDMULTIPLE with only the display options
            ' section filled.
            SendClientSettings(isMultiple:=True, isDisplayOptions:=True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get client settings from DB for sending.
    ''' </summary>
    Public Shared Sub SendClientSettings(Optional isAll As Boolean = False, Optional isMultiple As Boolean = False, Optional isPresetMessage As Boolean = False, Optional isEscapeMessage As Boolean = False,
                                   Optional isCustomStatus As Boolean = False, Optional isHideUserDepartment As Boolean = False, Optional isReactEmoji As Boolean = False,
                                   Optional isChatAppearance As Boolean = False, Optional isDisplayOptions As Boolean = False)
        Try
            Dim command As String
            ' Sections whose flag is off are never assigned and travel unset, which
            ' UpdateClientSettings treats as leaving that data alone.
            Dim setting As New ClientSetttingsDetails()
            If isAll OrElse isPresetMessage Then
                Dim presetMessages As List(Of PresetMessage) = Modcommon.OMDB.GetPresetMessages()
                ' An empty list is sent instead of leaving the section unset, because
                ' UpdateClientSettings replaces any non-null list wholesale; an empty list
                ' therefore clears the receiver's copy.
                If presetMessages.Count > 0 Then setting.PresetMessages = presetMessages.Select(Function(p) New PresetMessageDetails With {.Message = p.PresetMsg, .Shortcut = p.ShortcutKey, .InstantSend = p.InstantSend}).ToList() Else setting.PresetMessages = New List(Of PresetMessageDetails)
            End If

            If isAll OrElse isEscapeMessage Then
                Dim escapeMessages As List(Of EscapeMessage) = Modcommon.OMDB.GetEscapeMessages()
                If escapeMessages.Count > 0 Then setting.EscapeMessages = escapeMessages.Select(Function(e) e.EscapeMsg).ToList() Else setting.EscapeMessages = New List(Of String)
            End If

            If isAll OrElse isCustomStatus Then
                Dim statuses As List(Of CustomStatus) = Modcommon.OMDB.GetCustomStatus()
                If statuses.Count > 0 Then setting.CustomStatus = statuses.Select(Function(s) New CustomStatusDetails With {.Status = s.Status, .ReplyMessage = s.ReplyMessage, .ChatWindow = s.ChatWindow}).ToList() Else setting.CustomStatus = New List(Of CustomStatusDetails)
            End If

            If isAll OrElse isHideUserDepartment Then
                Dim hideUserGroups As List(Of HideUserGroup) = Modcommon.OMDB.GetHideUserGroup()
                If hideUserGroups.Count > 0 Then
                    ' Rows with a positive UserId become hidden users. For example, rows {12, ""},
                    ' {0, "Sales"} and {0, ""} give HideUsers [12] and HideDepartments ["Sales"];
                    ' the third row is dropped.
                    setting.HideUsers = hideUserGroups.Where(Function(hu) hu.UserId > 0).Select(Function(hu) hu.UserId).ToList()
                    setting.HideDepartments = hideUserGroups.Where(Function(hd) hd.UserId = 0 AndAlso Not String.IsNullOrEmpty(hd.GroupName)).Select(Function(hd) hd.GroupName).ToList()
                Else
                    setting.HideUsers = New List(Of Long)()
                    setting.HideDepartments = New List(Of String)()
                End If
            End If

            ' EmojiList, chat appearance and display options all come from the key/value settings
            ' table, so they are gathered into one GetSettingsValue query.
            If isAll OrElse isReactEmoji OrElse isChatAppearance OrElse isDisplayOptions Then
                Dim types As New List(Of String)
                If isAll OrElse isReactEmoji Then types.Add("EmojiList")
                If isAll OrElse isChatAppearance Then
                    ' The detail object is created before the lookup so the Select Case below can
                    ' fill it. Its keys are only queried when it exists.
                    setting.ChatAppearance = New ChatAppearanceDetails()
                    types.AddRange(New String() {"ChatBubbleStyle", "ChatBubbleShadow", "ChatBubbleSendColor", "ChatBubbleReceiveColor", "ChatBubbleFontFamily", "ChatBubbleFontSize"})
                End If
                If isAll OrElse isDisplayOptions Then
                    setting.DisplayOptions = New DisplayOptionDetails
                    types.AddRange(New String() {"chkHidePhoto", "chkFavouriteUsers", "chkRecentUsers", "WindowView", "CompactView"})
                    ' Dark mode comes from the live theme flag, not from a stored setting.
                    setting.DisplayOptions.DarkMode = OM.Common.Template.IS_DARK_THEME
                End If
                ' If nothing comes back, the created detail objects go out with their default
                ' values.
                Dim settingsList As List(Of Settings) = Modcommon.OMDB.GetSettingsValue(types.ToArray(), False)
                If settingsList IsNot Nothing AndAlso settingsList.Count > 0 Then
                    For Each sett As Settings In settingsList
                        Select Case sett.Type
                            Case "EmojiList"
                                setting.ReactEmojis = sett.Value
                            Case "ChatBubbleStyle"
                                setting.ChatAppearance.ChatBubbleStyle = sett.Value
                            Case "ChatBubbleShadow"
                                setting.ChatAppearance.ChatBubbleShadow = sett.Value
                            Case "ChatBubbleSendColor"
                                setting.ChatAppearance.ChatBubbleSendColor = sett.Value
                            Case "ChatBubbleReceiveColor"
                                setting.ChatAppearance.ChatBubbleReceiveColor = sett.Value
                            Case "ChatBubbleFontFamily"
                                setting.ChatAppearance.ChatBubbleFontFamily = sett.Value
                            Case "ChatBubbleFontSize"
                                setting.ChatAppearance.ChatBubbleFontSize = sett.Value
                            Case "chkHidePhoto"
                                ' The stored flag means hide, while ProfilePicture means show. A
                                ' stored "True" therefore sends False, and UpdateClientSettings
                                ' inverts it back when saving.
                                setting.DisplayOptions.ProfilePicture = Not OM.Common.Func.CStrToBoolean(sett.Value)
                            Case "chkFavouriteUsers"
                                setting.DisplayOptions.FavouriteTab = OM.Common.Func.CStrToBoolean(sett.Value)
                            Case "chkRecentUsers"
                                setting.DisplayOptions.RecentTab = OM.Common.Func.CStrToBoolean(sett.Value)
                            Case "WindowView"
                                setting.DisplayOptions.WindowView = sett.Value
                            Case "CompactView"
                                setting.DisplayOptions.ChatView = OM.Common.Func.CStrToBoolean(sett.Value)
                        End Select
                    Next
                End If
            End If
            ' The first matching flag wins. Calling with isPresetMessage and isCustomStatus but
            ' without isMultiple fills both sections yet sends ADDPRESETMESSAGES.
            If isAll Then
                command = "ADD"
            ElseIf isMultiple Then
                command = "ADDMULTIPLE"
            ElseIf isPresetMessage Then
                command = "ADDPRESETMESSAGES"
            ElseIf isEscapeMessage Then
                command = "ADDESCAPEMESSAGES"
            ElseIf isCustomStatus Then
                command = "ADDCUSTOMSTATUSES"
            ElseIf isHideUserDepartment Then
                command = "ADDHIDEUSERSDEPARTMENTS"
            ElseIf isReactEmoji Then
                command = "ADDREACTEMOJI"
            ElseIf isChatAppearance Then
                command = "ADDCHATAPPEARANCE"
            ElseIf isDisplayOptions Then
                command = "ADDDISPLAYOPTIONS"
            End If

            ' With no flag set, command is still Nothing and nothing is sent.
            If String.IsNullOrEmpty(command) Then Exit Sub
            Dim m As New OM.Packet.protocol.client.Message()
            m.Id = OM.Common.Func.GetUniqueAlphaNumericID()
            m.Type = OM.Packet.protocol.client.MessageType.IQ
            m.From = ExClient.Client().MyJid
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", protocol.client.IQSubTypeCommand.SyncClientSettings)
            m.SetAttribute("mode", command)
            ' ToClassObject in UpdateClientSettings reads this serialized body back into a
            ' ClientSetttingsDetails.
            m.Body = Modcommon.ToObjectToString(setting)
            ExClient.Client().Send(m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Process calls this only with isAll True. The other flags let a caller limit which sections
    ''' of the body are applied.
    ''' </summary>
    Private Shared Sub UpdateClientSettings(ByVal m As OM.Packet.protocol.client.Message, Optional isAll As Boolean = False, Optional isPresetMessage As Boolean = False, Optional isEscapeMessage As Boolean = False,
                                   Optional isCustomStatus As Boolean = False, Optional isHideUserDepartment As Boolean = False, Optional isReactEmoji As Boolean = False,
                                   Optional isChatAppearance As Boolean = False, Optional isDisplayOptions As Boolean = False)
        Try
            ' A reply without a sync date leads to a push of every local section with
            ' SendClientSettings(True). The method then returns without applying the body or
            ' storing a date.
            If String.IsNullOrEmpty(m.GetAttribute("syncdate")) Then
                SendClientSettings(True)
                Exit Sub
            End If
            Dim changedSettings As New List(Of Settings)()
            ' An empty body applies nothing, but the sync date is still saved at the end.
            If Not String.IsNullOrEmpty(m.Body) Then
                Dim setting As ClientSetttingsDetails = Modcommon.ToClassObject(Of ClientSetttingsDetails)(m.Body)
                If isPresetMessage OrElse isAll Then
                    If setting.PresetMessages IsNot Nothing Then
                        ' The table is cleared and refilled, so the incoming list fully replaces
                        ' the local one. The in-memory cache is then swapped so the rest of the
                        ' client sees the new set.
                        Modcommon.OMDB.DeletePresetMessages()
                        Dim presetMessages = setting.PresetMessages.Select(Function(p) New PresetMessage With {.PresetMsg = p.Message, .ShortcutKey = p.Shortcut, .InstantSend = p.InstantSend}).ToList()
                        Modcommon.OMDB.AddPresetMessages(presetMessages)
                        Modcommon.CHAT_PRESET_MESSAGES = presetMessages
                    End If
                End If

                If isEscapeMessage OrElse isAll Then
                    If setting.EscapeMessages IsNot Nothing Then
                        ' Same delete-then-add replacement as for preset messages, with the
                        ' in-memory list updated afterwards.
                        Modcommon.OMDB.DeleteEscapeMessages()
                        Dim escapeMessages = setting.EscapeMessages.Select(Function(msg) New EscapeMessage() With {.EscapeMsg = msg}).ToList()
                        Modcommon.OMDB.AddEscapeMessages(escapeMessages)
                        Modcommon.CHAT_ESCAPE_MESSAGES = escapeMessages
                    End If
                End If

                If isCustomStatus OrElse isAll Then
                    If setting.CustomStatus IsNot Nothing Then
                        Modcommon.OMDB.DeleteCustomStatus()
                        Dim statuses As List(Of CustomStatus) = setting.CustomStatus.Select(Function(s) New CustomStatus With {.Status = s.Status, .ReplyMessage = s.ReplyMessage, .ChatWindow = s.ChatWindow}).ToList()
                        Modcommon.OMDB.AddCustomStatuses(statuses)
                        ' These refreshes run only after the replacement rows are stored.
                        CustomStatusHelper.Init()
                        frmUsers.LoadCustomStatus()
                    End If
                End If

                If isHideUserDepartment OrElse isAll Then
                    ' Both lists must be present; a payload carrying only one of them leaves the
                    ' hide list untouched.
                    If setting.HideUsers IsNot Nothing AndAlso setting.HideDepartments IsNot Nothing Then
                        Modcommon.OMDB.DeleteHideUserGroup()
                        Dim hideUserGroups As New List(Of HideUserGroup)()
                        ' User rows set only UserId, and department rows leave UserId at its
                        ' default. This matches the UserId = 0 rule SendClientSettings uses to
                        ' tell departments apart.
                        hideUserGroups.AddRange(setting.HideUsers.Select(Function(hu) New HideUserGroup() With {.UserId = hu}).ToList())
                        hideUserGroups.AddRange(setting.HideDepartments.Select(Function(hd) New HideUserGroup() With {.GroupName = hd}).ToList())
                        Modcommon.OMDB.AddHideUserGroups(hideUserGroups)
                        frmUsers.Hideuserandgroups()
                    End If
                End If

                If isReactEmoji OrElse isAll Then
                    ' An empty emoji string is skipped, so it cannot clear the saved reactions.
                    If Not String.IsNullOrEmpty(setting.ReactEmojis) Then Actions.SaveReactMessage(setting.ReactEmojis)
                End If

                If isChatAppearance OrElse isAll Then
                    If setting.ChatAppearance IsNot Nothing Then
                        ' These values are queued in changedSettings and written with any display
                        ' options in one SaveSettings call. The Modcommon globals below take
                        ' effect at once.
                        changedSettings.Add(New Settings With {.Type = "ChatBubbleStyle", .Value = setting.ChatAppearance.ChatBubbleStyle})
                        changedSettings.Add(New Settings With {.Type = "ChatBubbleShadow", .Value = setting.ChatAppearance.ChatBubbleShadow})
                        changedSettings.Add(New Settings With {.Type = "ChatBubbleSendColor", .Value = setting.ChatAppearance.ChatBubbleSendColor})
                        changedSettings.Add(New Settings With {.Type = "ChatBubbleReceiveColor", .Value = setting.ChatAppearance.ChatBubbleReceiveColor})
                        changedSettings.Add(New Settings With {.Type = "ChatBubbleFontFamily", .Value = setting.ChatAppearance.ChatBubbleFontFamily})
                        changedSettings.Add(New Settings With {.Type = "ChatBubbleFontSize", .Value = setting.ChatAppearance.ChatBubbleFontSize})

                        Modcommon.CHAT_BUBBLE_STYLE = setting.ChatAppearance.ChatBubbleStyle
                        Modcommon.CHAT_BUBBLE_SHADOW = setting.ChatAppearance.ChatBubbleShadow
                        Modcommon.CHAT_BUBBLE_SEND_COLOR = setting.ChatAppearance.ChatBubbleSendColor
                        Modcommon.CHAT_BUBBLE_RECEIVE_COLOR = setting.ChatAppearance.ChatBubbleReceiveColor
                        Modcommon.CHAT_BUBBLE_FONTFAMILY = setting.ChatAppearance.ChatBubbleFontFamily
                        Modcommon.CHAT_BUBBLE_FONTSIZE = setting.ChatAppearance.ChatBubbleFontSize
                    End If
                End If

                If isDisplayOptions OrElse isAll Then
                    If setting.DisplayOptions IsNot Nothing Then
                        changedSettings.Add(New Settings With {.Type = "chkHidePhoto", .Value = CStr(Not setting.DisplayOptions.ProfilePicture)})
                        changedSettings.Add(New Settings With {.Type = "chkFavouriteUsers", .Value = CStr(setting.DisplayOptions.FavouriteTab)})
                        changedSettings.Add(New Settings With {.Type = "chkRecentUsers", .Value = CStr(setting.DisplayOptions.RecentTab)})
                        changedSettings.Add(New Settings With {.Type = "WindowView", .Value = setting.DisplayOptions.WindowView})
                        changedSettings.Add(New Settings With {.Type = "CompactView", .Value = CStr(setting.DisplayOptions.ChatView)})

                        ' Change flags are computed before the globals are overwritten further
                        ' down, so they compare old against new. For example, HIDE_PHOTO False
                        ' with ProfilePicture False gives a new hide value of True, so isHidePhoto
                        ' is True.
                        Dim isHidePhoto As Boolean = Modcommon.HIDE_PHOTO <> (Not setting.DisplayOptions.ProfilePicture)
                        ' Unlike its neighbours, this holds the previous favourites state rather
                        ' than a change flag.
                        Dim isFavouriteUsers As Boolean = Modcommon.SHOW_FAVOURITE_USERS
                        Dim isUnFavouriteUsers As Boolean = Modcommon.SHOW_FAVOURITE_USERS <> setting.DisplayOptions.FavouriteTab
                        Dim isRecentUsers As Boolean = Modcommon.SHOW_RECENT_USERS <> setting.DisplayOptions.RecentTab
                        Dim currentWindowView As Modcommon.WindowViewType = Modcommon.WINDOW_VIEW
                        Dim isViewChange As Boolean
                        Dim isCompactView As Boolean = Modcommon.COMPACT_CHAT_VIEW <> setting.DisplayOptions.ChatView

                        Modcommon.HIDE_PHOTO = Not setting.DisplayOptions.ProfilePicture
                        Modcommon.SHOW_FAVOURITE_USERS = setting.DisplayOptions.FavouriteTab
                        Modcommon.SHOW_RECENT_USERS = setting.DisplayOptions.RecentTab
                        ' Reset first so that only the Single case turns it back on.
                        Modcommon.IS_SINGLE_WINDOW_VIEW = False

                        ' Any value other than Popup or Single, including Nothing, falls through
                        ' to Tabbed.
                        Select Case setting.DisplayOptions.WindowView
                            Case "Popup"
                                Modcommon.WINDOW_VIEW = Modcommon.WindowViewType.Popup
                            Case "Single"
                                Modcommon.IS_SINGLE_WINDOW_VIEW = True
                                Modcommon.WINDOW_VIEW = Modcommon.WindowViewType.Single
                            Case Else
                                Modcommon.WINDOW_VIEW = Modcommon.WindowViewType.Tabbed
                        End Select
                        ' Compared after mapping, so an unknown string that resolves to the
                        ' current Tabbed view is not counted as a change.
                        isViewChange = currentWindowView <> Modcommon.WINDOW_VIEW

                        Modcommon.COMPACT_CHAT_VIEW = setting.DisplayOptions.ChatView
                        ' The theme is switched only when the incoming dark mode differs from the
                        ' current one.
                        If OM.Common.Template.IS_DARK_THEME <> setting.DisplayOptions.DarkMode Then
                            Actions.ChangeTheme(setting.DisplayOptions.DarkMode)
                        End If

                        ' The new WindowView string is passed through as received, not as the
                        ' mapped enum.
                        Actions.ApplyDisplayOptionChanges(isHidePhoto, isFavouriteUsers, isUnFavouriteUsers, isRecentUsers, isViewChange, setting.DisplayOptions.WindowView, isCompactView)
                    End If
                End If
            End If
            ' Only appearance and display keys go through SaveSettings; the list-based sections
            ' were already written above.
            If changedSettings.Count > 0 Then Modcommon.OMDB.SaveSettings(changedSettings)
            ' checkDevice is False because this is already the applied GET result, so its date is
            ' stored without a session check.
            SaveClientSettingsSyncDate(m, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' checkDevice is True for ADD-style messages from Process and False after UpdateClientSettings
    ''' has applied a GET.
    ''' </summary>
    Private Shared Sub SaveClientSettingsSyncDate(ByVal m As OM.Packet.protocol.client.Message, Optional ByVal checkDevice As Boolean = True)
        Try
            If checkDevice Then
                ' A session id that differs from this client's marks the change as coming from
                ' another session. The client then requests the full settings with its stored date
                ' and does not record the new one. A message with no sessionid is treated as its
                ' own.
                If m.HasAttribute("sessionid") AndAlso
                    (m.GetAttribute("sessionid") <> ExClient.Client().SessionID) Then
                    RequestClientSettings()
                    Exit Sub
                End If
            End If

            Dim syncdate As String = m.GetAttribute("syncdate")
            ' Without a date there is nothing to store, and the previous date is kept.
            If String.IsNullOrEmpty(syncdate) Then Exit Sub
            ' When a syncdate2 attribute is present and equals syncdate, the stored date is left
            ' unchanged.
            If m.HasAttribute("syncdate2") AndAlso
               (m.GetAttribute("syncdate2") = syncdate) Then
                Exit Sub
            End If
            ' This becomes the syncdate that RequestClientSettings sends on its next GET.
            Modcommon.OMDB.SaveSettingstoDB("ClientSettingsSyncDate", syncdate)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
