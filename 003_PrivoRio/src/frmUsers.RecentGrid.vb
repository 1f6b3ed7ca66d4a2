Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Web
Imports OM.User
Imports OM.Common
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.IO
Imports OM.Directory
Imports OM.Client
Imports OM.User.UserHandler
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions.Regex
Imports OM.Directory.KeyboardHook
Imports System.Threading.Thread
Imports OM.Snip
Imports OM.Client.ConnectionManager
Imports System.Media
Imports System.Security.Cryptography
Imports OM.File
Imports System.Data.Common
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports NAudio.Mixer
Imports TextHandlerCommon
Imports OM.User.UserManagement
Imports OM.Plugin
Imports OM.TranslatorData
Imports OM.Drag_Drop
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO
Imports System.Threading.Tasks.Task
Imports System.Runtime.CompilerServices
Imports System.Globalization.CultureInfo
Imports OM.OMDB.Encrypt
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.Entity

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "GROUP CHAT - RECEIVED"

#Region "DECLARE VARIABLES"
    '####################################################################################################
    'DECLARE VARIABLES
    '####################################################################################################

#End Region

#Region "ADD GROUP CHAT INTO RECENT GRID INTERNALLY"

    ''' <summary>
    ''' ADD GROUP CHAT INTO RECENT DATA GRID
    ''' </summary>
    Public Sub AddGroupchatToRecentGrid(ByVal groupChatKey As String,
                                        Optional insert As Boolean = False,
                                        Optional isactive As Boolean = False,
                                        Optional lastmsg As String = "",
                                        Optional isgroupchat As Boolean = False,
                                        Optional ischatroom As Boolean = False,
                                        Optional isoutgoing As Boolean = False,
                                        Optional isvoicecall As Boolean = False,
                                        Optional isFromRecentTab As Boolean = True,
                                        Optional recentLog As RecentLog = Nothing,
                                        Optional gChatUsers As List(Of GroupChatUser) = Nothing,
                                        Optional subLog As UserLog = Nothing,
                                        Optional tabName As String = "",
                                        Optional isRSSingleChat As Boolean = False)
        Try
            If Not RECENT_TAB_SELECTED Then Return
            If Actions.IsOboGroupChat(groupChatKey) Then Return

            Dim userexists As Boolean = False
            Dim tmsgtime As String = String.Empty
            Dim counts = dgvUsers.Rows.Count
            Dim chatRoomName As String = OMLOGDB.CTableName(Now)
            'CHECK IF GROUP CHAT EXISTS
            Dim isFile As Boolean = False
            Dim rcentLog = recentLog
            Dim tname As String = String.Empty
            Dim subjectLog = subLog
            Dim GC_Info As New RecentInfo

            If Not RECENT_TAB_SELECTED Then Return

            If isFromRecentTab Then

                If rcentLog Is Nothing Then rcentLog = OMLOGDB.GetRecentLog(groupChatKey)
                'GET GROUP CHAT NAME FROM DB IF NOT AVAILABLE 
                tname = BrowserHelper.CreateGroupChatTitleFromDB(groupChatKey, gChatUsers)
                If gChatUsers Is Nothing Then
                    subjectLog = OMLOGDB.GetGroupChatSubject(groupChatKey)

                End If
            End If

            GC_Info.isactive = isactive
            GC_Info.lastmsg = lastmsg
            If CollectionHelper.CheckDraftMsgExists(groupChatKey) Then GC_Info.draftmsg = CollectionHelper.GetDraftMsg(groupChatKey)
            GC_Info.isoutgoing = isoutgoing

            If Not rcentLog Is Nothing Then
                GC_Info.MessageUpdatedDate = CDate(rcentLog.CreatedTime)
            End If

            Dim groupchatimage As Image = My.Resources.c_gc
            If Not subjectLog Is Nothing AndAlso Not String.IsNullOrEmpty(subjectLog.FileName) Then
                isFile = True
                Dim filePath As String = Path.Combine(TEMP_PATH, subjectLog.FileName)
                If File.Exists(filePath) Then
                    groupchatimage = ImageHandler.GetProfileImage(filePath, 26, 26)
                End If
            ElseIf PluginServices.IsPluginGroupChat(groupChatKey) Then 'For plugins
                Dim pluginName = PluginServices.GetPluginNameFromKey(groupChatKey)
                Dim pluginProfileImagePath As String = Path.Combine(TEMP_PATH, String.Format("{0}.png", pluginName))
                If File.Exists(pluginProfileImagePath) Then
                    groupchatimage = ImageHandler.GetProfileImage(pluginProfileImagePath, 36, 36)
                    Dim gtabSInfo = PluginServices.GetPluginTabInfo(pluginName, groupChatKey, False)
                    If gtabSInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(gtabSInfo.ChatTabName) Then
                        tname = String.Format("{0} - {1}", OM.Common.Func.HttpHtmlDecode(gtabSInfo.ChatTabName), gtabSInfo.ChatHeader)
                    End If
                End If
            Else
                If Not isRSSingleChat Then
                    Dim gInfo = OMLOGDB.GetGroupChat(groupChatKey, False)
                    Dim checkIsRSSingleChat = If(gInfo IsNot Nothing, gInfo.IsRSSingleChat, False) AndAlso Not String.IsNullOrEmpty(gInfo.Title)
                    If checkIsRSSingleChat Then
                        tabName = OM.Common.Func.HttpHtmlDecode(gInfo.Title)
                        isRSSingleChat = gInfo.IsRSSingleChat
                    End If
                End If

                If isRSSingleChat AndAlso Not String.IsNullOrEmpty(tabName) Then
                    groupchatimage = OM.Common.Modcommon.CropToCircle(ImageHandler.GetProfileImage(HtmlHelper.GetUserImagePathOnly(Nothing, tabName, False, False), 36, 36), 21)
                    tname = tabName
                End If
            End If

            'DEFAULT GROUP HEADING IF ON SAVED IN DB 
            If String.IsNullOrEmpty(tname) Then tname = ChangeLanguageForText("Groupchat")
            GC_Info.cellImg = groupchatimage
            If Not rcentLog Is Nothing Then

                GC_Info.MessageUpdatedDate = CDate(rcentLog.CreatedTime)

                '"IF GROUP CHAT IS NOT UNREAD AND MSG RECEIVED, EXCLUDE INCREMENT"
                If rcentLog.IsUnread AndAlso rcentLog.Type.Equals("R") Then

                    Dim chat As ChatMaster
                    If ICHAT_TABS.IsGroupChatFormExsits(groupChatKey) Then chat = ICHAT_TABS.GetGroupChatForm(groupChatKey)

                    If chat Is Nothing Then
                        GC_Info.Recentcount = True
                    End If

                    GC_Info.NewMessage = rcentLog.IsUnread

                End If

                If AckUnreadMessageCollection.CheckUserExists(groupChatKey) Then
                    GC_Info.NewMessage = True
                End If

                If GC_Info.NewMessage Then
                    NewRecentUsersHelper.AddRecentUser(groupChatKey, False, False)
                Else
                    '"CHECKS IN DATABASE"
                    NewRecentUsersHelper.RemoveRecentUser(groupChatKey)

                End If

                'GET THE LAST MSG
                Dim lmsg = rcentLog.Message.Trim


                If Not String.IsNullOrEmpty(rcentLog.ReplyMessageID) Then
                    lmsg = HtmlHelper.GetChildReplyMessage(lmsg, rcentLog.ReplyMessageID, False, False, CBool(If(rcentLog.IsVotedMessage, True, rcentLog.IsReactedMessage)))
                End If

                lmsg = FormatLastMessage(rcentLog, lmsg)
                If isFile Then
                    lmsg = RegexHelper.RemoveHTMLTag(rcentLog.Message.Trim, True)
                    If lmsg.Contains(vbCrLf) Then
                        lmsg = lmsg.Split(vbCr).First.Replace(vbLf, "")
                    End If
                Else
                    If lmsg.Contains(vbCrLf) Then
                        lmsg = lmsg.Split(vbCr).Last.Replace(vbLf, "")
                    End If
                End If
                If lmsg.Length > 30 Then
                    lmsg = Strings.Left(lmsg, 30)
                End If


                If Not IS_WINDOWS_10 Then
                    lmsg = Emojicss.ReplaceEmojiToCode(lmsg)
                End If


                GC_Info.lastmsg = lmsg


                'LAST MSG WITH FILE NAME
                If rcentLog.IsFile Then
                    If Not lmsg.StartsWith(rcentLog.FromName & ": ") Then
                        lmsg = rcentLog.FromName & ": " & rcentLog.FileName
                    End If
                    If lmsg.Length > 30 Then
                        lmsg = Strings.Left(lmsg, 30)
                    End If
                    GC_Info.lastmsg = lmsg
                End If


                'GET THE DRAFT MSG
                If CollectionHelper.CheckDraftMsgExists(groupChatKey) Then GC_Info.draftmsg = CollectionHelper.GetDraftMsg(groupChatKey)

            Else
                '"NEW MESSAGE ATTRIBUTE, INCLUDES INCOMING AS WELL AS OUTGOING MESSAGES"
                '"WE ARE NOT INCREMENTING NEW MSG COUNT FOR OUTGOIING MSG WITHOUT LASTMSG & WHEN THE USERS TAB IS ACTIVE"
                If Not isactive AndAlso Not isoutgoing AndAlso Not lastmsg.Equals("") Then
                    GC_Info.NewMessage = True
                    GC_Info.incoming = True
                Else
                    GC_Info.NewMessage = False
                    GC_Info.incoming = False
                End If

                If GC_Info.NewMessage Then
                    NewRecentUsersHelper.AddRecentUser(groupChatKey, False, False)
                Else
                    NewRecentUsersHelper.RemoveRecentUser(groupChatKey)
                End If
                Dim lmsg = lastmsg
                If isFile Then
                    lmsg = RegexHelper.RemoveHTMLTag(lmsg, True)
                    If lmsg.Contains(vbCrLf) Then
                        lmsg = lmsg.Split(vbCr).First.Replace(vbLf, "")
                    End If
                Else
                    If lmsg.Contains(vbCrLf) Then
                        lmsg = lmsg.Split(vbCr).Last.Replace(vbLf, "")
                    End If
                End If
                If lmsg.Length > 30 Then
                    lmsg = Strings.Left(lmsg, 30)
                End If
                If Not IS_WINDOWS_10 Then
                    lmsg = Emojicss.ReplaceEmojiToCode(lmsg)
                End If
                GC_Info.lastmsg = lmsg


                'GET THE DRAFT MSG
                If CollectionHelper.CheckDraftMsgExists(groupChatKey) Then GC_Info.draftmsg = CollectionHelper.GetDraftMsg(groupChatKey)
            End If

            GC_Info.cellImg = groupchatimage
            RecentCollection.Add(groupChatKey, GC_Info)

            AddUserToDataTable(tname, "GC", UserStatus.None, groupChatKey, "Group chat", "", "", False, True, insert, 0)

        Catch ex As Exception
            LogData("AddGroupchatToRecentGrid", ex)
        End Try
    End Sub

#End Region

#Region "ADD AI CHAT INTO RECENT GRID INTERNALLY"

    ''' <summary>
    ''' ADD AI CHAT INTO RECENT DATA GRID
    ''' </summary>
    Public Sub AddAIChatToRecentGrid(ByVal aiChatKey As String,
                                  Optional insert As Boolean = False,
                                  Optional isactive As Boolean = False,
                                  Optional lastmsg As String = "",
                                  Optional isoutgoing As Boolean = False,
                                  Optional isFromRecentTab As Boolean = True,
                                  Optional recentLog As RecentLog = Nothing)
        Try
            If Not RECENT_TAB_SELECTED Then Return
            Dim userexists As Boolean = False
            'CHECK IF GROUP CHAT EXISTS
            Dim rcentLog = recentLog
            Dim GC_Info As New RecentInfo
            Dim aiChatName = String.Empty

            If isFromRecentTab AndAlso rcentLog Is Nothing Then
                rcentLog = OMLOGDB.GetRecentLog(aiChatKey)
            End If

            Dim isOboGroupChat = Actions.IsOboGroupChat(aiChatKey)

            Dim aiChatImage As Image = Nothing
            Dim defaultAiAgentId As Long = -1

            If isOboGroupChat Then
                aiChatName = "Obo"
                Dim imagePath As String = IO.Path.Combine(TEMP_AI_CHAT_PATH, String.Format("{0}.png", "Obo".ToLower))
                If IO.File.Exists(imagePath) Then
                    aiChatImage = OM.Common.Modcommon.CropToCircle(ImageHandler.GetProfileImage(imagePath, 36, 36), 21)
                End If
            Else
                Dim aiChatImgPath = Actions.GetAiChatImagePath(aiChatKey, aiChatName)
                If Not String.IsNullOrEmpty(aiChatImgPath) AndAlso IO.File.Exists(aiChatImgPath) Then
                    aiChatImage = OM.Common.Modcommon.CropToCircle(ImageHandler.GetProfileImage(aiChatImgPath, 36, 36), 21)
                End If
                Long.TryParse(OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", aiChatKey), defaultAiAgentId)
            End If

            If aiChatImage Is Nothing Then
                aiChatImage = ProviderImageHelper.GetDefaultImage(TEMP_AI_CHAT_PATH)
            End If

            If String.IsNullOrEmpty(aiChatName) Then
                aiChatName = "Assistant"
            End If

            GC_Info.isactive = isactive
            GC_Info.lastmsg = lastmsg
            If CollectionHelper.CheckDraftMsgExists(aiChatKey) Then GC_Info.draftmsg = CollectionHelper.GetDraftMsg(aiChatKey)
            GC_Info.isoutgoing = isoutgoing
            GC_Info.cellImg = aiChatImage
            GC_Info.ChatRoomName = aiChatName
            GC_Info.ChatRoomID = defaultAiAgentId
            GC_Info.key = aiChatKey

            If Not rcentLog Is Nothing Then
                GC_Info.MessageUpdatedDate = CDate(rcentLog.CreatedTime)

                '"IF GROUP CHAT IS NOT UNREAD AND MSG RECEIVED, EXCLUDE INCREMENT"
                If rcentLog.IsUnread AndAlso rcentLog.Type.Equals("R") Then

                    Dim chat As ChatMaster
                    If ICHAT_TABS.IsGroupChatFormExsits(aiChatKey) Then chat = ICHAT_TABS.GetGroupChatForm(aiChatKey)

                    If chat Is Nothing Then
                        GC_Info.Recentcount = True
                    End If

                    GC_Info.NewMessage = rcentLog.IsUnread

                End If

                If AckUnreadMessageCollection.CheckUserExists(aiChatKey) Then
                    GC_Info.NewMessage = True
                End If

                If GC_Info.NewMessage Then
                    NewRecentUsersHelper.AddRecentUser(aiChatKey, False, False)
                Else
                    '"CHECKS IN DATABASE"
                    NewRecentUsersHelper.RemoveRecentUser(aiChatKey)

                End If

                'GET THE LAST MSG
                Dim lmsg = rcentLog.Message.Trim

                If Not String.IsNullOrEmpty(rcentLog.ReplyMessageID) Then
                    lmsg = HtmlHelper.GetChildReplyMessage(lmsg, rcentLog.ReplyMessageID, False, False, CBool(If(rcentLog.IsVotedMessage, True, rcentLog.IsReactedMessage)))
                End If

                If lmsg.Contains(vbCrLf) Then
                    lmsg = lmsg.Split(vbCr).Last.Replace(vbLf, "")
                End If
                If lmsg.Length > 30 Then
                    lmsg = Strings.Left(lmsg, 30)
                End If
                If Not IS_WINDOWS_10 Then
                    lmsg = Emojicss.ReplaceEmojiToCode(lmsg)
                End If
                GC_Info.lastmsg = lmsg

                'LAST MSG WITH FILE NAME
                If rcentLog.IsFile Then
                    If Not lmsg.StartsWith(rcentLog.FromName & ": ") Then
                        lmsg = rcentLog.FromName & ": " & rcentLog.FileName
                    End If
                    If lmsg.Length > 30 Then
                        lmsg = Strings.Left(lmsg, 30)
                    End If
                    GC_Info.lastmsg = lmsg
                End If

                'GET THE DRAFT MSG
                If CollectionHelper.CheckDraftMsgExists(aiChatKey) Then GC_Info.draftmsg = CollectionHelper.GetDraftMsg(aiChatKey)

            Else
                '"NEW MESSAGE ATTRIBUTE, INCLUDES INCOMING AS WELL AS OUTGOING MESSAGES"
                '"WE ARE NOT INCREMENTING NEW MSG COUNT FOR OUTGOIING MSG WITHOUT LASTMSG & WHEN THE USERS TAB IS ACTIVE"
                If Not isactive AndAlso Not isoutgoing AndAlso Not lastmsg.Equals("") Then
                    GC_Info.NewMessage = True
                    GC_Info.incoming = True
                Else
                    GC_Info.NewMessage = False
                    GC_Info.incoming = False
                End If

                If GC_Info.NewMessage Then
                    NewRecentUsersHelper.AddRecentUser(aiChatKey, False, False)
                Else
                    NewRecentUsersHelper.RemoveRecentUser(aiChatKey)
                End If
                Dim lmsg = lastmsg
                If lmsg.Contains(vbCrLf) Then
                    lmsg = lmsg.Split(vbCr).Last.Replace(vbLf, "")
                End If
                If lmsg.Length > 30 Then
                    lmsg = Strings.Left(lmsg, 30)
                End If
                If Not IS_WINDOWS_10 Then
                    lmsg = Emojicss.ReplaceEmojiToCode(lmsg)
                End If
                GC_Info.lastmsg = lmsg


                'GET THE DRAFT MSG
                If CollectionHelper.CheckDraftMsgExists(aiChatKey) Then GC_Info.draftmsg = CollectionHelper.GetDraftMsg(aiChatKey)
            End If

            GC_Info.cellImg = aiChatImage
            RecentCollection.Add(aiChatKey, GC_Info)

            AddUserToDataTable(aiChatName, "AIU", UserStatus.None, aiChatKey, "AI Assistants", defaultAiAgentId, "", False, True, insert, 0)

        Catch ex As Exception
            LogData("AddAIChatToRecentGrid", ex)
        End Try
    End Sub

#End Region

#Region "REMOVE CHAT ROOM FROM RECENT GRID"

    ''' <summary>
    ''' REMOVE CHAT ROOM FROM RECENT GRID
    ''' </summary>
    Public Sub RemoveRecentUser(ByVal key As String, Optional ByVal remove As Boolean = False)
        Try
            If Not RECENT_TAB_SELECTED Then Return
            Dim dbUserId As String = key
            If RECENT_TAB_SELECTED AndAlso Not SHOWONLY_OPENEDCHATS AndAlso Not remove Then Return
            'REMOVE RECENT COUNT FROM ACTIVITYLOG
            '"REMOVE THE NEW MESSAGE COUNT FOR THE USER ONCE THE USER IS DELETED"
            NewRecentUsersHelper.RemoveRecentUser(key)

            If UserID(dbUserId) > 0 Then
                RecentUsersHelper.RemoveRecentUser(UserID(dbUserId))
            Else
                RecentUsersHelper.RemoveRecentUser(dbUserId)
            End If

            'DELETE FROM RECENT TABLE
            RemoveRecentUserFromDataTable(key)
            If RecentCollection.GetRecentCount = 0 Then
                lblNouser.Visible = True
                SetNoUserText()
            End If
            SetMessageCountforRecentTab()
        Catch ex As Exception
            LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub
#End Region

#Region "CHECK USER IN Recent"

    Public Shared Function IsRecentUser(ByVal key As String) As Boolean
        Dim recentUserExists As Boolean
        Try
            recentUserExists = RecentUsersHelper.CheckRecentUserExists(key)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return recentUserExists
    End Function

#End Region

#Region "LOAD RECENT GRID"


    ''' <summary>
    ''' GET CHAT BULLET STATUS & RETURN AS IMAGE
    ''' </summary>
    Private Function GetChatBullet(ByVal key As String, ByVal gridcell As TextAndImageCell) As Bitmap
        Try
            If key.Contains("conference") OrElse Actions.IsAiChatGroupChat(key) OrElse Actions.IsOboGroupChat(key) Then Return Nothing
            If key.Contains("Announce") Then
                Return My.Resources.announcementrecent2
            End If
            Dim deletedMsg As String = ChangeLanguageForText("This message has been removed")
            If gridcell.FromName IsNot Nothing AndAlso gridcell.FromName.Equals(Client.Displayname) AndAlso Not gridcell.incoming Then
                If gridcell.IsEdit Then
                    If String.IsNullOrEmpty(gridcell.LastMessage.Trim()) OrElse gridcell.LastMessage = deletedMsg Then
                        gridcell.LastMessage = deletedMsg
                        Return My.Resources.deletebullet1
                    End If
                End If

                If gridcell.IsEdit AndAlso gridcell.IsUnread AndAlso gridcell.IsDelivered AndAlso gridcell.IsServerDelivered Then
                    Return My.Resources.edit3
                ElseIf gridcell.IsEdit AndAlso Not gridcell.IsUnread AndAlso Not gridcell.IsDelivered AndAlso gridcell.IsServerDelivered Then
                    Return My.Resources.editrecent
                ElseIf gridcell.IsEdit AndAlso gridcell.IsUnread Then
                    Return My.Resources.editempty
                ElseIf Not gridcell.IsServerDelivered AndAlso Not gridcell.IsDelivered AndAlso gridcell.IsUnread Then
                    _bubbledash = True
                    Return My.Resources.bubbledash
                ElseIf gridcell.IsEdit AndAlso Not gridcell.IsUnread AndAlso gridcell.IsDelivered AndAlso gridcell.IsServerDelivered Then
                    Return My.Resources.editrecent
                ElseIf Not gridcell.IsUnread Then
                    Return My.Resources.bluetick2
                ElseIf gridcell.IsDelivered Then
                    Return My.Resources.doubletick2
                ElseIf gridcell.IsServerDelivered Then
                    Return My.Resources.singletick2
                End If
            ElseIf gridcell.FromName IsNot Nothing AndAlso Not gridcell.FromName.Equals(Client.Displayname) AndAlso gridcell.IsEdit AndAlso Not gridcell.IsUnread Then
                Return My.Resources.editrecent
            ElseIf gridcell.FromName IsNot Nothing AndAlso Not gridcell.FromName.Equals(Client.Displayname) AndAlso gridcell.IsEdit AndAlso gridcell.IsUnread Then
                Return My.Resources.editrecent_o
            Else
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "UPDATE LATEST MESSAGE IN RECENT GRID WHEN EDIT MSG OR DELETE MSG"

    ''' <summary>
    ''' UPDATE LATEST MESSAGE IN RECENT GRID WHEN EDIT MSG OR DELETE MSG
    ''' </summary>
    Public Sub ChangeEditMessageinRecentTab(ByVal kkey As String, ByVal lastmsg As String, ByVal sname As String)
        Dim recent_log As RecentLog = Nothing
        Try
            If Not RECENT_TAB_SELECTED Then Return
            If String.IsNullOrEmpty(lastmsg) Then
                recent_log = OMLOGDB.GetRecentSingleChat(UserID(kkey))
                If recent_log IsNot Nothing Then
                    If recent_log.IsFile AndAlso String.IsNullOrEmpty(recent_log.Message) Then
                        recent_log.Message = recent_log.FileName
                    End If
                    lastmsg = recent_log.Message
                    'if message is reply message, then get the reply msg part
                    If Not String.IsNullOrEmpty(recent_log.ReplyMessageID) Then
                        lastmsg = HtmlHelper.GetChildReplyMessage(lastmsg, recent_log.ReplyMessageID, False, False, False)
                    End If
                End If
            End If

            Dim rInfo = RecentCollection.GetRecent(kkey)
            If rInfo Is Nothing Then Return
            Dim lmsg = lastmsg.Trim
            If lmsg.Contains(vbCrLf) Then
                lmsg = lmsg.Split(vbCr).Last.Replace(vbLf, "")
            End If
            If Not IS_WINDOWS_10 Then
                lmsg = Emojicss.ReplaceEmojiToCode(lmsg)
            End If
            If recent_log IsNot Nothing Then
                rInfo.incoming = CBool(IIf(recent_log.Type = "R", True, False))
                rInfo.FromName = recent_log.FromName
                rInfo.IsEdit = CBool(recent_log.IsEdit)
                rInfo.lastmsg = lmsg
                rInfo.IsUnread = CBool(recent_log.IsUnread)
                rInfo.IsServerDelivered = CBool(recent_log.IsServerDelivered)
                rInfo.IsDelivered = CBool(recent_log.IsDelivered)
            Else
                rInfo.incoming = False
                rInfo.FromName = Client.Displayname
                rInfo.IsEdit = True
                rInfo.lastmsg = lmsg
                rInfo.IsUnread = True
                rInfo.IsServerDelivered = False
                rInfo.IsDelivered = False
            End If

            UpdateCellValue(kkey)
        Catch ex As Exception
            LogData("mnuDeleteChatRoom_Click", ex)
        End Try
    End Sub

#End Region

#Region "UPDATE RECENT STATUS WITH DELIVERED AND UNREAD"

    Public Sub UpdateMessageDeliveryStatus(ByVal key As String, Optional isUnread As Boolean = True,
                                           Optional isDelivered As Boolean = False,
                                           Optional isServerDelivered As Boolean = False,
                                           Optional isEdit As Boolean = False)
        Try
            If Not RECENT_TAB_SELECTED Then
                NewRecentUsersHelper.RemoveRecentUser(key)
                SetMessageCountforRecentTab()
                Exit Sub
            End If

            Dim rInfo = RecentCollection.GetRecent(key)
            If rInfo IsNot Nothing Then
                If isDelivered Then
                    rInfo.IsDelivered = isDelivered
                End If
                If Not isUnread Then
                    rInfo.IsUnread = isUnread

                    If Not rInfo.IsAcknowledgement Then
                        rInfo.NewMessage = isUnread
                        ClearRecentTabOrangecolor(key, False, False)
                    End If
                End If
                If isServerDelivered Then
                    rInfo.IsServerDelivered = isServerDelivered
                End If
            End If

            Dim row = GetDataGridViewRow(key)
            If row IsNot Nothing Then
                dgvUsers.UpdateCellValue(0, row.Index)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#End Region


#Region "RECENT GRID - CELL MOUSE LEAVE"

    ''' <summary>
    ''' RECENT GRID - CELL MOUSE LEAVE
    ''' </summary>
    Private Sub dgvUsers_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvUsers.CellMouseLeave, dgvFilterUsers.CellMouseLeave
        Try


            HideToolTip(sender)

            Dim dgvVisible = GetDataGridVisible()

            'FEATURE: Group activity
            If e.RowIndex >= 0 AndAlso e.RowIndex < dgvVisible.Rows.Count AndAlso dgvVisible.Visible Then
                sender(0, e.RowIndex).mouseoverrow = False
                dgvVisible.UpdateCellValue(0, e.RowIndex)

            End If
            '------------------------------------------------------------------------------


            If dgvFilterUsers.Visible Then
                Return
            ElseIf sender.name = dgvFilterUsers.Name Then
                Return
            Else
                If sender(0, e.RowIndex).mrow = True AndAlso Not _ctrlkeyheld AndAlso Not _rightbutton Then
                    sender(0, e.RowIndex).mrow = False
                End If
            End If

            tip.Active = False
            tip.Hide(Me)
            Cursor = Cursors.Default
            _rightbutton = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "RECENT GRID - CELL MOUSE ENTER"

    ''' <summary>
    ''' RECENT GRID - CELL MOUSE ENTER
    ''' </summary>
    Private Sub dgvUsers_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvUsers.CellMouseEnter, dgvFilterUsers.CellMouseEnter
        Try


            ChangeToolTip(sender, e.RowIndex)

            Dim dgvVisible = GetDataGridVisible()

            'FEATURE: Group activity
            If e.RowIndex >= 0 AndAlso e.RowIndex < dgvVisible.Rows.Count AndAlso dgvVisible.Visible Then
                sender(0, e.RowIndex).mouseoverrow = True
                dgvVisible.UpdateCellValue(0, e.RowIndex)

            End If
            '------------------------------------------------------------------------------

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Mouse Tip"

#End Region

#Region "CHANGE TOOL TIP"
    Public Sub HideToolTip()
        HideToolTip(IIf(dgvUsers.Visible, dgvUsers, dgvFilterUsers))
    End Sub

    Private Sub HideToolTip(dgv As DataGridView)
        Try
            UserToolTip.Hide(dgv)
            UserToolTip.RemoveAll()
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
