Imports System.IO
Imports System.Net
Imports System.Text
Imports OM.Common
Imports OM.User

''' <summary>
''' Styles, scripts and HTML fragments of the chat history log page (CentralLog / ViewLog). The
''' fragments follow ServerManager's central log helper; images are written once into the
''' plug-in's temp folder and linked as file URIs.
''' </summary>
Public NotInheritable Class HtmlHelper

#Region "Styles"
    ''' <summary>The log page: date boxes, sender headers, message rows, replies, files and the load-more row.</summary>
    Public Shared Function GetStyles() As String
        Dim css As XElement = <string>
body{margin-top:0px;overflow-y:auto;overflow-x:hidden;font-family:Segoe UI;font-size:12px;word-wrap:break-word;}
p{margin:0px;padding:0px;line-height:20px;}
#greybk{background-color:#f7f7f7;clear:both;width:100%;float:left;}
#whitebk{background-color:#fcfcfc;clear:both;width:100%;float:left;}
.logdateorange{color:#f08a24;font-weight:bold;padding:8px 10px 0px 10px;}
.datebox{float:left;width:36px;margin:4px 10px;text-align:center;border:1px solid #f08a24;border-radius:4px;}
.datefont{font-size:16px;font-weight:bold;color:#f08a24;}
.monthfont{font-size:10px;color:#f08a24;}
.nameheader{clear:both;padding:6px 10px;font-weight:bold;}
.logfromname{padding:6px 10px 2px 10px;font-weight:bold;}
.logfromname img{width:20px;height:20px;border-radius:10px;vertical-align:middle;}
.nickname{font-weight:bold;}
.msg_time{color:#8a8a8a;font-size:10px;padding-left:10px;}
.padding-top4{padding-top:4px;}
.msg_body{padding:2px 10px 2px 30px;line-height:18px;}
.msg_leftgc{padding-left:30px;}
.msg_alertstatus_main{padding:4px 10px;}
.msg_alertstatus{border-left:3px solid #319aff;padding-left:6px;}
.bullet{float:left;padding-left:12px;}
.edit_bullet{opacity:0.6;}
.sep{clear:both;}
.reply{margin:2px 10px 2px 30px;padding:4px 8px;border-left:3px solid #319aff;background-color:#eef4fd;cursor:pointer;}
.reply_name{font-weight:bold;padding-right:6px;}
.reply_message{color:#555555;max-height:40px;overflow:hidden;}
.radius_box{display:inline-block;padding:4px 8px;border:1px solid #dddddd;border-radius:6px;}
.file_link{color:#319aff;cursor:pointer;text-decoration:underline;}
.file_format,.small_file{vertical-align:middle;}
.plugin_file{max-width:200px;cursor:pointer;}
.previous_message{text-align:center;padding:6px;cursor:pointer;}
.previous_message .load{display:none;}
.important-message{border-left:3px solid #e74c3c;}
.mention-user{color:#319aff;}
</string>
        Return css.Value
    End Function

    ''' <summary>The library's checkbox style, shared with the chat window.</summary>
    Public Shared Function GetCustomCheckboxCSS() As String
        Return OM.Common.HtmlHelper.GetCustomCheckboxCSS()
    End Function

    Public Shared Function GetVotePollCSS() As String
        Return ".poll{margin:4px 10px 4px 30px;padding:6px 10px;border:1px solid #dddddd;border-radius:6px;}" & vbCrLf &
               ".poll-question{font-weight:bold;padding-bottom:4px;}" & vbCrLf &
               ".poll-option{padding:2px 0px;}"
    End Function

    Public Shared Function GetReactMessageCSS() As String
        Return ".react-message{padding:0px 10px 2px 30px;}" & vbCrLf &
               ".react-emoji{display:inline-block;margin-right:4px;padding:0px 6px;border:1px solid #dddddd;border-radius:10px;font-size:11px;}"
    End Function

    Public Shared Function GetTooltipCSS() As String
        Return "[title]{cursor:default;}"
    End Function

    Public Shared Function GetEmojiMenuCSS() As String
        Return ".emoji{width:18px;height:18px;vertical-align:middle;}"
    End Function

    ''' <summary>The library's slim scroll bar, as the other plug-in pages use it.</summary>
    Public Shared Function GetSlimScrollBarCSS() As String
        Return Func.GetCustomScrollbarMinCSS()
    End Function
#End Region

#Region "Scripts"
    ''' <summary>Page functions the log window calls through InvokeScript, and the links in the log.</summary>
    Public Shared Function GetJavascript() As String
        Dim js As XElement = <string><![CDATA[
function ellipsizetext(classname) {
  var els = document.getElementsByClassName ? document.getElementsByClassName(classname) : [];
  for (var i = 0; i < els.length; i++) {
    var ele = els[i];
    var words = ele.innerHTML.split(' ');
    while (ele.scrollHeight > ele.offsetHeight && words.length > 0) {
      words.pop();
      ele.innerHTML = words.join(' ') + '...';
    }
  }
}
function showprevmsgloader(id) {
  var par = document.getElementById(id);
  if (!par) return;
  par.getElementsByTagName('img')[0].style.display = 'inline';
  par.getElementsByTagName('span')[0].style.display = 'none';
}
function hideprevmsgloader(id) {
  var par = document.getElementById(id);
  if (!par) return;
  par.style.display = 'none';
}
function scrolltoelement(id) {
  var ele = document.getElementById(id);
  if (ele) ele.scrollIntoView();
}
function openinnewtab(url) {
  window.external.OpenURL(url);
}
function openurl(url) {
  window.external.OpenURL(url);
}
]]></string>
        Return js.Value
    End Function

    ''' <summary>updatereactmessage puts the reactions of one message (GetReactedEmojiHtml) into its row.</summary>
    Public Shared Function GetReactMessageJS() As String
        Return "function updatereactmessage(id, html) {" & vbCrLf &
               "  var ele = document.getElementById('react_' + id);" & vbCrLf &
               "  if (ele) ele.innerHTML = html;" & vbCrLf &
               "}"
    End Function

    Public Shared Function GetSlimScrollBarJS() As String
        Return Func.GetCustomScrollbarJS()
    End Function
#End Region

#Region "Fragments"
    ''' <summary>
    ''' The reactions of a message, one chip per emoji with its count and who reacted in the
    ''' tooltip. Without isUpdate the chips come inside the react_&lt;id&gt; holder the page later
    ''' refreshes; with no reactions the holder is empty.
    ''' </summary>
    Public Shared Function GetReactedEmojiHtml(messageID As String, reactedUsers As List(Of ReactedUserDetails), isUpdate As Boolean) As String
        Dim sb As New StringBuilder()
        If reactedUsers IsNot Nothing Then
            For Each g In reactedUsers.GroupBy(Function(r) r.Emoji)
                sb.AppendFormat("<span class='react-emoji' title='{0}'>{1} {2}</span>",
                                WebUtility.HtmlEncode(String.Join(", ", g.Select(Function(r) r.Name))), WebUtility.HtmlEncode(g.Key), g.Count())
            Next
        End If
        If isUpdate Then Return sb.ToString()
        Return String.Format("<div class='react-message' id='react_{0}'>{1}</div>", messageID, sb)
    End Function

    Public Shared Function GetBulletImage(Optional title As String = "", Optional cssclass As String = "") As String
        Return EmbedImageToHtmlImage(My.Resources.bullets, "bullets.png", title, cssclass)
    End Function

    ''' <summary>The user's photo beside a sender name; a user the client does not know gets the blank bullet.</summary>
    Public Shared Function GetUserImage(user As UserInfo, name As String, align As String) As String
        Dim photo As String = UserServices.GetUserPhotoPath(user, name)
        If String.IsNullOrEmpty(photo) OrElse Not File.Exists(photo) Then photo = SaveImage(My.Resources.Male_online, "online.png")
        Return String.Format("<img src='{0}' align='{1}' />", ToUri(photo), align)
    End Function

    Public Shared Function EmbedImageToHtmlImage(img As Image, fileName As String, Optional title As String = "", Optional cssclass As String = "") As String
        Return EmbedImageToHtmlImage(SaveImage(img, fileName), title, cssclass)
    End Function

    Public Shared Function EmbedImageToHtmlImage(fileFullPath As String, Optional title As String = "", Optional cssclass As String = "", Optional width As Int16 = 0, Optional height As Int16 = 0) As String
        Dim w As String = String.Empty
        Dim h As String = String.Empty
        If width > 0 Then w = String.Format("width={0}", width)
        If height > 0 Then h = String.Format("height={0}", height)
        Return String.Format("<img src='{0}' class='{1}' title='{2}' {3} {4}/>", ToUri(fileFullPath), cssclass, title, w, h)
    End Function

    Public Shared Function EmbedImageToSourcePath(img As Image, fileName As String) As String
        Try
            Return ToUri(SaveImage(img, fileName))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetNormalCallImage() As String
        Return EmbedImageToSourcePath(My.Resources.voice_chat1, "voice_call.png")
    End Function

    Public Shared Function GetMissedCallImage() As String
        Return EmbedImageToSourcePath(My.Resources.miss_call, "miss_call.png")
    End Function

    ''' <summary>A reply code of "6" marks an important message, as in the chat window.</summary>
    Public Shared Function GetImportantCss(replyMessageID As String) As String
        Return If(replyMessageID = "6", " important-message", "")
    End Function

    Public Shared Function InjectImportantIcon(msg As String, replyMessageID As String) As String
        If replyMessageID <> "6" Then Return msg
        Return "<span class='important-icon' title='Important'>&#10071;</span> " & msg
    End Function

    ''' <summary>
    ''' A plug-in file link: an image shows as a picture, anything else as a file icon and its name;
    ''' a click opens the address.
    ''' </summary>
    Public Shared Function GetPluginFileHTML(url As String) As String
        Dim img As String = url
        Try
            Dim fileArray As String() = url.Split("/"c)
            Dim filename As String = WebUtility.UrlDecode(IO.Path.GetFileName(fileArray(fileArray.Length - 1)))
            Dim fileUrl As String = url
            If Not fileUrl.ToLower.StartsWith("http") Then fileUrl = String.Format("http:{0}", fileUrl)
            If ImageHandler.IsValidImageExtension(filename) Then
                img = String.Format("<img class='plugin_file' src='{0}' onclick='javascript:openinnewtab(""{1}"")' />", WebUtility.HtmlEncode(fileUrl), StringHelper.ToScriptString(url))
            Else
                img = String.Format("<img class='plugin_file' src='{0}' onclick='javascript:openinnewtab(""{1}"")' /> {2}", ImageHandler.GetExtensionImgString(filename), StringHelper.ToScriptString(url), WebUtility.HtmlEncode(filename))
            End If
        Catch ex As Exception
            LogData("GetPluginFileHTML", ex)
        End Try
        Return img
    End Function

    ''' <summary>
    ''' A reply: msg is the JSON message (JsonMessage) with the quoted messages; each quoted message
    ''' becomes a block that scrolls to the original (c_&lt;replyId&gt;). jMessage is given back for
    ''' the caller to show its own text. A text that is no JSON comes back as it is.
    ''' </summary>
    Public Shared Function GetReplyMessage(messageID As String, ByRef jMessage As JsonMessage, msg As String, userId As Long, groupChatKey As String, replyId As String,
                                           Optional hashColor As Hashtable = Nothing, Optional bgColor As String = "") As String
        Try
            jMessage = JsonToObject(Of JsonMessage)(msg)
            If jMessage Is Nothing OrElse String.IsNullOrEmpty(replyId) Then Return String.Empty
            Dim sb As New StringBuilder()
            ' Group chats (no user) colour each name; a single chat uses the reply blue.
            Dim color As String = "#319aff"
            For Each umsgs As JsonMessageDetails In jMessage.UsersMessages
                If userId = 0 AndAlso hashColor IsNot Nothing AndAlso hashColor.ContainsKey(umsgs.Displayname) Then color = CStr(hashColor(umsgs.Displayname))
                sb.AppendFormat("<div id='r_{0}' class='reply' {1} onclick='javascript:scrolltoelement(""c_{2}"")'>", messageID,
                                If(String.IsNullOrEmpty(bgColor), "", String.Format("style='background-color:{0}'", bgColor)), replyId)
                sb.AppendFormat("<span class='reply_name' style='color:{1}'>{0}</span><span class='msg_time'>{2}</span><br />",
                                WebUtility.HtmlEncode(umsgs.Displayname), color, WebUtility.HtmlEncode(umsgs.Date))
                sb.AppendFormat("<div class='reply_message'>{0}</div>", WebUtility.HtmlEncode(umsgs.Message).Replace(vbNewLine, "<br>"))
                sb.Append("</div><div class='sep'></div>")
            Next
            Return sb.ToString()
        Catch ex As Exception
            jMessage = Nothing
            Return msg
        End Try
    End Function
#End Region

    ''' <summary>Writes the image into the plug-in's temp folder once and returns its path.</summary>
    Private Shared Function SaveImage(img As Image, fileName As String) As String
        Dim folder As String = If(String.IsNullOrEmpty(ModCommon.TEMP_APPDATA_PATH), Path.GetTempPath(), ModCommon.TEMP_APPDATA_PATH)
        Directory.CreateDirectory(folder)
        Dim filePath As String = Path.Combine(folder, fileName)
        If Not File.Exists(filePath) Then img.Save(filePath)
        Return filePath
    End Function

    Private Shared Function ToUri(filePath As String) As String
        Try
            Return New Uri(filePath).AbsoluteUri
        Catch
            Return filePath
        End Try
    End Function

End Class
