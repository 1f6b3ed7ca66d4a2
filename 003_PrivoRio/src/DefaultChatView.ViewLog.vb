Imports OM.ChatCommand
Imports OM.Common
Imports OM.DragDrop
Imports OM.File
Imports OM.Plugin
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports OM.PromotionMsg
Imports PrivoRio.Common.Common
Imports PrivoRio.Resources
Imports System.Text
Imports System.Web

Partial Public Class DefaultChatView
    Implements IChatView
    Public Function GetViewFileLogHtml(ByVal chatKey As String, ByVal createdTime As Date, ByVal filename As String,
                                       ByVal filepath As String, ByVal filemode As String, ByVal fromname As String,
                                       ByVal filehash As String, Optional ByVal isGroupFile As Boolean = False,
                                       Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0,
                                       Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "",
                                       Optional ByVal messageID As String = "", Optional ByVal fileID As String = "",
                                       Optional ByVal parentKey As String = "", Optional ByVal errorMessage As String = "") As String Implements IChatView.GetViewFileLogHtml
        Dim sb As New Text.StringBuilder()
        Dim openfile = HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
        Dim imgPath As String
        Dim fileLocalUri As String = String.Empty
        Dim isImage As Boolean = ImageHandler.IsValidImageExtension(filepath)
        Dim size As Integer = IMAGE_MAX_SIZE, height As Integer = IMAGE_MAX_SIZE
        Dim file As String = System.IO.Path.GetFileName(filename)
        If String.IsNullOrEmpty(file) AndAlso Not String.IsNullOrEmpty(filepath) Then
            file = System.IO.Path.GetFileName(filepath)
        End If
        Dim fileExists = True
        Dim isAudio As Boolean
        Dim fileUri As String
        Dim errorFile As Boolean
        Try
            If Not isImage Then
                isAudio = ImageHandler.IsAudioFile(filepath)
            End If
            If String.IsNullOrEmpty(filepath) Then
                filepath = filename
            ElseIf IO.Path.IsPathRooted(filepath) Then
                fileLocalUri = New Uri(filepath, True).AbsoluteUri
                fileLocalUri = fileLocalUri.Replace("&", "&amp;").Replace("""", "&quot;")
                fileUri = New Uri(filepath, True).AbsoluteUri
            End If

            Dim filenamesize = Modcommon.GetTextSize(file).Width + 5
            Dim fileHtml As String = HttpUtility.HtmlEncode(file)
            If fileLocalUri.Contains("'") OrElse fileLocalUri.Contains("%E2%80%99") OrElse fileLocalUri.Contains("’") Then
                fileUri = Func.ConvertCharacterToHTML(fileUri)
                fileLocalUri = fileLocalUri.Replace("'", "\'")
                fileLocalUri = fileLocalUri.Replace("’", "&#8217;")
                fileLocalUri = fileLocalUri.Replace("%E2%80%99", "&#8217;")
            End If
            If isImage Then
                If (imageWidth > 0 AndAlso imageHeight > 0) Then
                    ImageHelper.GetAvgSize(CInt(imageWidth), CInt(imageHeight), size, height)
                Else
                    ImageHelper.GetAvgSize(filepath, size, height)
                End If
            End If
            imgPath = ImageHandler.GetExtensionImgString(filepath)
            Dim imgName = System.IO.Path.GetFileName(imgPath)
            If Not System.IO.File.Exists(filepath) Then
                isImage = False
                fileExists = False
                isAudio = False
            End If
            filemode = filemode.ToLower
            Select Case filemode
                Case "file sent", "offline"
                    sb.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime), IIf(isImage OrElse isAudio, "s_file_container", "")).Append(vbNewLine)
                    If isImage Then
                        sb.Append("<div class='small_file' style='display:inline;'><img src=""" & fileUri & """ onerror=""javascript:errorimage(this, '" & imgName & "')"" alt=""" & fileHtml & """ width='" & size & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & fileLocalUri & "')"" />").Append("</div>")
                    ElseIf isAudio Then
                        sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(fileUri))
                        sb.Append("</div>")
                    Else
                        sb.Append("<div class='file_format'><img src=""" & imgPath & """ alt=""" & fileHtml & """ onclick=""window.external.OpenReceivedFile('" & fileLocalUri & "')"" /></div>")
                    End If
                    If isImage OrElse isAudio Then
                        sb.Append("<div class='s_file_block_size'>")
                    End If
                    sb.AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(fileHtml).Append(vbNewLine)
                    sb.Append("</div>").Append(vbNewLine)
                    If isImage OrElse isAudio Then
                        sb.Append("</div>")
                    End If
                    If fileExists = False AndAlso SAVE_FILE_ON_SERVER Then
                        sb.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbNewLine)
                        sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & Modcommon.ToStandardDateString(createdTime) & "', '" & filehash & "', '" & EncodeScriptAttributeArg(filename) & "', '" & EncodeScriptAttributeArg(fromname) & "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbNewLine)
                        sb.Append("<div class='status'></div>")
                        sb.Append("</div>").Append(vbNewLine)
                    End If
                    sb.Append("</div>")
                Case "cancelled received", "cancelled sent", "timeout", "failed", "nodevices", "larger file size", "pending"
                    sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbNewLine)
                    If isImage Then
                        sb.Append("<div class='small_file' style='display:inline;'><img src=""" & fileUri & """ onerror=""javascript:errorimage(this, '" & imgName & "')"" alt=""" & fileHtml & """ width='" & size & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & fileLocalUri & "')"" />").Append("</div>")
                    Else
                        sb.Append("<div class='file_format'><img src=""" & imgPath & """ alt=""" & fileHtml & """ onclick=""window.external.OpenReceivedFile('" & fileLocalUri & "')"" /></div>")
                    End If
                    Dim statuscss = String.Empty
                    Dim statusMessage As String
                    Select Case filemode
                        Case "timeout"
                            statusMessage = "Timeout"
                        Case "nodevices"
                            If Not String.IsNullOrEmpty(errorMessage) Then
                                statusMessage = errorMessage
                                statuscss = " status-alert"
                                Exit Select
                            End If
                            statusMessage = "No Device Found"
                        Case "larger file size"
                            errorFile = True
                            If Not String.IsNullOrEmpty(errorMessage) Then
                                statusMessage = errorMessage
                            Else
                                statusMessage = "Denied: Larger File Size"
                            End If
                            statuscss = " status-alert"
                        Case "failed", "pending"
                            statusMessage = "Failed"
                        Case Else
                            statusMessage = "Cancelled"
                    End Select
                    sb.Append("<div class='filename'>").Append(fileHtml)
                    sb.AppendFormat("<div class='status{1}'>{0}</div>", ChangeLanguageForText(statusMessage), statuscss)
                    sb.Append("</div>").Append(vbNewLine)
                    If fileType = "R" AndAlso Not errorFile Then
                        sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                        sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & Modcommon.ToStandardDateString(createdTime) & "', '" & filehash & "', '" & EncodeScriptAttributeArg(filename) & "', '" & EncodeScriptAttributeArg(fromname) & "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" & ChangeLanguageForText("Download") & "</span>")
                        sb.Append("</div>").Append(vbNewLine)
                    End If
                    sb.Append("</div>")
                Case "file received"
                    sb.AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime), IIf(isImage OrElse isAudio, "r_file_container", "")).Append(vbNewLine)
                    If isImage Then
                        sb.Append("<div class='small_file' style='display:inline;'><img src=""" & fileUri & """ onerror=""javascript:errorimage(this, '" & imgName & "')"" alt=""" & fileHtml & """ width='" & size & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & fileLocalUri & "')"" />").Append("</div>")
                    ElseIf isAudio Then
                        sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(fileUri))
                        sb.Append("</div>")
                    Else
                        sb.Append("<div class='file_format'><img src=""" & imgPath & """ alt=""" & fileHtml & """ onclick=""window.external.OpenReceivedFile('" & fileLocalUri & "')"" /></div>")
                    End If
                    Dim statuscss = String.Empty
                    sb.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImage, "r_file_block_size", ""), statuscss)
                    sb.AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(fileHtml).Append("</div><br />")
                    If fileExists Then
                        sb.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isImage OrElse isAudio, "", "display:block;"))
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & fileLocalUri & "')"">" & ChangeLanguageForText("Open") & "</span>")
                        sb.Append("<span class='fsep'>.</span>")
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileLocalUri & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                        sb.Append("<span class='fsep'>.</span>")
                        sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileLocalUri & "')"">" & ChangeLanguageForText("Move") & "</span>")
                        sb.Append("</div>")
                    Else
                        sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbNewLine)
                        sb.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & chatKey & "','" & Modcommon.ToStandardDateString(createdTime) & "', '" & filehash & "', '" & EncodeScriptAttributeArg(filename) & "', '" & EncodeScriptAttributeArg(fromname) & "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbNewLine)
                        sb.Append("<div class='status'></div>")
                        sb.Append("</div>").Append(vbNewLine)
                    End If
                    sb.Append("</div>")
                    sb.Append("</div>")
            End Select
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
            Return String.Empty
        End Try
    End Function

    Public Function GetViewLogAnnouncementDisplayname(ByVal bgID As String, ByVal bgColor As String, ByVal fromName As String, ByVal dt As Date, ByVal type As String) As String Implements IChatView.GetViewLogAnnouncementDisplayname
        Dim lbltext As String

        If type.Equals("R") Then
            lbltext = "   Announcement From: "
        Else
            lbltext = "   Announcement To: "
        End If
        Return "<div id=""" & bgID & """ class='" & bgColor & "'><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.ann3, "ac6.png", , "bottom") & lbltext & System.Net.WebUtility.HtmlEncode(fromName) & "</span> <span class=""msg_timeannounce"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span></div><br />"
    End Function

    Public Function GetViewLogMailDisplayname(ByVal bgID As String, ByVal fromName As String, ByVal dt As Date, Optional ByVal ccName As String = "", Optional ByVal type As String = "") As String Implements IChatView.GetViewLogMailDisplayname
        Dim lbltext As String
        If type = "R" Then
            lbltext = "   Mail From: "
        Else
            lbltext = "   Mail To: "
        End If
        Return "<div id=""" & bgID & """><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.emaill, "ac3.png", , "bottom") & lbltext & System.Net.WebUtility.HtmlEncode(fromName) & "</span> <span class=""msg_timeannounce"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span>" & IIf(Not String.IsNullOrEmpty(ccName), "<div  class=""logfromname"">   Mail CC: " & System.Net.WebUtility.HtmlEncode(ccName) & "</div>", "") & "</div><br />"
    End Function

    Public Function GetViewlogDisplaynameHTML(ByVal bgID As String, ByVal userID As Long, ByVal displayName As String) As String Implements IChatView.GetViewlogDisplaynameHTML
        Return "<br /><div id=""" & bgID & """><div  class=""logfromname "">" & HtmlHelper.GetUserImage(UserCollection.GetUser(userID)) & "   " & System.Net.WebUtility.HtmlEncode(displayName) & "</div></div><div class='sep'></div>"
    End Function

    Public Function GetViewLogAnnouncement(ByVal bgID As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, Optional ByVal attachedFiles As String = "") As String Implements IChatView.GetViewLogAnnouncement
        Return IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ draggable=""false"" class=""single_inline fileattched""> Files Attached : " & attachedFiles & "</div>", "") & "<div id=""" & bgID & """><span id=""c_" & messageID & """ class=""bullet"">" & readImg & "</span><span draggable=""false"" class=""msg_body"" id='c_" & messageID & "' >" & content & "</span><br /><br></div>"
    End Function

    Public Function GetViewLogMail(ByVal bgID As String, ByVal subject As String, ByVal readImg As String, ByVal messageID As String, ByVal content As String, Optional ByVal attachedFiles As String = "") As String Implements IChatView.GetViewLogMail
        Return "<div id=""" & bgID & """><div id=""" & bgID & """ draggable=""false"" class=""msg_body""> Subject : " & System.Net.WebUtility.HtmlEncode(subject) & "</div><br />" & IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ class=""msg_body""> Files Attached: " & attachedFiles & "</div><br />", "") & "<span class=""bullet"">" & readImg & "</span><span draggable=""false""  class=""msg_body"" id='c_" & messageID & "' >" & content & "</span><br /><br></div>"
    End Function

    Public Function GetViewLogVoice(ByVal bgID As String, ByVal content As String, ByVal dt As Date) As String Implements IChatView.GetViewLogVoice
        Return "<div id=""" & bgID & """ class=""msg_alertstatus_main""><div class='radius_box'>" & HtmlHelper.GetCallImage(content) & "<span class=""msg_alertstatus"">" & content & "</span></div><div id=""newmsg""  class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</div></div><div class='sep'></div>"
    End Function

    Public Function GetViewLogMessage(ByVal bgID As String, ByVal userID As Long, ByVal sameUser As Boolean,
                                      ByVal fromName As String, ByVal dt As Date, ByVal fileSep As String,
                                      ByVal editbullet As String, ByVal fileBullet As String, ByVal readImg As String,
                                      ByVal messageID As String, ByVal content As String, ByVal replyMessage As String,
                                      ByVal forwardMessage As String, ByVal isstarredmsg As Boolean,
                                      Optional ByVal fileDescription As String = "", Optional ByVal userColor As String = "",
                                      Optional ByVal type As String = "", Optional ByVal reactedUsers As String = "",
                                      Optional ByVal replyMessageID As String = "") As String Implements IChatView.GetViewLogMessage
        Dim ImportantMsges As String = ""
        Dim isMe = BrowserHelper.IsCurrentUser(fromName, type)
        If isstarredmsg = True Then
            ImportantMsges = GetStarredMessage(messageID, IIf(sameUser = True, "starred-s", ""))
        End If
        Dim reactedMessage = String.Empty
        Dim reactedIcon = String.Empty
        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        Return "<div id='" & bgID & "'>" & IIf(sameUser = False, "<span class='" & IIf(isMe, "currentusernickname", "nickname") & "' dt='" & dt.ToString("hh:mm tt", CultureInfo.InvariantCulture) & "'> " & System.Net.WebUtility.HtmlEncode(fromName) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>", "") & fileSep & GetBulletMessage(messageID, readImg, editbullet & fileBullet, , , dt, , fromName) & "<div draggable='false' class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' id='c_" & messageID & "' " & GetTmArg(dt) & GetUnArg(fromName) & " >" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactedMessage & "</div>" & ImportantMsges & reactedIcon & "</div><div class='sep'></div>"
    End Function

    Public Function GetViewlogGroupchatDisplayname(ByVal bgID As String, ByVal logo As String, ByVal users As String) As String Implements IChatView.GetViewlogGroupchatDisplayname
        Return "<div id=""" & bgID & """><div  class=""logfromName"">" & logo & "   " & users & "</div></div><br />"
    End Function

    Public Function GetViewlogGroupchatRightSideMessage(ByVal bgID As String, ByVal content As String, ByVal fromName As String, dt As Date) As String Implements IChatView.GetViewlogGroupchatRightSideMessage
        Return BrowserHelper.GetRightSideHtml(content, IsTaskMsg(content), dt, fromName)
    End Function

    Public Function GetViewLogGroupchatMessage(ByVal bgID As String, ByVal gChatKey As String, ByVal sameUser As Boolean,
                                               ByVal fromname As String, ByVal dt As Date, ByVal Gcolor As Hashtable,
                                               ByVal editbullet As String, ByVal fileBullet As String, ByVal readImg As String,
                                               ByVal messageID As String, ByVal content As String, ByVal replyMessage As String,
                                               ByVal forwardMessage As String, ByVal isstarredmsg As Boolean,
                                               Optional ByVal fileDescription As String = "", Optional ByVal isChatRoom As Boolean = False,
                                               Optional ByVal chatKey As String = "", Optional ByVal reactedUsers As String = "",
                                               Optional ByVal replyMessageID As String = "") As String Implements IChatView.GetViewLogGroupchatMessage
        Dim ImportantMsges As String = ""
        If isstarredmsg = True Then
            ImportantMsges = GetStarredMessage(messageID, IIf(sameUser = True, "starred-s", ""))
        End If
        Dim reactedMessage = String.Empty
        Dim reactedIcon = String.Empty

        content = HtmlHelper.InjectImportantIcon(content, replyMessageID)
        Return "<div id='" & bgID & "'>" & IIf(sameUser = False, "<span class=""nickname"" dt='" & dt.ToString("hh:mm tt", CultureInfo.InvariantCulture) & "' style='color:" & Gcolor.Item(fromname) & "' >" & System.Net.WebUtility.HtmlEncode(fromname) & " </span><span class=""msg_time"">" & Modcommon.ToFullDateTimeFormat(dt) & "</span><div class='sep'></div>", "") & GetBulletMessage(messageID, readImg, editbullet & fileBullet, , isChatRoom, dt, chatKey, fromname) & "<div class='msg_body" & HtmlHelper.GetImportantCss(replyMessageID) & "' id='c_" & messageID & "' " & GetTmArg(dt) & GetUnArg(fromname) & " >" & replyMessage & content & forwardMessage & GetFileDescriptionHtml(fileDescription) & reactedMessage & "</div>" & ImportantMsges & reactedIcon & "</div> "
    End Function


    Private Shared Function EncodeScriptAttributeArg(ByVal value As String) As String
        Return HttpUtility.HtmlAttributeEncode(StringHelper.EscapeSingleQuotes(value))
    End Function

    Public Function GetWebTabCSS() As String Implements IChatView.GetWebTabCSS
        Return ICHAT_TABS.GetCompactViewWebTabCSS()
    End Function

End Class
