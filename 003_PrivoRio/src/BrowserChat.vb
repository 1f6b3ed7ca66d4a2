' Pairs one chat key with its ChatMaster form and ExtendsChatArgs, and drives that form's setup.
' AddTab adds the form as a web chat tab, LoadInitMessages fills its history and hooks scrolling,
' and LoadSettings applies notification, acknowledgement and snooze state. ChatForm and
' ExtendsArgs must be assigned before any of these is called.
Imports OM.Common

Public Class BrowserChat
    Public Key As String
    Public ChatForm As ChatMaster
    Public IsActive As Boolean
    Public ExtendsArgs As New ExtendsChatArgs

    Public Sub New()

    End Sub
    Public Sub AddTab(isActive As Boolean)
        ' Like the other methods here, an error while adding the tab is logged.
        Try
            Modcommon.ICHAT_TABS.AddWebChatTab(ChatForm, ExtendsArgs, isActive)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    '' display old messages for active chat
    Public Sub LoadInitMessages(isActive As Boolean, Optional noScrolling As Boolean = False)
        Try
            '' group chat doesn't use display intial message load approach
            If ExtendsArgs.IsGroupChat AndAlso ExtendsArgs.IsPluginGroupChat = False Then
                ChatForm.GetGroupChatLogforRecentTab(ExtendsArgs)
            Else
                ChatForm.DisplayInitialMessage(ExtendsArgs, isActive, noScrolling)
                ChatForm.InsertTopLoadingImage(ExtendsArgs)
            End If
            ' Runs after either branch, so the scroll listener script is registered for every kind
            ' of chat.
            ChatForm.webChat.Document.InvokeScript("setScrollListener")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub LoadSettings()
        Try


            If ExtendsArgs.IsChatRoom Then
                ExtendsGroupChat.SetChatRoomNotification(ExtendsArgs)
                ICHAT_TABS.ChangeNotificationImage(ChatForm, ExtendsArgs)
            End If

            ExtendsGroupChat.SetGroupChatSettingsInInterval(ChatForm, ExtendsArgs)
            ICHAT_TABS.ShowAckIcon(ChatForm, ExtendsArgs)


            If CollectionHelper.CheckSnoozeExists(ExtendsArgs.Key) Then
                ' The flag is only ever set here, not cleared, so a chat already marked as snoozed
                ' stays snoozed.
                ExtendsArgs.IsSnooze = True
                ICHAT_TABS.ChangeSnoozeImage(ChatForm, ExtendsArgs)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
