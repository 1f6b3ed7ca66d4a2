' Implements the plugin host contract on the main form, so plugins can reach the chat client
' through one object. Most members either read a shared Modcommon setting, forward to a helper
' such as PluginServices, Actions, BrowserHelper or ICHAT_TABS, or post work to the UI thread with
' BeginInvoke. Posted calls return to the plugin at once and run later on the form's message loop,
' so their own exceptions never reach the surrounding Try. Nearly every member wraps its body in
' Try/Catch and logs through OM.Common.Func.LogData. A Function whose Catch runs without a Return
' yields the type's default value: False, 0 or Nothing.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.HtmlElement

Imports Microsoft.VisualBasic.PowerPacks
Imports OM.Client
Imports OM.Packet
Imports OM.RD
Imports OM.DragDrop
Imports OM.Common
Imports OM.OMDB
Imports OM.File
Imports OM.User
Imports System.Web
Imports OM
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports OM.Plugin


Imports Microsoft

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Plugin Host"
    ''' <summary>
    ''' Compares the current user count with a fixed threshold of 500, inclusive: 499 users gives
    ''' False, 500 or more gives True; a failing count is logged and yields False.
    ''' </summary>
    Public Function IsMaxUsersExtended() As Boolean Implements IPluginHost.IsMaxUsersExtended
        Try
            Return UserCollection.GetUsersCount() >= 500
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Create flash window
    ''' </summary>
    ''' <param name="hwnd">HWND</param>
    Sub FlashWindow(ByVal hwnd As IntPtr) Implements IPluginHost.FlashWindow
        Try
            ' Flashing is posted to the UI thread and the plugin does not wait, while
            ' StopFlashWindow below calls FlashWin directly on the caller's thread.
            BeginInvoke(Sub() FlashWin.FlashWindowEx(hwnd))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stop flash window
    ''' </summary>
    ''' <param name="hwnd">HWND</param>
    Sub StopFlashWindow(ByVal hwnd As IntPtr) Implements IPluginHost.StopFlashWindow
        Try
            FlashWin.StopWin(hwnd)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Function GetExtensionImgUrl(ByVal fileUrl As String) As String Implements IPluginHost.GetExtensionImgUrl
        Try
            ' Passes the file URL through unchanged; any exception is logged and the caller
            ' receives Nothing instead of an image string.
            Return ImageHandler.GetExtensionImgString(fileUrl)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Get close inactive chat parameter
    ''' </summary>
    ''' <returns>true if close inactive chat input</returns>
    Public Function IsCloseInactiveChat() As Boolean Implements IPluginHost.IsCloseInactiveChat
        Try
            ' A thrown exception yields False here and 0 in the minutes getter below, both
            ' indistinguishable from a real setting value.
            Return Modcommon.CLOSE_INACTIVE_CHAT
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Get closeinactive chat min parameter
    ''' </summary>
    ''' <returns>close inactive chat min</returns>
    Public Function IsCloseInactiveChatMin() As Integer Implements IPluginHost.IsCloseInactiveChatMin
        Try
            Return Modcommon.CLOSE_INACTIVE_CHAT_MIN
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Need to open a plugin if it is active, else open a community search
    ''' </summary>
    ''' <param name="key">Plugin Key</param>
    ''' <returns>Boolean</returns>
    Function IsActivePluginInDetail(ByVal key As String) As Boolean Implements IPluginHost.IsActivePluginInDetail
        Try
            ' Looks up the plugin key of whichever chat tab is active and compares it to the given
            ' key case-sensitively; any failure in the lookup or comparison is logged and reported
            ' as False.
            Return Modcommon.PluginKey(Modcommon.ICHAT_TABS.GetActiveChatKey).Equals(key)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Sub AlertNewPluginMessage(ByVal key As String, ByVal message As String)
        Try
            ' Only the key reaches NewMessage.AlertPluginNewMessage; the alert runs later on the
            ' UI thread.
            Me.BeginInvoke(Sub() NewMessage.AlertPluginNewMessage(key))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Beign Invoke in an Owner of Main Form
    ''' </summary>
    Sub PluginBeignInvoke(ByVal invokeKey As String) Implements IPluginHost.PluginBeignInvoke
        Try
            ' The invoke key is captured by the lambda and handed to OMPluginHost once the UI
            ' thread processes the posted call.
            Me.BeginInvoke(Sub() OMPluginHost.OMPluginHostInvoked(invokeKey))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Check If last plugin window is active, else create or activate it.
    ''' </summary>
    Public Function IsActivePluginWindow(ByVal hwnd As IntPtr) As Boolean Implements IPluginHost.IsActivePluginWindow
        Try
            ' The check is posted and runs later on the UI thread, so its outcome is not returned
            ' here; IsActiveDirectPluginWindow is the synchronous counterpart for plugins creating
            ' windows off the UI thread.
            Me.BeginInvoke(Sub() OMPluginHost.IsActivePluginWindow(hwnd))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Check Active Plugin Window
    ''' Use this function as plugin is creating window outside of Beginvoke
    ''' </summary>
    ''' <param name="hwnd">Window Handle</param>
    ''' <returns>true if Plugin is active</returns>
    ''' <remarks>true if Plugin is active</remarks>
    Public Function IsActiveDirectPluginWindow(ByVal hwnd As IntPtr) As Boolean Implements IPluginHost.IsActiveDirectPluginWindow
        Try
            ' Converts the handle to Long for WinMod and answers immediately on the calling
            ' thread, without going through BeginInvoke.
            Return WinMod.IsActiveWindow(CLng(hwnd))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Set value to register
    ''' </summary>
    ''' <param name="regSection">Module Key Name: start with k, with name matched the plugin name</param>
    ''' <param name="name">Module Value</param>
    ''' <param name="value">Value</param>
    Sub SetValueToRegistry(ByVal regSection As String, ByVal name As String, ByVal value As Object) Implements IPluginHost.SetValueToRegistry
        Try
            ' regSection and name go to RegistryHelper as given; per the parameter notes, the
            ' section should match the plugin name.
            RegistryHelper.SetValue(regSection, name, value)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Get value from register
    ''' </summary>
    ''' <param name="regSection">Module Key Name: start with k, with name matched the plugin name</param>
    ''' <param name="name">Module Value</param>
    ''' <param name="defaultValue">Return Value if not found</param>
    ''' <returns>Object</returns>
    Function GetValueFromRegistry(ByVal regSection As String, ByVal name As String, ByVal defaultValue As Object) As Object Implements IPluginHost.GetValueFromRegistry
        Try
            ' defaultValue only applies when RegistryHelper finds nothing; if RegistryHelper
            ' throws, the result is Nothing rather than defaultValue.
            Return RegistryHelper.GetValue(regSection, name, defaultValue)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Get width of Main form instead of me.location
    ''' use in community search for GliderWindow
    ''' </summary>
    ''' <returns>Width</returns>
    Public Function GetMainWindowWidth() As Integer Implements IPluginHost.GetMainWindowWidth
        ' Reads the form's properties directly with no Try or BeginInvoke, so it is called from
        ' the plugin's own thread.
        Return Me.Width
    End Function
    ''' <summary>
    ''' Get Size of Main Window
    ''' </summary>
    ''' <returns>size</returns>
    Public Function GetMainWindowSize() As System.Drawing.Size Implements OM.Plugin.IPluginHost.GetMainWindowSize
        ' Builds the size from the current width and height, e.g. an 800 by 600 form yields
        ' Size(800, 600).
        Return New Size(Me.Width, Me.Height)
    End Function
    ''' <summary>
    ''' Return location of main window
    ''' </summary>
    Public Function GetMainWindowLocation() As System.Drawing.Point Implements OM.Plugin.IPluginHost.GetMainWindowLocation
        Return Me.Location
    End Function
    ''' <summary>
    ''' Return Chat Default View (Separate Chat Window View)
    ''' </summary>
    ''' <returns>true if default view is used</returns>
    ''' <remarks>true if default view is used</remarks>
    Public Function GetDefaultView() As Boolean Implements IPluginHost.GetDefaultView
        ' DEFAULTVIEW also gates MoveToNextTab below, so plugins see the same flag that decides
        ' tab navigation.
        Return Modcommon.DEFAULTVIEW
    End Function
    ''' <summary>
    ''' Return chat view type is compact.
    ''' </summary>
    ''' <returns>true if compact</returns>
    ''' <remarks>true if compact</remarks>
    Public Function GetCompactChatView() As Boolean Implements OM.Plugin.IPluginHost.GetCompactChatView
        Return Modcommon.COMPACT_CHAT_VIEW
    End Function
    ''' <summary>
    ''' Server is higher 1.9.17
    ''' </summary>
    ''' <returns>true/false</returns>
    Function IsAbove1_9_17Server() As Boolean Implements OM.Plugin.IPluginHost.IsAbove1_9_17Server
        ' Returns a flag already held in Modcommon; nothing here queries the server.
        Return Modcommon.Is_Above_1_9_17_Server
    End Function
    ''' <summary>
    ''' Server is higher 1.9.33
    ''' </summary>
    ''' <returns>true/false</returns>
    Public Function IsAbove1_9_33Server() As Boolean Implements OM.Plugin.IPluginHost.IsAbove1_9_33Server
        Return Modcommon.Is_Above_1_9_33_Server
    End Function
    ''' <summary>
    ''' Change Language Text for any text
    ''' </summary>
    ''' <param name="text">key or english text</param>
    ''' <returns>update text after changing language</returns>
    Public Function ConvertTextLanguage(ByVal text As String) As String Implements IPluginHost.ConvertTextLanguage
        Try
            ' Delegates the lookup to Modcommon; on failure the caller gets Nothing, not the
            ' original text.
            Return Modcommon.ChangeLanguageForText(text)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Change language text to English Text
    ''' </summary>
    ''' <param name="text">language text</param>
    ''' <returns>return english text</returns>
    Public Function ConvertEnglishTextLanguage(ByVal text As String) As String Implements IPluginHost.ConvertEnglishTextLanguage
        Try
            Return Modcommon.ChangeEnglishText(text)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Language Resource count
    ''' </summary>
    ''' <returns>Language Collection Count</returns>
    Public Function LanguageCount() As Integer Implements IPluginHost.LanguageCount
        ' Counts the entries loaded in Util.LanguageText, so it is 0 until language resources are
        ' present.
        Return Util.LanguageText.Count
    End Function
    Public Function IsRightSidePluginEnabled() As Boolean Implements IPluginHost.IsRightSidePluginEnabled
        Try
            ' The right-side plugin area counts as enabled exactly when the second panel of
            ' stcCenter is not collapsed.
            Return Not stcCenter.Panel2Collapsed
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Add new Regex Message for PluginReplaceMessage
    ''' </summary>
    ''' <param name="key">Unique key for plugin</param>
    ''' <param name="regex">Regex Message</param>
    ''' <param name="delegatePluginMessage">Delegate To Message funcion</param>
    Public Sub AddPluginReplaceMessage(ByVal key As String, ByVal regex As String, ByVal delegatePluginMessage As OpenPluginMessage) Implements IPluginHost.AddPluginReplaceMessage
        Try
            ' The key identifies the registration so RemovePluginReplaceMessage can later drop the
            ' same regex and delegate.
            PluginReplaceMessage.AddRegex(key, regex, delegatePluginMessage)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Remove Plugin Regex Message
    ''' </summary>
    ''' <param name="key">unique key</param>
    Public Sub RemovePluginReplaceMessage(ByVal key As String) Implements IPluginHost.RemovePluginReplaceMessage
        Try
            PluginReplaceMessage.RemoveRegex(key)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send Message to User
    ''' </summary>
    ''' <param name="m">message</param>
    Sub SendMessage(ByVal m As OM.Packet.protocol.client.Message) Implements IPluginHost.SendMessage
        Try
            ' The message object is captured by the lambda and sent from the UI thread after this
            ' method has already returned.
            Me.BeginInvoke(Sub() Actions.SendMessage(m))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Send Message to User
    ''' </summary>
    ''' <param name="elements">Message Collections</param>
    Sub SendMessage(ByVal elements As Queue(Of OM.Packet.protocol.client.Message)) Implements IPluginHost.SendMessageCollection
        Try
            ' Same posting pattern as the single-message overload, with the whole queue handed to
            ' Actions.SendMessage in one call.
            Me.BeginInvoke(Sub() Actions.SendMessage(elements))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Send Message To My Plugin
    ''' </summary>
    ''' <param name="pluginName">Plugin Name</param>
    ''' <param name="m">Message</param>
    Sub SendMessageToMyPlugin(ByVal pluginName As String, ByVal m As OM.Packet.protocol.client.Message) Implements IPluginHost.SendMessageToMyPlugin
        Try
            ' Runs synchronously on the caller's thread, unlike SendMessage, which is posted
            ' through BeginInvoke.
            PluginServices.SendMessageToPlugin(pluginName, m)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Sub ShowReplyMessage(ByVal userID As Long, ByVal replyMessageID As String, ByVal message As String, ByVal messageDate As String) Implements IPluginHost.ShowReplyMessage
        Try
            ' The message text is HTML-escaped inside the posted lambda, so escaping also happens
            ' on the UI thread; the IDs and date pass through unchanged.
            Me.BeginInvoke(Sub() PluginReply.ShowReplyMessage(userID, replyMessageID, TextHandler.EscapeHTML(message), messageDate))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Remove User From Group Chat"
    Sub RemoveUserFromGroupChat(ByVal key As String, ByVal name As String) Implements IPluginHost.RemoveUserFromGroupChat
        Try
            ' Removal is posted to the UI thread, so BrowserHelper updates the group chat after
            ' the plugin call returns.
            Me.BeginInvoke(Sub() BrowserHelper.RemoveUserFromGroupChat(key, name))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Add Users To Group Chat"
    Sub AddUsersToGroupChat(ByVal groupKey As String, ByVal inviteUsers As String) Implements IPluginHost.AddUsersToGroupChat
        Try
            ' A null or empty invite list ends the call before anything is posted.
            If String.IsNullOrEmpty(inviteUsers) Then Exit Sub
            Me.BeginInvoke(Sub() BrowserHelper.AddUsersToGroupChat(groupKey, inviteUsers))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub
#End Region
#Region "Request Denied User From Plugin"
    Public Sub RequestDeniedUser(ByVal userID As Long, ByVal pluginDelegate As PluginArgDelegate, Optional ByVal messageID As String = "") Implements IPluginHost.RequestDeniedUser
        Try
            ' Without a caller-supplied ID, one is built as a unique alphanumeric prefix, an
            ' underscore and the user ID, e.g. user 42 gives "<unique>_42".
            If String.IsNullOrEmpty(messageID) Then messageID = String.Format("{0}_{1}", OM.Common.Func.GetUniqueAlphaNumericID, userID)
            ' The delegate is stored under messageID, and that same ID is passed into the vCard
            ' request below, tying the request to the stored delegate.
            ToDoDelegateArgTask.AddPluginDelegate(messageID, pluginDelegate)

            ' The target address is the user ID joined with "@" to the server key derived from the
            ' client's own user key, e.g. 42 becomes "42@" plus that key.
            Actions.RequestFilterVCard(String.Format("{0}@{1}", userID, Modcommon.ServerKey(ExClient.Client().UserKey)), False, False, False, False, False, True, False, False, False, False, messageID, "", False, False, "")

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Get New Users after login"
    Public Function GetNewRecentUserKeys() As String() Implements IPluginHost.GetNewRecentUsersKeys
        Return NewRecentUsersHelper.GetRecentUserKeys
    End Function
#End Region
#Region "Update In Plugin Group Chat"
    Public Sub UpdateInPluginGroupChat(ByVal key As String, ByVal type As String, ByVal value As String, Optional arg1 As String = "") Implements IPluginHost.UpdateInPluginGroupChat
        Try
            ' A null type is turned into an empty string so ToUpper cannot throw; it then matches
            ' no Case and nothing happens.
            If type Is Nothing Then type = String.Empty
            Dim ea As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)
            ' Both the extended arguments and the chat form must exist for the key; if either is
            ' missing, the update is silently skipped.
            If ea Is Nothing Then Exit Sub
            Dim cf As ChatMaster = ICHAT_TABS.GetChatForm(key)
            If cf Is Nothing Then Exit Sub
            ' Matching is on the upper-cased type, so "assignee" and "Status" are accepted too.
            Select Case type.ToUpper
                Case "ASSIGNEE"
                    Dim refName As String = String.Empty
                    Dim userID As Long
                    ' TryParse leaves userID at 0 for non-numeric input, so the script is called
                    ' with an empty refName.
                    Long.TryParse(value, userID)
                    If userID > 0 Then
                        Dim user = UserCollection.GetUser(userID)
                        If user IsNot Nothing Then
                            Dim profileImg As String = HtmlHelper.GetUserImagePathOnly(user, "", False, False)
                            ' The image path fills placeholder {1} and the HTML-escaped user name
                            ' fills {0}, giving the image tag followed by the name.
                            refName = String.Format("<img src=""{1}"" /> {0}", TextHandler.EscapeHTML(user.Name), profileImg)
                        End If
                    End If
                    ' The page script is invoked directly on the caller's thread; SetOboStatus, by
                    ' contrast, posts its script call through BeginInvoke.
                    cf.webChat.Document.InvokeScript("changetaskassignee", {key, refName})
                Case "STATUS"
                    ' arg1 defaults to an empty string when the caller omits it, and it is passed
                    ' to the script as the third argument.
                    cf.webChat.Document.InvokeScript("changetaskstatus", {key, value, arg1})
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Check Role"
    Public Function IsAmAdmin() As Boolean Implements IPluginHost.IsAmAdmin
        Return ExClient.Client().IsAdmin
    End Function
    Public Function IsAmManager() As Boolean Implements IPluginHost.IsAmManager
        Return ExClient.Client().IsManager
    End Function
    Public Function IsAmManagerForAll() As Boolean Implements IPluginHost.IsAmManagerForAll
        ' Admins always qualify; a manager qualifies only while IS_MANAGER_FOR_ALL is set.
        Return ExClient.Client().IsAdmin OrElse (ExClient.Client().IsManager AndAlso IS_MANAGER_FOR_ALL)
    End Function
    Public Function IsAmNewUser() As Boolean Implements IPluginHost.IsAmNewUser
        Return Modcommon.AM_NEW_USER
    End Function
#End Region

#Region "Enabled Create Groupchat"
    ''' <summary>
    ''' Return true if create Groupchat is enabled.
    ''' </summary>
    ''' <returns>true if Create Groupchat is enabled by Admin</returns>
    ''' <remarks>true if Create Groupchat is enabled by Admin</remarks>
    Public Function IsCreateGroupchatEnabled() As Boolean Implements OM.Plugin.IPluginHost.IsCreateGroupchatEnabled
        Try
            Return Modcommon.ENABLED_CREATE_GROUPCHAT
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Return true if Task is available for chat
    ''' </summary>
    ''' <returns>true if Task is available for chat</returns>
    ''' <remarks>true if Task is available for chat</remarks>
    Public Function IsTaskEnabled() As Boolean Implements OM.Plugin.IPluginHost.IsTaskEnabled
        Try
            Return PluginServices.IsTaskPluginEnabled
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Return true if mail is available for chat
    ''' </summary>
    ''' <returns>true if mail is available for chat</returns>
    ''' <remarks>true if mail is available for chat</remarks>
    Public Function IsMailEnabled() As Boolean Implements OM.Plugin.IPluginHost.IsMailEnabled
        Try
            Return PluginServices.IsMailPluginEnabled
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

#End Region
#Region "Set Global Announcement"
    Sub GroupAnnouncement(ByVal val As Boolean) Implements IPluginHost.GroupAnnouncement
        Try
            ' The setting is persisted before the in-memory flag changes, so a later exception
            ' still leaves both updated.
            Modcommon.OMDB.SaveSettings(New OM.OMDB.DTO.Settings With {.Type = "GroupAnnouncements", .Value = val})
            Modcommon.IS_GROUP_ANNOUNCEMENTS = val
            ' The form owning the first announcement key is the one whose plugin panel is cleared
            ' and whose page receives every close call below.
            Dim cf As ChatMaster = Modcommon.GetChatForm(Util.AnnouncementForms.Keys(0))
            If cf.pnlPluginContainer IsNot Nothing Then cf.pnlPluginContainer.Controls.Clear()
            ' Announcements counted as new by IsNewAnnouncement are left untouched; every other
            ' announcement tab is removed from the tab collection and closed in the page.
            For Each key In Util.AnnouncementForms.Keys
                Dim pd = Util.AnnouncementForms(key)
                If Not (Modcommon.IsNewAnnouncement(pd)) Then
                    Modcommon.ICHAT_TABS.RemoveBrowserChatCollection(pd.Key)
                    cf.webChat.Document.InvokeScript("closechattabheader", New String() {pd.Key, OM.Common.Func.CBit(IS_SINGLE_WINDOW_VIEW)})
                End If
            Next
            ' A second pass reopens each tab only after all were closed, so every tab is rebuilt
            ' under the new group setting.
            For Each key In Util.AnnouncementForms.Keys
                Dim pd = Util.AnnouncementForms(key)
                If Not (Modcommon.IsNewAnnouncement(pd)) Then ShowDetailScreen(pd, String.Empty, pd.Key, False, False)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Function GetGroupAnnouncement() As Boolean Implements OM.Plugin.IPluginHost.GetGroupAnnouncement
        Return Modcommon.IS_GROUP_ANNOUNCEMENTS
    End Function
#End Region
#Region "AutoPlay Announcement"
    Sub AutoPlayAnnouncement(ByVal val As Boolean) Implements IPluginHost.AutoPlayAnnouncement
        Try
            ' Same order as GroupAnnouncement: persist first, then update the cached flag, with no
            ' tabs rebuilt.
            Modcommon.OMDB.SaveSettings(New OM.OMDB.DTO.Settings With {.Type = "AutoPlayAnnouncement", .Value = val})
            Modcommon.IS_AUTO_PLAY_ANNOUNCEMENT = val
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function GetAutoPlayAnnouncement() As Boolean Implements OM.Plugin.IPluginHost.GetAutoPlayAnnouncement
        Return Modcommon.IS_AUTO_PLAY_ANNOUNCEMENT
    End Function
#End Region
#Region "Closed Me Only"
    Sub ClosedMeOnly(ByVal key As String) Implements IPluginHost.ClosedMeOnly
        Try
            Dim ea As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(key)
            ' Only marks the tab's arguments; if no tab exists for the key, the call does nothing.
            If ea IsNot Nothing Then ea.IsCloseMeOnly = True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Save File On Server"
    Public Function IsSaveFileOnServer() As Boolean Implements IPluginHost.IsSaveFileOnServer
        Return Modcommon.SAVE_FILE_ON_SERVER
    End Function
#End Region
#Region "Is IE9 Above"
    Public Function IsIE9Above() As Boolean Implements IPluginHost.IsIE9Above
        Try
            ' The comparison is strict, so version 9 yields False and 10 or higher yields True.
            Return Modcommon.IE_VERSION > 9
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "Emoji Symbol To Image"
    Public Function ConvertEmojiSymbolToImage(ByVal htm As String) As String Implements IPluginHost.ConvertEmojiSymbolToImage
        Try
            Return Modcommon.ReplaceEmojiSymbolToImage(htm)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "FilterUser Vs Plugin"
    Public Sub RequestFilterUsers(ByVal pluginID As String, ByVal users As String) Implements IPluginHost.RequestFilterUsers
        Try
            ' Requests vCards for the plugin's user list under the current user's own key, with no
            ' message ID and the plugin ID as the final argument.
            Actions.RequestFilterVCard(ExClient.Client().UserKey, False, True, False, True, True, True, False, True, True, True, "", users, False, True, pluginID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Get Emoji Path"
    Public Function GetEmojiPath() As String Implements IPluginHost.GetEmojiPath
        Try
            Return Modcommon.EMOJIIMGPATH
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "Get SessionID"
    Public Function GetSessionID() As String Implements IPluginHost.GetSessionID
        Return ExClient.Client().SessionID
    End Function
#End Region
#Region "Get Single Window View"
    Public Function GetSingleWindowView() As Boolean Implements IPluginHost.GetSingleWindowView
        Try
            Return Modcommon.IS_SINGLE_WINDOW_VIEW
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "Embed Img To Source Path"
    Public Function GetEmbedImageToSourcePath(ByVal sourceName As String, ByVal sourceDarkName As String, ByVal displayName As String, ByVal displayDarkName As String) As String Implements IPluginHost.GetEmbedImageToSourcePath
        Try
            ' Both names are resolved against their dark variants before embedding, choosing
            ' between light and dark images.
            Return HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage(sourceName, sourceDarkName), Modcommon.GetTemplateValue(displayName, displayDarkName))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    Public Function GetEmbedImageToSourcePath(ByVal sourceName As String, ByVal displayName As String) As String Implements IPluginHost.GetEmbedImageToSourcePath
        Try
            ' This overload takes no dark variants: the source comes from GetResourceImage and
            ' displayName is used as given.
            Return HtmlHelper.EmbedImageToSourcePath(Modcommon.GetResourceImage(sourceName), displayName)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "Move To Next Tab"
    Sub MoveToNextTab() Implements IPluginHost.MoveToNextTab
        Try
            ' Tabs advance only in the default view and only when some chat is active; otherwise
            ' the call is ignored.
            If Modcommon.DEFAULTVIEW AndAlso Not String.IsNullOrEmpty(Modcommon.ICHAT_TABS.GetActiveChatKey) Then
                Dim currentChatForm As ChatMaster = BrowserHelper.GetChatForm
                If currentChatForm IsNot Nothing Then currentChatForm.MoveToNextTab()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reset Move Tab Notification after a message is shown
    ''' </summary>
    Sub ResetMoveTabNotification() Implements IPluginHost.ResetMoveTabNotification
        Try
            ' Depends on single-window view rather than DEFAULTVIEW, with the same active-chat
            ' requirement as MoveToNextTab.
            If Modcommon.IS_SINGLE_WINDOW_VIEW AndAlso Not String.IsNullOrEmpty(Modcommon.ICHAT_TABS.GetActiveChatKey) Then
                Dim currentChatForm As ChatMaster = BrowserHelper.GetChatForm
                If currentChatForm IsNot Nothing Then currentChatForm.SingleViewDisplayNewMessageNotification()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Change Tab Image"
    Sub ChangeTabImage(ByVal key As String, ByVal imgPath As String) Implements IPluginHost.ChangeTabImage
        Try
            ' Sends an empty title together with the new image path to ChangeTabTitleAndImage.
            Modcommon.ICHAT_TABS.ChangeTabTitleAndImage(key, String.Empty, imgPath)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Is Workflow Enabled"
    Public Function IsWorkflowEnabled() As Boolean Implements OM.Plugin.IPluginHost.IsWorkflowEnabled
        Try
            Return Modcommon.IS_WORKFLOW_ENABLED
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "AI Assistant can use for auto replies to incoming messages"
    Public Function IsAIAssistantsAllowed() As Boolean Implements IPluginHost.IsAIAssistantsAllowed
        Try
            Return Modcommon.ALLOW_AI_ASSISTANTS
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "Get CustomAuthMessage"
    Public Function GetCustomAuthMessage() As String Implements IPluginHost.GetCustomAuthMessage
        Try
            ' A new SaslHandler is created on each call and fed the current client's stored
            ' credentials, AD name and device ID.
            Return New OM.Client.SaslHandler().CustomAuthMessage(_xClient.Username, _xClient.Password, _xClient.AccessKey, _xClient.ADName, True, _xClient.DeviceID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "View Log Request"
    Public Sub OpenViewLog(Optional ByVal startDate As DateTime = #1/1/1900#, Optional ByVal endDate As DateTime = #1/1/1900#, Optional ByVal messageID As String = "") Implements IPluginHost.OpenViewLog
        Try
            ' Both dates default to the same literal, so omitted bounds reach OpenViewLogForm as
            ' equal values alongside an empty message ID.
            Actions.OpenViewLogForm(Nothing, "", "", False, False, False, False, startDate, endDate, messageID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Set ObO Status"
    Public Sub SetOboStatus(ByVal isConnected As Boolean) Implements IPluginHost.SetOboStatus
        Try
            Console.WriteLine(String.Format("*** SetOboStatus: {0}", isConnected))
            ' The flag is stored before the tab lookup, so it changes even when no Obo tab is
            ' open.
            Modcommon.IS_OBO_CONNECTED = isConnected
            ' The plugin group chat key is built from the "Obo" name; both lookups use the same
            ' key and must succeed before the script runs.
            Dim ea As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(OM.Plugin.Func.GetPluginGroupChatKey("Obo", ""))
            If ea Is Nothing Then Exit Sub
            Dim cf As ChatMaster = Modcommon.ICHAT_TABS.GetChatForm(OM.Plugin.Func.GetPluginGroupChatKey("Obo", ""))
            If cf Is Nothing Then Exit Sub
            ' The script call is posted to the UI thread, passing the tab's user ID and the
            ' connection flag converted through CBit.
            Me.BeginInvoke(Sub() cf.webChat.Document.InvokeScript("setoboid", {ea.UserID, OM.Common.Func.CBit(isConnected)}))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "ObO Enabled"
    Public Function IsOboEnabled() As Boolean Implements IPluginHost.IsOboEnabled
        Try
            Return PluginServices.IsOboPluginEnabled
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
#End Region
#Region "Update Plugin"
    Public Sub UpdatePlugin(ByVal pluginName As String, ByVal key As String) Implements IPluginHost.UpdatePlugin
        Try
            ' Only the "Obo" plugin name has handling; any other name leaves the call with no
            ' effect.
            Select Case pluginName
                Case "Obo"
                    ' The AI chat list is refreshed only when the key does not belong to an Obo
                    ' chat.
                    If Not OM.Plugin.Func.IsOboChat(key) Then frmUsers.RefreshAIChats()
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

End Class
