Imports mshtml
Imports System.Windows.Forms
Imports OM.OMDB.BLL
Imports OM.OMDB.DTO
Imports OM
Imports OM.Common
Imports OM.Common.SharedTypes
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Globalization

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Log history"

    Private Sub GetGalleryLogforDate(ByVal xArg As ExtendsChatArgs, logArg As ChatLogArg)
        Try
            If Not CHATLOG_SAVE Then
                If xArg.GalleryView = GalleryType.ALLNEW Then : xArg.GalleryView = GalleryType.AllFiles : End If
                If xArg.GalleryView = GalleryType.Starred Then
                    HideGalleryPrevMessageLoader(xArg, xArg.GalleryHistoryFirstMessageID)
                    HideGalleryLoadingImage(xArg)
                    InsertGalleryNotFoundMessage(xArg)
                    Exit Sub
                End If
                If String.IsNullOrEmpty(xArg.GalleryHistoryFirstMessageID) Then
                    ShowGalleryLoadingImage(xArg)
                Else
                    ShowGalleryPrevMessageLoader(xArg, xArg.GalleryHistoryFirstMessageID)
                End If
                If LoadChatRoomLogsFromServer(xArg, xArg.GalleryHistoryFirstMessageDate, xArg.GalleryHistoryFirstMessageID, xArg.GalleryView) = False Then
                    HideGalleryPrevMessageLoader(xArg, xArg.GalleryHistoryFirstMessageID)
                    HideGalleryLoadingImage(xArg)
                    InsertGalleryNotFoundMessage(xArg)
                End If
                Exit Sub
            End If
            Dim fromdate As DateTime = logArg.StartDate
            Dim todate As DateTime = logArg.EndDate
            Dim logMonths As Integer = logArg.Months
            Dim createdDate As DateTime = xArg.GalleryHistoryFirstMessageDate
            Dim messageID As String = xArg.GalleryHistoryFirstMessageID
            Dim prevID As String = String.Empty
            Dim prevDate As DateTime = #1/1/1900#
            Dim monthTables As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder()
            Dim userLogLst As List(Of UserLog)
            If Not IsWebBrowserDisposed(True) Then
                Try
                    _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)
                    ClearGalleryPrevData(xArg)
                Catch ex As Exception
                    Func.LogData("GetGalleryLogforDate", ex)
                End Try
                Dim html As New StringBuilder()
                ShowGalleryPrevMessageLoader(xArg, messageID)

                Application.DoEvents()

                Dim tableName As String = String.Empty
                Dim endTableName As String = OMLOGDB.CTableName(todate)

                If xArg.IsChatRoom Then
                    userLogLst = OMLOGDB.GetGalleryGroupChatLogbetweenDates(endTableName, fromdate, todate, xArg.Key, xArg.GalleryView)
                ElseIf xArg.IsGroupChat Then
                    userLogLst = OMLOGDB.GetGalleryGroupChatLog(endTableName, xArg.Key, xArg.GalleryView)
                Else
                    userLogLst = OMLOGDB.GetGalleryLogofUserBetweenDates(endTableName, fromdate, todate, UserID(xArg.Key), xArg.GalleryView)
                End If
                If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                    If Not String.IsNullOrEmpty(userLogLst(userLogLst.Count - 1).MessageID) Then
                        prevID = userLogLst(userLogLst.Count - 1).MessageID
                        prevDate = ToDateTime(userLogLst(userLogLst.Count - 1).CreatedTime)
                        If xArg.IsChatRoom Then
                            fromdate = prevDate.Date
                        End If
                    End If
                    html.Append(AppendChatLogs(xArg, userLogLst, , True))
                End If
                If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                    userloglistcount += userLogLst.Count
                    userLogLst.Clear()
                    userLogLst = Nothing
                End If
                If html.Length > 0 AndAlso userloglistcount >= 10 Then
                    userloglistcount = 0
                    xArg.GalleryHistoryFirstMessageID = prevID
                    xArg.GalleryHistoryFirstMessageDate = prevDate
                Else
                    If html.Length > 0 Then InsertGalleryHtml(xArg.Key, html.ToString)
                    logArg.Months += 1
                    If logArg.Months < monthTables.Count Then
                        GalleryLog(logArg.ChatKey, xArg.GalleryChatHistoryType, logArg.Months, True)
                        Exit Sub
                    End If
                    If Not String.IsNullOrEmpty(prevID) Then
                        xArg.GalleryHistoryFirstMessageID = prevID
                        xArg.GalleryHistoryFirstMessageDate = prevDate
                    End If
                    html.Clear()
                    GalleryScrollMessage(xArg, messageID)
                End If
                HideGalleryPrevMessageLoader(xArg, messageID)
                If Not String.IsNullOrEmpty(messageID) Then
                    webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})
                    InsertGalleryHtml(xArg.Key, html.ToString)
                    GalleryScrollMessage(xArg, messageID)
                Else
                    webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})
                    AppendGalleryHtml(xArg.Key, html.ToString, "")
                    webChat.Document.InvokeScript("galleryscrolltotop", New [String]() {"galleryinfo_" & xArg.Key})
                End If
                html.Clear()
                If logMonths < monthTables.Count - 1 Then
                    logArg.Months += 1
                    DisplayGalleryShowPreviousMessageLink(xArg, logArg.Months, prevID)
                ElseIf Not Func.CBitToBoolean(webChat.Document.InvokeScript("havegallerycontent", New [String]() {xArg.Key})) Then
                    InsertGalleryNotFoundMessage(xArg)
                End If
            End If
        Catch ex As Exception
            Func.LogData("GetChatLogforDate", ex)
        End Try
    End Sub

    Private Function AppendChatLogs(ByVal xArg As ExtendsChatArgs, ByVal userLogLst As List(Of UserLog), _
                            Optional ByVal isUserOnline As Boolean = False, Optional ByVal isGallery As Boolean = False) As String
        Dim html As New StringBuilder()
        Try
            If userLogLst Is Nothing Then Exit Try
            Dim msgID As New StringBuilder()        'last user message
            Dim mymsgID As New StringBuilder()
            Dim isUnreadFound As Boolean = False
            Dim ishistoryDeliveredMessagefound As Boolean = False
            Dim lastStr As New StringBuilder()
            Dim fileforwardPath As New StringBuilder
            Dim prevDate As DateTime = Nothing
            Dim jMessage As JsonMessage
            Dim showHtml As String
            Dim historyDate As DateTime
            CultureInfo.CurrentCulture.ClearCachedData()
            For Each obj As UserLog In userLogLst
                Try
                    jMessage = Nothing
                    'adding default log data 
                    OMLOGDB.ReplaceUserLogNullValues(obj)
                    If obj.IsUnread Is Nothing Then obj.IsUnread = False
                    If obj.IsDelivered Is Nothing Then obj.IsDelivered = False
                    If obj.IsServerDelivered Is Nothing Then obj.IsServerDelivered = False
                    If obj.IsGroupchatSubject Is Nothing Then obj.IsGroupchatSubject = False
                    If obj.IsRightsideNotify Is Nothing Then obj.IsRightsideNotify = False
                    If obj.IsAcknowledgement Is Nothing Then obj.IsAcknowledgement = False
                    If obj.IsHtml Is Nothing Then obj.IsHtml = False
                    If obj.IsAcknowledged Is Nothing Then obj.IsAcknowledged = False
                    If obj.FileName Is Nothing Then obj.FileName = String.Empty
                    If obj.ReplyMessageID Is Nothing Then obj.ReplyMessageID = String.Empty
                    If obj.IsPluginFile Is Nothing Then obj.IsPluginFile = False
                    If obj.FileDescription Is Nothing Then obj.FileDescription = String.Empty
                    If obj.UserID Is Nothing Then obj.UserID = 0
                    If isUserOnline AndAlso Not obj.IsDelivered Then obj.IsDelivered = True

                    historyDate = ToDateTime(obj.CreatedTime)
                    If obj.IsFile = True Then
                        If obj.IsEdit AndAlso String.IsNullOrEmpty(obj.Message) Then Continue For
                        If obj.FileMode Is Nothing Then obj.FileMode = String.Empty
                        If String.IsNullOrEmpty(obj.FileName) AndAlso String.IsNullOrEmpty(obj.Message) = False Then
                            obj.FileName = RegexHelper.FileName(obj.Message)
                        End If
                        If String.IsNullOrEmpty(obj.FileMode) Then
                            If obj.Type = "R" Then
                                obj.FileMode = "file received"
                            Else
                                obj.FileMode = "file sent"
                            End If
                        End If

                        If Not String.IsNullOrEmpty(obj.FileMode) Then
                            If obj.ImageWidth Is Nothing Then obj.ImageWidth = 0
                            If obj.ImageHeight Is Nothing Then obj.ImageHeight = 0
                            showHtml = GetFileLogHtml(xArg, historyDate, obj.FileName, obj.FilePath, obj.FileMode, obj.FromName, _
                                                         obj.MessageID, obj.ImageWidth.Value, obj.ImageHeight.Value, obj.UserID, obj.Type, _
                                                      , , , , obj.Subject)
                            If String.IsNullOrEmpty(showHtml) Then Continue For
                            If isGallery Then
                                html.Append(GalleryShowHistoryinChat(xArg, historyDate, obj.UserID, _
                                                                     obj.Type, obj.ToName, obj.FromName, "", obj.MessageID, _
                                                                     showHtml, obj.IsUnread, obj.IsEdit, False, "", _
                                                                     "", obj.IsDelivered, obj.IsServerDelivered, _
                                                                     False, False, "", False, obj.MsgFormat, obj.ReplyMessageID, "", False, _
                                                                     obj.AcknowledgedUsers, obj.IsAcknowledged, Nothing, False, obj.FileDescription, False, obj.RemoteServerID, obj.VotedUsers))
                            Else
                                html.Append(ShowHistoryinChat(xArg, historyDate, obj.UserID, _
                                                            obj.Type, obj.ToName, obj.FromName, "", obj.MessageID, _
                                                            showHtml, obj.IsUnread, obj.IsEdit, False, "", _
                                                            "", obj.IsDelivered, obj.IsServerDelivered, _
                                                            False, False, "", False, obj.MsgFormat, obj.ReplyMessageID, "", False, _
                                                            obj.AcknowledgedUsers, obj.IsAcknowledged, Nothing, False, obj.FileDescription, False, obj.FileMode, obj.RemoteServerID, obj.ReactedUsers, obj.VotedUsers))
                            End If
                        End If
                    Else
                        If obj.IsGroupchatSubject Then : xArg.IsAPIGroupChat = True : End If
                        If isGallery Then
                            html.Append(GalleryShowHistoryinChat(xArg, historyDate, obj.UserID, _
                                                                 obj.Type, obj.ToName, obj.FromName, obj.Message, obj.MessageID, "", obj.IsUnread, _
                                                                 obj.IsEdit, obj.IsApiNotify, obj.ApiColor, obj.ApiTitle, obj.IsDelivered, obj.IsServerDelivered, _
                                                                 obj.IsVoiceCall, obj.IsGroupchatSubject, obj.FileName, obj.IsRightsideNotify, _
                                                                 obj.MsgFormat, obj.ReplyMessageID, obj.Files_Attached_Path, obj.IsAcknowledgement, obj.AcknowledgedUsers, obj.IsAcknowledged, jMessage, obj.IsPluginFile, obj.FileDescription, obj.IsHtml, obj.RemoteServerID, obj.VotedUsers))
                        Else
                            html.Append(ShowHistoryinChat(xArg, historyDate, obj.UserID, _
                                                          obj.Type, obj.ToName, obj.FromName, obj.Message, obj.MessageID, , obj.IsUnread, obj.IsEdit, obj.IsApiNotify, obj.ApiColor, obj.ApiTitle, obj.IsDelivered, obj.IsServerDelivered, obj.IsVoiceCall, obj.IsGroupchatSubject, obj.FileName, obj.IsRightsideNotify, obj.MsgFormat, obj.ReplyMessageID, obj.Files_Attached_Path, obj.IsAcknowledgement, obj.AcknowledgedUsers, obj.IsAcknowledged, jMessage, obj.IsPluginFile, obj.FileDescription, obj.IsHtml, obj.FileMode, obj.RemoteServerID, obj.ReactedUsers, obj.VotedUsers))
                        End If
                    End If

                    If obj.IsUnread = True Then
                        If obj.Type = "R" Then
                            'querying only if autodownload and forward image to filehash setting enabled
                            If SAVE_FILE_ON_SERVER AndAlso obj.ReplyMessageID = "1" AndAlso jMessage IsNot Nothing AndAlso jMessage.UsersMessages IsNot Nothing AndAlso jMessage.UsersMessages.Count > 0 Then
                                fileforwardPath.AppendFormat("{0},", jMessage.UsersMessages(0).FileHash)
                            End If

                            msgID.AppendFormat("{0},", obj.MessageID)
                        ElseIf obj.Type = "S" AndAlso obj.IsServerDelivered AndAlso Not obj.IsAcknowledgement Then
                            ishistoryDeliveredMessagefound = True
                            lastStr.AppendFormat("{0},", obj.MessageID)
                            'if sent message is 7days earlier then we consider it as read already. so no orange mark
                            If DateAndTime.DateDiff(DateInterval.Day, CDate(historyDate.Date), CDate(Now.Date)) > 7 Then
                                mymsgID.AppendFormat("{0},", obj.MessageID)
                            End If
                        End If
                    ElseIf ishistoryDeliveredMessagefound = True Then
                        isUnreadFound = True
                    End If
                Catch ex As Exception
                    Func.LogData("AppendChatLogs", ex)
                End Try
            Next
            If fileforwardPath.Length > 0 Then
                fileforwardPath.Remove(fileforwardPath.Length - 1, 1)
                xArg.AutoDownloadForwardFiles = fileforwardPath.ToString
            End If
            If msgID.Length > 0 OrElse NewRecentUsersHelper.CheckRecentUserExists(xArg.Key) Then  'orange title color
                If msgID.Length > 0 Then msgID.Remove(msgID.Length - 1, 1)
                If IsActiveWindowWithoutIdle(Handle) AndAlso ChatLogHelper.CheckNewChatsExists(xArg.Key) = False AndAlso ICHAT_TABS.IsActiveChatKey(xArg) Then
                    If xArg.IsChatRoom AndAlso AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then
                        AckUnreadMessageCollection.Remove(xArg.Key)
                        SetTabColor(xArg)
                    End If
                    'send display response
                    If msgID.Length > 0 Then MessageAcknowledgement.SendDisplayedReport(xArg.Key, msgID.ToString, OMLOGDB.CTableName(ConvertDateString(userLogLst(0).CreatedTime)), False, False)
                    'If chatwindow is open then dont highlight blue in recent tab. Dont use contains method.
                    If AckUnreadMessageCollection.CheckUserExists(xArg.Key) = False Then
                        NewRecentUsersHelper.RemoveRecentUser(xArg.Key)
                    End If
                    frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
                    OMLOGDB.UpdateUnreadinRecentLog(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
                    For Each ms As String In msgID.ToString.Split(CChar(","))
                        OrangeMessageCollection.Add(xArg.Key, ms)
                    Next
                    StartOrangeTimer(xArg)
                ElseIf msgID.Length > 0 Then
                    'currently chatbox not active so adding the unreadd and added to recent tab as unread
                    For Each ms As String In msgID.ToString.Split(CChar(","))
                        UnreadMessageCollection.Add(xArg.Key, ms, ToDateTime(userLogLst(0).CreatedTime), False)
                    Next
                End If

            End If
            If isUnreadFound Then
                If lastStr.Length > 0 Then
                    lastStr.Remove(lastStr.Length - 1, 1)
                    AddUnReadMessageID(xArg, lastStr)
                End If
            ElseIf mymsgID.Length > 0 Then
                mymsgID.Remove(mymsgID.Length - 1, 1)
                AddUnReadMessageID(xArg, mymsgID)
            ElseIf lastStr.Length > 0 Then
                lastStr.Remove(lastStr.Length - 1, 1)
                AddAllUnReadMessageID(xArg, lastStr)
            End If
            Return html.ToString
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            html.Clear()
        End Try
    End Function

    Private Function ShowHistoryinChat(ByVal xArg As ExtendsChatArgs, ByVal chattime As DateTime, _
                               ByVal userID As Long, ByVal type As String, ByVal toName As String, _
                               ByVal fromName As String, Optional ByVal msg As String = "", _
                               Optional ByVal msgID As String = "", Optional ByVal filestr As String = "", _
                               Optional ByVal isUnread As Boolean = False, Optional ByVal isEdit As Boolean? = False, _
                               Optional ByVal isApiNotify As Boolean? = False, Optional ByVal apiColor As String = "", _
                               Optional ByVal apiTitle As String = "", Optional ByVal isDelivered As Boolean? = False, _
                               Optional ByVal isServerDelivered As Boolean? = False, _
                               Optional ByVal isVoicecall As Boolean? = False, _
                               Optional ByVal isGroupChatSubject As Boolean = False, Optional ByVal fileName As String = "", _
                               Optional ByVal isRightSideNotify As Boolean = Nothing, _
                               Optional ByVal msgformat As String = "", Optional ByVal replyMessageID As String = "", _
                               Optional ByVal fileAttachedPath As String = "", Optional ByVal isAcknowledgement As Boolean? = False, _
                               Optional ByVal ackUsers As String = "", Optional ByVal isAcknowledged As Boolean? = False, _
                               Optional ByRef jMessage As JsonMessage = Nothing, Optional ByVal isPluginFile As Boolean = Nothing, _
                               Optional ByVal fileDescription As String = "", Optional ByVal ishtml As Boolean = False, Optional ByVal fileMode As String = "", Optional ByVal remoteServerID As Long = 0, Optional ByVal reactedUsers As String = "", Optional ByVal votedUsers As String = "") As String
        ShowHistoryinChat = Nothing
        Try
            If IsDefaultFontStyle(msgformat) Then msgformat = String.Empty
            xArg.ChatTime = chattime
            Dim lastUser As Boolean = IsLastUser(xArg, fromName, xArg.ChatTime)
            If isAcknowledgement AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso type = "S" Then
                If String.IsNullOrEmpty(toName) Then
                    Dim user = UserCollection.GetUser(CInt(userID))
                    If user IsNot Nothing Then toName = user.Name
                End If
                ackUsers = String.Format("{0}||{1}", toName, ToStandardDateString(chattime))
            End If

            Dim HTML = ICHAT_DESIGN.GetHistoryChat(Me, xArg, lastUser, chattime, userID, _
                                                type, toName, fromName, msg, msgID, filestr, isUnread, isEdit, _
                                                isApiNotify, apiColor, apiTitle, _
                                                isDelivered, isServerDelivered, isVoicecall, isGroupChatSubject, _
                                                fileName, isRightSideNotify, msgformat, replyMessageID, fileAttachedPath, _
                                                isAcknowledgement, ackUsers, isAcknowledged, jMessage, isPluginFile, fileDescription, ishtml, fileMode, remoteServerID, reactedUsers, votedUsers)
            xArg.LastMessage = msg
            If isVoicecall OrElse isRightSideNotify Then
                xArg.PrevName = String.Empty
                xArg.PrevDate = chattime
            Else
                If Not (isEdit AndAlso String.IsNullOrEmpty(msg) AndAlso String.IsNullOrEmpty(fileDescription)) Then
                    xArg.PrevName = fromName
                    xArg.PrevDate = chattime
                End If
            End If

            Return HTML
        Catch ex As Exception
        End Try
    End Function

#End Region

End Class
