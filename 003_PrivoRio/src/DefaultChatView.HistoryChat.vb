Imports OM
Imports OM.Common
Imports OM.Net.Common
Imports PrivoRio.HtmlRenderer
Imports System.IO
Imports PrivoRio.Enums
Imports System.Globalization
Imports OM.Common.HtmlHelper
Imports PrivoRio.OMCrypto.Providers
Imports PrivoRio.GroupChat
Imports OM.Common.Extensions

Partial Public Class DefaultChatView
    Implements IChatView


#Region "Chat and Notification"

    Public Function GetHistoryChat(chatForm As ChatMaster, xArg As ExtendsChatArgs,
                                   sameUser As Boolean, chattime As Date, userID As Long, type As String, toName As String, fromName As String,
                                   Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "",
                                   Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False,
                                   Optional isApiNotify As Boolean? = False,
                                   Optional apiColor As String = "", Optional apiTitle As String = "",
                                   Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False,
                                   Optional isGroupChatSubject As Boolean = False,
                                   Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "",
                                   Optional replyMessageID As String = "", Optional fileAttachedPath As String = "",
                                   Optional isAcknowledgement As Boolean? = False, Optional ackUsers As String = "",
                                   Optional isAcknowledged As Boolean? = False, Optional ByRef jMessage As JsonMessage = Nothing,
                                   Optional isPluginFile As Boolean = False, Optional fileDescription As String = "",
                                   Optional isHtml As Boolean = False, Optional fileMode As String = "",
                                   Optional remoteServerID As Long = 0, Optional reactedUsers As String = "", Optional votedUsers As String = "") As String Implements IChatView.GetHistoryChat

        Dim builddata As String = String.Empty

        Dim wholemessage As String
        Dim imageclass As String
        Dim filebullet As String = String.Empty
        Dim filedescription_bottomtag As String = String.Empty
        Dim bodyClass As String = String.Empty
        Dim isError As Boolean = False
        Dim replyMessage As String = String.Empty
        Dim replyMessageHTML As String = String.Empty
        Dim acknowledgementBulletImage As String = String.Empty
        Dim isRTLLanguage As Boolean = False

        Try
            If Not String.IsNullOrEmpty(replyMessageID) Then
                replyMessageHTML = GetReplyMessage(xArg, jMessage, msg, userID, xArg.Key, replyMessageID, xArg.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID, False, False, remoteServerID, fromName, toName, votedUsers, False)

                Select Case replyMessageID
                    Case "1", "5", "7"
                        replyMessage = replyMessageHTML
                        replyMessageHTML = String.Empty
                    Case "4"
                        isRTLLanguage = True
                End Select

                If Not jMessage Is Nothing Then
                    msg = jMessage.Message
                End If
            End If


            Dim isStarredMessage As Boolean = StarredMessagesHelper.CheckMessageExists(msgID)

            If Not isDelivered.HasValue Then isDelivered = False
            If Not isServerDelivered.HasValue Then isServerDelivered = False

            If Not String.IsNullOrEmpty(filestr) AndAlso fileMode = "larger file size" Then
                isError = True
                bodyClass = " error_bullet"
            End If

            imageclass = GetBulletImage("", IIf(isError, "error", "read"))

            If isAcknowledgement.GetValueOrDefault() Then
                Dim bulletType As String

                If Not isAcknowledged.GetValueOrDefault() Then
                    If type.Equals("S") Then
                        bulletType = "s-inactive"
                    Else
                        bulletType = "r-inactive"
                    End If
                Else
                    If type.Equals("S") Then
                        bulletType = "s-active"
                    Else
                        bulletType = "r-active"
                    End If

                    If xArg.IsChatRoom Then
                        If String.IsNullOrEmpty(ackUsers) OrElse Not String.Format(";{0};", ackUsers).Contains(String.Format(";{0}||", ExClient.Client.Displayname)) Then
                            bulletType = "r-inactive"
                        End If
                    End If
                End If

                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                    If type.Equals("S") Then
                        If String.IsNullOrEmpty(ackUsers) Then
                            bulletType = "s-inactive"
                        Else
                            bulletType = "s-active"
                        End If
                    End If
                End If

                acknowledgementBulletImage = GetAcknowledgementBulletImage(bulletType)
            End If


            If Not isError Then
                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            imageclass = GetBulletImage("", "delivered")
                        ElseIf isServerDelivered Then
                            imageclass = GetBulletImage("", "server-delivered")
                        Else
                            imageclass = GetBulletImage("", "non-delivered")
                        End If
                    Else
                        imageclass = GetBulletImage("", "unread")
                    End If
                End If

                If isEdit Is Nothing Then
                    isEdit = False
                End If

                If apiColor Is Nothing Then
                    apiColor = String.Empty
                End If

                If isEdit Then
                    If String.IsNullOrEmpty(msg) AndAlso String.IsNullOrEmpty(fileDescription) Then
                        Return String.Empty
                    Else
                        imageclass = GetBulletImage("", "edit")

                        If isUnread Then
                            If type.Equals("S") Then
                                If isDelivered Then
                                    imageclass = GetBulletImage("", "edit-delivered")
                                ElseIf isServerDelivered Then
                                    imageclass = GetBulletImage("", "edit-server-delivered")
                                Else
                                    imageclass = GetBulletImage("", "edit-non-delivered")
                                End If
                            Else
                                imageclass = GetBulletImage("", "o_edit")
                            End If

                        End If

                        bodyClass = " edit_bullet"
                    End If
                End If
            End If

            xArg.ChatTime = chattime

            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                If Not sameUser AndAlso Not xArg.Gcolor.ContainsKey(fromName) Then
                    If xArg.Gcolor.Count >= 5 Then
                        xArg.Gcolor.Add(fromName, Common.Template.USER_COLORS(xArg.Gcolor.Count Mod 5))
                    Else
                        xArg.Gcolor.Add(fromName, Common.Template.USER_COLORS(xArg.Gcolor.Count))
                    End If
                End If
            End If

            If xArg.PreviousDate.Year = 1900 OrElse DateDiff(DateInterval.Day, xArg.PreviousDate.Date, chattime.Date) <> 0 Then
                If Not xArg.TodayLogClick Then
                    sameUser = False
                    If chattime.Date.Equals(Now.Date) Then
                        If Not (xArg.IsGroupChat AndAlso xArg.PreviousDate.Year = 1900) Then
                            builddata += GetDateHeaderBox(chattime)
                        End If
                    Else
                        builddata += GetDateHeaderBox(chattime)
                    End If
                End If
            End If

            Dim imessage As String
            Dim subjectText As String = msg
            If isPluginFile Then
                imessage = GetPluginFileHTML(msg, False)
            ElseIf Not isVoicecall.GetValueOrDefault() Then
                If String.IsNullOrEmpty(filestr) Then
                    'Send Text Message
                    msg = ReplaceEmojiSymbolToImage(msg)
                    imessage = StringHelper.ReplaceToPRE(msg, "", False)
                    If Not isApiNotify Then
                        imessage = StringHelper.ReplaceAMP(imessage)
                        imessage = StringHelper.ReplaceCurrencySign(imessage)
                        imessage = Pathing.ConvertUrlsToLinks(imessage)
                        If Not isRTLLanguage Then imessage = Pathing.ConvertLocalPath(imessage)
                        imessage = PluginReplaceMessage.ReplaceMessage(imessage)
                        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                            imessage = Pathing.ConvertNameToLink(imessage)
                        End If
                    Else
                        imessage = Pathing.ConvertUrl(imessage)
                        imessage = Pathing.ConvertLocalPath(imessage)
                        imessage = Pathing.ConvertNameToLink(imessage)
                    End If
                    imessage = StringHelper.ReplaceRegisteredSign(imessage)
                Else
                    'Send File Message and Reply File Message
                    imessage = filestr
                    filebullet = " filebullet"
                    filedescription_bottomtag = "<div class='bottom_sep'></div>"
                End If
            Else
                imessage = msg
            End If

            Dim tag As String = "nickname"
            Dim tag2 As String = String.Empty
            Dim isUserMsg = False
            If type.Equals("S") Then
                tag = "currentusernickname"
                isUserMsg = True
            End If

            Dim ackBulletHTML As String = String.Empty
            Dim ackButtonHTML As String = String.Empty
            If Not String.IsNullOrEmpty(acknowledgementBulletImage) Then
                ackBulletHTML = GetAckBulletMessage(xArg, msgID, acknowledgementBulletImage, OMLOGDB.CTableName(chattime), IIf(type.Equals("S"), "ack-s-status", ""), xArg.IsGroupChat OrElse xArg.IsChatRoom, fromName, ackUsers)
                If StringHelper.GetClassnameFromHTML(acknowledgementBulletImage) = "r-inactive" Then
                    ackButtonHTML = GetAckButton(xArg, msgID, OMLOGDB.CTableName(chattime))
                End If
            End If

            If isApiNotify Then
                If String.IsNullOrEmpty(apiTitle) Then apiTitle = fromName
                builddata += ApiNotification.GetNotificationMessage(apiTitle, chattime, imessage, apiColor, String.Format("c_{0}", msgID), True, msgID, ackBulletHTML, ackButtonHTML, reactedUsers, xArg.Key, False)
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                builddata += BrowserHelper.GetRightSideHtml(msg, Modcommon.IsTaskMsg(msg), chattime, fromName, "")
            ElseIf isGroupChatSubject Then
                builddata = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", Common.Func.HttpHtmlEncode(subjectText), xArg.Key)
                builddata = StringHelper.ReplaceNewlineToBR(builddata)
                builddata = Pathing.ConvertUrl(builddata)

                Dim filePath = Path.Combine(TEMP_PATH, fileName)
                If File.Exists(filePath) Then
                    ToDoIntervalTask.Add(String.Format("TitleImageChange_{0}", xArg.Key), AddressOf BrowserHelper.ChangeTabTitleAndImage, 1, New String() {xArg.Key, chatForm.Text, filePath})
                End If
            ElseIf isVoicecall Then
                builddata += "<div class=""msg_alertstatus_main""><div class='radius_box'>" & GetCallImage(imessage) & "<span class=""msg_alertstatus"">" & imessage & "</span></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(chattime) & "</div></div><div class='sep'></div>"
            Else
                'Send Text Message and Send File Message
                Dim groupHtml = String.Empty
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    If Not sameUser Then
                        Dim user = UserCollection.GetUserByName(fromName)
                        Dim userProfileHtml = GetUserProfileHtml(user, fromName)
                        groupHtml = String.Format("<div class='name-container'>{5}<span class=""{0}"" dt='{1}' style='color:{2}'>{3} </span><span class=""msg_time"">{4}</span></div><div class='sep'></div>",
                                                  tag, chattime.ToString("hh:mm tt", CultureInfo.InvariantCulture), xArg.Gcolor(fromName), Common.Func.HttpHtmlEncode(fromName), ToFullDateTimeFormat(chattime),
                                                  userProfileHtml)
                    End If

                    builddata += groupHtml & filedescription_bottomtag &
                        GetBulletMessage(msgID, imageclass, bodyClass & filebullet, "", xArg.IsChatRoom, chattime, xArg.Key, fromName, xArg.IsGroupChat)
                Else
                    builddata += IIf(Not sameUser, "<span class=""" & tag & """ dt='" & chattime.ToString("hh:mm tt", CultureInfo.InvariantCulture) & "' >" & Common.Func.HttpHtmlEncode(fromName) & " </span>" & "<span class=""msg_time"">" & ToFullDateTimeFormat(chattime) & "</span><div class='sep'></div>", "") & filedescription_bottomtag &
                           GetBulletMessage(msgID, imageclass, bodyClass & filebullet, "", xArg.IsChatRoom, chattime, xArg.Key, fromName, xArg.IsGroupChat)
                End If

                Dim starredMessageHTML As String = String.Empty
                If isStarredMessage Then starredMessageHTML = GetStarredMessage(msgID, "")

                Dim reactEmojiHTML = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                Dim reactedEmojiHTML = BrowserHelper.GetReactedEmojiHtml(msgID, isUserMsg, reactedUsers, False)
                Dim extraMessageHTML = BrowserHelper.GetExtraMessageHtml(xArg, msgID)

                If Not isRTLLanguage Then builddata += BrowserHelper.GetMultiSelectionMessageHtml(xArg, msgID)

                imessage = HtmlHelper.InjectImportantIcon(imessage, replyMessageID)
                If String.IsNullOrEmpty(filestr) Then
                    builddata += "<div id='c_" & Common.Func.HttpHtmlEncode(msgID) & "' " & GetTmArg(chattime) & GetUnArg(fromName) & " class=""msg_body" & GetImportantCss(replyMessageID) & """ style='" & IIf(Not String.IsNullOrEmpty(ackBulletHTML), ";max-width:70%", "") & "'>" & replyMessageHTML & imessage & replyMessage & GetFileDescriptionHtml(fileDescription) & reactEmojiHTML & extraMessageHTML & "</div>" & starredMessageHTML & ackButtonHTML & ackBulletHTML & reactedEmojiHTML
                Else
                    builddata += "<div id='c_" & Common.Func.HttpHtmlEncode(msgID) & "' " & GetTmArg(chattime) & GetUnArg(fromName) & " class=""msg_body" & GetImportantCss(replyMessageID) & """>" & replyMessageHTML & imessage & GetFileDescriptionHtml(fileDescription) & reactEmojiHTML & extraMessageHTML & "</div>" & starredMessageHTML & reactedEmojiHTML
                End If

                builddata += "<div class='sep'></div>"
            End If

            wholemessage = builddata

            Return wholemessage
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            builddata = String.Empty
            imageclass = String.Empty
        End Try
    End Function

    Public Function GetIncomingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date,
                                       bulletClass As String, bulletStyle As String, readImg As String,
                                       textStyle As String, content As String,
                                       Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "",
                                       Optional ackMessage As String = "",
                                       Optional isRTLLanguage As Boolean = False,
                                       Optional fileDescription As String = "",
                                       Optional customCss As String = "",
                                       Optional replyMessageID As String = "") As String Implements IChatView.GetIncomingMessage
        Dim tag As String = " dt='" & receivedDate.ToString("hh:mm tt", CultureInfo.InvariantCulture) & "' "
        Dim timeTag As String = "<span class=""msg_time"" >" & ToFullDateTimeFormat(receivedDate) & "</span>"
        Dim multiSelectHtml As String = String.Empty

        If replyMessageID Is Nothing Then replyMessageID = String.Empty
        If replyMessageID <> "4" Then
            multiSelectHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End If

        Dim ackBulletHTML As String = String.Empty
        Dim ackButtonHTML As String = String.Empty
        If Not String.IsNullOrEmpty(ackMessage) Then
            ackBulletHTML = GetAckBulletMessage(xArg, messageID, ackMessage, OMLOGDB.CTableName(receivedDate), IIf(displayName = ExClient.Client.Displayname, "ack-s-status", ""), False, "", "")
            If StringHelper.GetClassnameFromHTML(ackMessage) = "r-inactive" Then
                ackButtonHTML = GetAckButton(xArg, messageID, OMLOGDB.CTableName(receivedDate))
            End If
        End If

        Dim reactEmojiHTML = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reactedEmojiHTML = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMessageHTML = BrowserHelper.GetExtraMessageHtml(xArg, messageID)

        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        Return IIf(Not sameUser, "<span class=""nickname"" " & tag & ">" & Common.Func.HttpHtmlEncode(displayName) & " </span>" & timeTag & "<div class='sep'></div>", "") &
            GetBulletMessage(messageID, readImg, bulletClass, bulletStyle, xArg.IsChatRoom, receivedDate, xArg.Key, displayName, xArg.IsGroupChat) & multiSelectHtml &
            "<div id='c_" & Common.Func.HttpHtmlEncode(messageID) & "' class='msg_body" & GetImportantCss(replyMessageID) & "' " & GetTmArg(receivedDate) & GetUnArg(displayName) & " style='" & textStyle & IIf(Not String.IsNullOrEmpty(ackBulletHTML), ";max-width:70%", "") & "'>" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactEmojiHTML & extraMessageHTML & "</div>" & ackButtonHTML & ackBulletHTML & sealMsg & reactedEmojiHTML & "<div class='sep'></div>"
    End Function

    Public Function GetOutgoingMessage(xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date,
                                       bulletClass As String, bulletStyle As String, readImg As String,
                                       textStyle As String, content As String,
                                       Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "",
                                       Optional ackMessage As String = "",
                                       Optional isRTLLanguage As Boolean = False,
                                       Optional fileDescription As String = "",
                                       Optional customCss As String = "",
                                       Optional replyMessageID As String = "") As String Implements IChatView.GetOutgoingMessage
        Dim tag As String = " dt='" & sentDate.ToString("hh:mm tt", CultureInfo.InvariantCulture) & "' "
        Dim timeTag As String = "<span class=""msg_time"" >" & ToFullDateTimeFormat(sentDate) & "</span>"
        Dim ackHtml As String = String.Empty, multiSelectHtml As String = String.Empty

        If replyMessageID Is Nothing Then replyMessageID = String.Empty
        If replyMessageID <> "4" Then
            multiSelectHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End If

        If Not String.IsNullOrEmpty(ackMessage) Then
            ackHtml = GetAckBulletMessage(xArg, messageID, ackMessage, OMLOGDB.CTableName(sentDate), "", False, "", "")
        End If
        If Not String.IsNullOrEmpty(ackHtml) Then textStyle = textStyle & ";max-width:70%"

        Dim reactEmojiHTML = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reactedEmojiHTML = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMessageHTML = BrowserHelper.GetExtraMessageHtml(xArg, messageID)

        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        Return IIf(Not sameUser, "<span  class=""currentusernickname""  " & tag & " >" & Common.Func.HttpHtmlEncode(displayName) & " </span>" & "<span class=""msg_time"">" & ToFullDateTimeFormat(sentDate) & "</span>" & "<div class='sep'></div>", "") &
            GetBulletMessage(messageID, readImg, bulletClass, bulletStyle, xArg.IsChatRoom, sentDate, xArg.Key, displayName, xArg.IsGroupChat) & multiSelectHtml &
            "<div id='c_" & Common.Func.HttpHtmlEncode(messageID) & "' " & GetTmArg(sentDate) & GetUnArg(displayName) & "  class='msg_body" & GetImportantCss(replyMessageID) & "' style='" & textStyle & "'>" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactEmojiHTML & extraMessageHTML & "</div>" & ackHtml & reactedEmojiHTML & "<div class='sep'></div>"
    End Function

#End Region

End Class
