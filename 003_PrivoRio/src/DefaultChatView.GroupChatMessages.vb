' Builds the HTML fragments that the chat view shows for group chat messages (incoming, outgoing,
' edited and deleted) and for voice and notification status lines. Each function concatenates
' helper output (bullet, multi-selection, reactions, extras, acknowledgement) around a msg_body
' div whose id is "c_" plus the message ID. The functions keep no state of their own and can be
' called in any order. Display names are HTML-encoded here, but content, reply and forward text
' are inserted as given, so callers must pass ready-made HTML.
Imports System.Drawing

Imports PrivoRio.Internalizable
Imports PrivoRio.Settings

Partial Public Class DefaultChatView
    Implements IChatView


    ''' <summary>
    ''' A name header is rendered only when sameUser is False, so consecutive messages from one
    ''' sender share one header. Acknowledgement markup is added only when ackMessage is non-empty.
    ''' </summary>
    Function GetGroupchatIncomingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, receivedDate As DateTime, _
                                         bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", _
                                         Optional forwardMessage As String = "", Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetGroupchatIncomingMessage

        Dim ackActions As String = String.Empty
        Dim hAction As String = String.Empty
        Dim multiSelection As String = String.Empty

        ' Nothing is turned into an empty string so that the Select Case and the important-message
        ' helpers below always receive a string.
        If replyMessageID Is Nothing Then
            replyMessageID = String.Empty
        End If

        ' The value "4" skips the multi-selection markup. Any other value, including empty, gets
        ' it. The same value later drives InjectImportantIcon and GetImportantCss.
        Select Case replyMessageID
            Case "4"
                ' Do not update until designed, since there will be extra button with the message
            Case Else
                multiSelection = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End Select


        ' The acknowledgement bullet gets the "ack-s-status" class only when the sender's display
        ' name equals the current client's display name. The table name passed to the helpers is
        ' derived from the received date.
        If Not String.IsNullOrEmpty(ackMessage) Then
            ackActions = GetAckBulletMessage(xArg, messageID, ackMessage, Modcommon.OMLOGDB.CTableName(receivedDate), IIf(displayName = ExClient.Client.Displayname, "ack-s-status", ""), True, displayName, "")

            ' An extra acknowledgement button is emitted only when the class read from ackMessage
            ' is exactly "r-inactive".
            If StringHelper.GetClassnameFromHTML(ackMessage) = "r-inactive" Then
                hAction = GetAckButton(xArg, messageID, Modcommon.OMLOGDB.CTableName(receivedDate))
            End If


        End If

        ' This stays empty for grouped messages from the same user, so no header is prepended.
        Dim nick As String = String.Empty

        If sameUser = False Then
            Dim luser As LUser = UserCollection.GetUserByName(displayName)
            Dim profile As String = GetUserProfileHtml(luser, displayName)

            ' The profile HTML ({3}) comes first in the container, followed by the colour ({0}),
            ' the encoded name ({1}) and the full timestamp ({2}).
            nick = String.Format("<div class='name-container'>{3}<span class=""nickname"" style='color:{0}'>{1} </span><span class=""msg_time"">{2}</span></div><div class='sep'></div>", xArg.Gcolor(displayName), System.Net.WebUtility.HtmlEncode(displayName), Modcommon.ToFullDateTimeFormat(receivedDate), profile)

        End If


        Dim Reacts As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reacteds As String = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMessage As String = BrowserHelper.GetExtraMessageHtml(xArg, messageID)


        ' The content is rewritten before assembly so that any icon is placed inside the body div.
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)

        ' The order is header, bullet, multi-selection, then the body div. The body is capped at
        ' max-width:70% only when acknowledgement markup follows, and the button and
        ' acknowledgement sit after the body before the reactions.
        Return nick & GetBulletMessage(messageID, readImg, "", bulletStyle, xArg.IsChatRoom, receivedDate, xArg.Key, displayName, xArg.IsGroupChat) & multiSelection _
                & "<div id='c_" & messageID & "' " & Modcommon.GetTmArg(receivedDate) & Modcommon.GetUnArg(displayName) & " class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' style='" & textStyle & IIf(Not String.IsNullOrEmpty(ackActions), ";max-width:70%", "") & "'>" _
                & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & Reacts & extraMessage _
                & "</div>" & hAction & ackActions & reacteds & "<div class='sep'></div>"
    End Function

    ''' <summary>
    ''' This mirrors the incoming builder but has no forwardMessage and takes no acknowledgement
    ''' path. Its header span uses the currentusernickname class and carries a dt attribute.
    ''' </summary>
    Function GetGroupchatOutgoingMessage(chatForm As ChatMaster, xArg As ExtendsChatArgs, messageID As String, sameUser As Boolean, displayName As String, sentDate As DateTime, _
                                         bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", _
                                         Optional ackMessage As String = "", Optional isRTLLanguage As Boolean = False, Optional fileDescription As String = "", Optional customCss As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetGroupchatOutgoingMessage
        ' The time is formatted with the invariant culture so the AM/PM marker is not localized.
        ' For example, 14:05 becomes dt='02:05 PM'.
        Dim dt As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Dim nick As String = String.Empty
        Dim multiSelection As String = String.Empty

        If replyMessageID Is Nothing Then
            replyMessageID = String.Empty
        End If

        Select Case replyMessageID
            Case "4"
                ' Do not update until designed, since there will be extra button with the message
            Case Else
                multiSelection = BrowserHelper.GetMultiSelectionMessageHtml(xArg, messageID)
        End Select

        If sameUser = False Then
            Dim luser As LUser = UserCollection.GetUserByName(displayName)

            Dim profile As String = GetUserProfileHtml(luser, displayName)

            ' The dt attribute string ({0}) is spliced directly into the span tag, and the profile
            ' HTML ({4}) leads the container.
            nick = String.Format("<div class='name-container'>{4}<span class=""currentusernickname"" {0} style='color:{1}' >{2} </span><span class=""msg_time"">{3}</span></div><div class='sep'></div>", dt, xArg.Gcolor(displayName), System.Net.WebUtility.HtmlEncode(displayName), Modcommon.ToFullDateTimeFormat(sentDate), profile)
        End If

        Dim Reacts As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
        Dim reacteds As String = BrowserHelper.GetReactedEmojiHtml(messageID, sameUser, "", False)
        Dim extraMessage As String = BrowserHelper.GetExtraMessageHtml(xArg, messageID)

        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        ' Unlike the incoming version, no max-width is appended and no acknowledgement markup
        ' follows the body.
        Return nick & GetBulletMessage(messageID, readImg, "", bulletStyle, xArg.IsChatRoom, sentDate, xArg.Key, displayName, xArg.IsGroupChat) & multiSelection _
                & "<div id='c_" & messageID & "' " & Modcommon.GetTmArg(sentDate) & Modcommon.GetUnArg(displayName) & " class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' style='" & textStyle & "'>" _
                & replyMessage & content & GetFileDescriptionHtml(fileDescription) & Reacts & extraMessage _
                & "</div>" & reacteds & "<div class='sep'></div>"



    End Function

    ''' <summary>
    ''' The header is always rendered, regardless of the sender. The bullet uses the edit_bullet
    ''' class with isGroupChat passed as False, and the fragment ends with a line break instead of a
    ''' sep div.
    ''' </summary>
    Function GetEditMessage(messageID As String, displayName As String, sentDate As DateTime, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", _
        Optional isChatRoom As Boolean = False, Optional chatKey As String = "") As String Implements IChatView.GetEditMessage

        Dim dt As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "

        Return "<span class=""nickname"" " & dt & ">" & System.Net.WebUtility.HtmlEncode(displayName) & " </span><span id=""newmsg"" class=""msg_time"">" & ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>" _
                & GetBulletMessage(messageID, readImg, "edit_bullet", bulletStyle, isChatRoom, sentDate, chatKey, displayName, False) & "<div id=""c_" & messageID & """class=""msg_body"" style='" & textStyle & "'>" & replyMessage & content & "</div><br />"

    End Function

    ''' <summary>
    ''' The original text is replaced by fixed grey notice text. The bullet uses the delete image, a
    ''' fixed 1/1/1900 date and an empty chat key and name.
    ''' </summary>
    Function GetDeleteMessage(messageID As String, displayName As String, sentDate As DateTime) As String Implements IChatView.GetDeleteMessage
        Dim dt As String = " dt='" & sentDate.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "' "
        Return "<span class=""nickname"" " & dt & ">" & System.Net.WebUtility.HtmlEncode(displayName) & " </span><span id=""newmsg"" class=""msg_time"">" & ToFullDateTimeFormat(sentDate) & "</span><div class='sep'></div>" _
                & GetBulletMessage(messageID, HtmlHelper.GetBulletImage("", "delete"), "edit_bullet", "height:12pt", False, #1/1/1900#, "", "", False) & "<div id=""c_" & messageID & """class=""msg_body"" style='margin-top:4px; color: grey;font-size:8pt;'>This message has been removed</div><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' The same content string chooses the call image and is also shown as the status text.
    ''' </summary>
    Function GetVoiceMessage(content As String, receivedDate As Date) As String Implements IChatView.GetVoiceMessage
        Return "<div class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div>" _
                & "<div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(receivedDate) & "</div></div><div class='sep'></div>"
    End Function

    ''' <summary>
    ''' The id attribute is emitted only for a non-empty bgID. For example, "x" becomes id='x',
    ''' while an empty value leaves the {2} slot blank.
    ''' </summary>
    Function GetNotificationMessage(bgID As String, content As String, receivedDate As Date) As String Implements IChatView.GetNotificationMessage
        If Not String.IsNullOrEmpty(bgID) Then
            bgID = String.Format("id='{0}'", bgID)
        End If
        Return String.Format("<div {2} class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div><div class='msg_time'>{1}</div></div><div class='sep'></div>", content, ToFullDateTimeFormat(receivedDate), bgID)

    End Function
End Class

 
