Partial Public Class BubbleChatView
    Implements IChatView

    Public Function GetViewLogVoice(ByVal bgID As String, ByVal content As String, ByVal dt As Date) As String Implements IChatView.GetViewLogVoice
        Return "<div id=""" + bgID + """ class=""msg_alertstatus_main""><div class='radius_box'>" + HtmlHelper.GetCallImage(content) + "<span class=""msg_alertstatus"">" + content + "</span></div><div id=""newmsg""  class=""msg_time"">" + ToFullDateTimeFormat(dt) + "</div></div>" + "<div class='sep'></div>"
    End Function

    Public Function GetViewLogMessage(ByVal bgID As String, ByVal userID As Long, ByVal sameUser As Boolean, ByVal fromName As String, ByVal dt As Date, ByVal fileSep As String, ByVal editbullet As String, ByVal fileBullet As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, ByVal replyMessage As String, ByVal forwardMessage As String, isstarredmsg As Boolean, Optional ByVal fileDescription As String = "", Optional ByVal userColor As String = "", Optional ByVal type As String = "", Optional ByVal reactedUsers As String = "", Optional ByVal replyMessageID As String = "") As String Implements IChatView.GetViewLogMessage
        Dim displayNameHtml As String = String.Empty
        Dim forwardimg As String = String.Empty
        Dim div = String.Format("<div id='{0}' class='mbox' ck='{1}'>", bgID, userID)
        If Not sameUser Then
            displayNameHtml = GetNameHtml(fromName, dt, userColor, type)
        End If
        If Not String.IsNullOrEmpty(forwardMessage) AndAlso RegexHelper.IsImageFileMessage(forwardMessage) OrElse Not String.IsNullOrEmpty(fileBullet) AndAlso RegexHelper.IsImageFileMessage(content) Then
            forwardimg = Actions.GetFileImageCss(fileDescription)
        End If
        If replyMessageID = "6" Then
            forwardimg = forwardimg + " important-message"
        End If
        If fromName = ExClient.Client().Displayname Then
            type = "S"
        End If
        Return div + GetMessageHTML(Nothing, fromName, replyMessage + content + forwardMessage, messageID, "bullet" + editbullet + fileBullet, "", readImg, sameUser, dt, "", False, "", isstarredmsg, "", "", fileDescription, displayNameHtml, forwardimg, "", type, False, "", reactedUsers) + "</div>"
    End Function

    Public Function GetViewlogGroupchatDisplayname(ByVal bgID As String, ByVal logo As String, ByVal users As String) As String Implements IChatView.GetViewlogGroupchatDisplayname
        Return "<div id=""" + bgID + """><div  class=""logfromName"">" + logo + "   " + users + "</div></div><br />"
    End Function

    Public Function GetViewlogGroupchatRightSideMessage(ByVal bgID As String, ByVal content As String, ByVal fromName As String, ByVal dt As Date) As String Implements IChatView.GetViewlogGroupchatRightSideMessage
        Return BrowserHelper.GetRightSideHtml(content, IsTaskMsg(content), dt, fromName, bgID)
    End Function

    Public Function GetViewLogGroupchatMessage(ByVal bgID As String, ByVal gChatKey As String, ByVal sameUser As Boolean, ByVal fromname As String, ByVal dt As Date, ByVal Gcolor As Hashtable, ByVal editbullet As String, ByVal fileBullet As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, ByVal replyMessage As String, ByVal forwardMessage As String, isstarredmsg As Boolean, Optional ByVal fileDescription As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal chatKey As String = "", Optional ByVal reactedUsers As String = "", Optional ByVal replyMessageID As String = "") As String Implements IChatView.GetViewLogGroupchatMessage
        Dim displayNameHtml As String = String.Empty
        Dim div = String.Format("<div id='{0}' class='mbox' ck='{1}'>", bgID, gChatKey)
        If Not sameUser Then
            displayNameHtml = GetNameHtml(fromname, dt, Gcolor(fromname), "")
        End If
        Return div + GetMessageHTML(Nothing, fromname, replyMessage + content + forwardMessage, messageID, "bullet" + editbullet + fileBullet, "", readImg, sameUser, dt, "", True, "", isstarredmsg, "", "", fileDescription, displayNameHtml, IIf(replyMessageID = "6", " important-message", ""), "", "", isChatRoom, chatKey, reactedUsers) + "</div>"
    End Function

    Public Function GetDeleteMessageInlineStyle() As String Implements IChatView.GetDeleteMessageInlineStyle
        Return "margin-top:3px; font-size:8pt;font-family: segoe ui;line-height:20px;"
    End Function

    Public Function GetThemeCSS() As String Implements IChatView.GetThemeCSS
        Return String.Empty
    End Function
End Class
