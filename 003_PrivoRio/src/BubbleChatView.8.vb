Imports System.Linq
Imports OM
Imports OM.DragDrop
Imports OM.Common

Partial Public Class BubbleChatView
    Implements IChatView


#Region "MailView"

    ''' <summary>
    ''' Builds the mail log entry: the subject is HTML-encoded, while attachedFiles and content are
    ''' inserted as given, and the content span gets the id "c_" followed by messageID so it can be
    ''' found by message.
    ''' </summary>
    Public Function GetViewLogMail(bgID As String, subject As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogMail
        ' IIf evaluates both branches before choosing, so the files block string is always built,
        ' but it only reaches the output when attachedFiles is neither Nothing nor empty.
        Return "<div id=""" & bgID & """><div id=""" & bgID & """ draggable=""false"" class=""msg_body""> Subject : " & System.Net.WebUtility.HtmlEncode(subject) & "</div><br />" & _
        IIf(Not String.IsNullOrEmpty(attachedFiles), _
            "<div id=""" & bgID & """ class=""msg_body""> Files Attached: " & attachedFiles & "</div><br />", _
            "") & _
            "<span id=""c_" & messageID & """ draggable=""false""  class=""msg_body"" >" & content & "</span><br /><br></div>"

    End Function

    ''' <summary>
    ''' The call image is chosen by HtmlHelper.GetCallImage from the same content that is then shown
    ''' as text, and the timestamp uses the full date-time format from Modcommon.
    ''' </summary>
    Public Function GetViewLogVoice(ByVal bgID As String, ByVal content As String, ByVal dt As DateTime) As String Implements IChatView.GetViewLogVoice
        Return [String].Concat("<div id=""", bgID, """ class=""msg_alertstatus_main""><div class='radius_box'>", HtmlHelper.GetCallImage(content), "<span class=""msg_alertstatus"">", content, "</span></div><div id=""newmsg""  class=""msg_time"">", Modcommon.ToFullDateTimeFormat(dt), "</div></div><div class='sep'></div>")
    End Function

#End Region

#Region "Messages_BulletedSeperator"

    ''' <summary>
    ''' Wraps the shared GetMessageHTML output in an mbox div whose ck attribute carries userID, so
    ''' one-on-one entries are keyed by user.
    ''' </summary>
    Public Function GetViewLogMessage(bgID As String, userID As Long, sameUser As Boolean, fromName As String, dt As DateTime, fileSep As String, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "", Optional userColor As String = "", Optional type As String = "", Optional reactedUsers As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetViewLogMessage
        Dim nameDiv As String = String.Empty
        Dim fileClass As String = String.Empty
        Dim messageHeader As String = String.Format("<div id='{0}' class='mbox' ck='{1}'>", bgID, userID)

        ' The name header is only produced for the first of a run of messages from one sender;
        ' later ones in the run pass an empty nameDiv.
        If Not sameUser Then
            nameDiv = GetNameHtml(fromName, dt, userColor, type)
        End If

        ' The image CSS class applies when the forwarded text is an image-file message, or when a
        ' file bullet is present and the content itself is an image-file message.
        If (Not String.IsNullOrEmpty(forwardMessage) AndAlso RegexHelper.IsImageFileMessage(forwardMessage)) OrElse (Not String.IsNullOrEmpty(fileBullet) AndAlso RegexHelper.IsImageFileMessage(content)) Then
            fileClass = Actions.GetFileImageCss(fileDescription)
        End If

        ' A replyMessageID of exactly "6" adds the important-message class on top of any image
        ' class.
        If replyMessageID = "6" Then
            fileClass += " important-message"
        End If
        ' This override comes after GetNameHtml has already used the caller's type, so only
        ' GetMessageHTML sees "S" for the current user's own messages.
        If fromName = ExClient.Client().Displayname Then
            type = "S"
        End If
        ' The message body is reply, then content, then forward, and the bullet class is "bullet"
        ' plus editbullet plus fileBullet; for example "E" and "F" give "bulletEF".
        Return String.Concat(messageHeader, GetMessageHTML(Nothing, fromName, replyMessage + content + forwardMessage, messageID, "bullet" & editbullet & fileBullet, "", readImg, sameUser, dt, "", False, "", isstarredmsg, "", "", fileDescription, nameDiv, fileClass, "", type, False, "", reactedUsers), "</div>")

    End Function

    Public Function GetViewlogGroupchatDisplayname(bgID As String, logo As String, users As String) As String Implements IChatView.GetViewlogGroupchatDisplayname
        Return "<div id=""" & bgID & """><div  class=""logfromName"">" & logo + "   " & users & "</div></div><br />"
    End Function

    Public Function GetViewlogGroupchatRightSideMessage(bgID As String, content As String, fromName As String, dt As DateTime) As String  Implements IChatView.GetViewlogGroupchatRightSideMessage
        Return BrowserHelper.GetRightSideHtml(content, Modcommon.IsTaskMsg(content), dt, fromName, "")
    End Function

    ''' <summary>
    ''' Group variant of GetViewLogMessage: ck carries gChatKey instead of a user ID, and the
    ''' sender's name colour comes from Gcolor.
    ''' </summary>
    Public Function GetViewLogGroupchatMessage(bgID As String, gChatKey As String, sameUser As Boolean, fromname As String, dt As DateTime, Gcolor As Hashtable, editbullet As String, fileBullet As String, readImg As String, messageID As String, content As String, replyMessage As String, forwardMessage As String, isstarredmsg As Boolean, Optional fileDescription As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "", Optional reactedUsers As String = "", Optional replyMessageID As String = "") As String Implements IChatView.GetViewLogGroupchatMessage
        Dim nameDiv As String = String.Empty

        Dim messageHeader As String = String.Format("<div id='{0}' class='mbox' ck='{1}'>", bgID, gChatKey)


        If Not sameUser Then
            ' A name missing from Gcolor gives Nothing, which CStr turns into an empty string, so
            ' no colour is passed.
            nameDiv = GetNameHtml(fromname, dt, CStr(Gcolor.Item(fromname)), "")
        End If

        ' Unlike the one-on-one path, no image class is computed, type is always empty, and the
        ' chat-room flag and chatKey are forwarded.
        Return String.Concat(messageHeader, GetMessageHTML(Nothing, fromname, replyMessage + content + forwardMessage, messageID, "bullet" + editbullet + fileBullet, "", readImg, sameUser, dt, "", True, "", isstarredmsg, "", "", fileDescription, nameDiv, CStr(IIf(replyMessageID = "6", " important-message", "")), "", "", isChatRoom, chatKey, reactedUsers), "</div>")
    End Function

#End Region


#Region "Css"

    Public Function GetDeleteMessageInlineStyle() As String Implements IChatView.GetDeleteMessageInlineStyle
        Return "margin-top:3px; font-size:8pt;font-family: segoe ui;line-height:20px;"
    End Function

    ''' <summary>
    ''' Returns no extra CSS, so this view adds no theme rules of its own.
    ''' </summary>
    Public Function GetThemeCSS() As String Implements IChatView.GetThemeCSS
        Return String.Empty
    End Function

#End Region

End Class
