Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Text
Imports OM.File
Imports OM.Common
Imports OM.Packet
Imports NAudio

Partial Public Class BubbleChatView
    Implements IChatView


#Region "Get Html"


    ''' <summary>
    ''' Return the html string for file from message Body from conversation
    ''' </summary>
    ''' <param name="errorMessage">Message detail of failed message to display rather than status</param>
    Public Function GetViewFileLogHtml(chatKey As String, createdTime As DateTime, filename As String, filepath As String,
                                       filemode As String,
                                       fromname As String, filehash As String, Optional isGroupFile As Boolean = False,
                                       Optional imageWidth As Long = 0, Optional imageHeight As Long = 0,
                                       Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "",
                                       Optional fileID As String = "", Optional parentKey As String = "", Optional errorMessage As String = "") As String _
        Implements IChatView.GetViewFileLogHtml

        Dim html As New StringBuilder
        Dim img As String
        Dim foldername As String = String.Empty
        Dim isImage As Boolean = ImageHandler.IsValidImageExtension(filepath)
        Dim isAudio As Boolean
        Dim fileimagewidth As Integer = Modcommon.IMAGE_MAX_SIZE
        Dim fileimageheight As Integer = Modcommon.IMAGE_MAX_SIZE
        Dim displayfilename As String = System.IO.Path.GetFileName(filename)
        If String.IsNullOrEmpty(displayfilename) AndAlso Not String.IsNullOrEmpty(filepath) Then displayfilename = Path.GetFileName(filepath)
        Dim isFileExists As Boolean = True
        Dim statusMessage, statusUrl As String
        Dim imageSize As SizeF
        Dim filesrc As String = String.Empty
        Dim isHasFileID As Boolean = Not String.IsNullOrEmpty(fileID)
        Dim IconDisplaywidth As Int16 = 0
        Dim escapedFilename As String = EscapeScriptArgument(filename)
        Dim escapedFromName As String = EscapeScriptArgument(fromname)
        Dim timeString As String = Modcommon.ToStandardDateString(createdTime)
        Dim autodownloadFunction As String = String.Format("window.external.ViewLogDownloadFile('{0}','{1}', '{2}', '{3}', '{4}','','{5}','{6}','{7}')", _
                                                            chatKey, timeString, filehash, escapedFilename, escapedFromName, messageID, fileID, parentKey)
        Dim openFunction As String = String.Format("window.external.OpenOrDownloadFile('{0}','{1}','{2}', '{3}', '{4}', '{5}','','{6}','{7}','{8}','{9}')", _
                                                   foldername, chatKey, timeString, filehash, escapedFilename, escapedFromName, messageID, fileID, parentKey, filemode)
        Dim isAlertFail As Boolean
        Try
            If Not isImage Then
                isAudio = ImageHandler.IsAudioFile(filepath)
            End If
            If String.IsNullOrEmpty(filepath) OrElse String.IsNullOrEmpty(Path.GetDirectoryName(filepath)) Then
                If OfflineFileActions.CheckOfflineFileExists(filehash) Then
                    Dim pa = OfflineFileActions.GetOfflineFirstFilePath(filehash)
                    If Not String.IsNullOrEmpty(pa) Then
                        filepath = pa
                        filename = Path.GetFileName(filepath)
                        displayfilename = filename
                        isImage = ImageHandler.IsValidImageExtension(filepath)
                        If Not isImage Then isAudio = ImageHandler.IsAudioFile(filepath)
                    End If
                End If
            End If
            If Not String.IsNullOrEmpty(filepath) Then
                If Path.IsPathRooted(filepath) Then
                    Dim uriFile = New System.Uri(filepath, True)
                    foldername = uriFile.AbsoluteUri
                    filesrc = uriFile.AbsoluteUri
                End If
            Else
                filepath = filename
            End If

            imageSize = Modcommon.GetTextSize(displayfilename)
            If foldername.Contains("'") OrElse foldername.Contains("%E2%80%99") OrElse foldername.Contains("’") Then
                filesrc = Func.ConvertCharacterToHTML(filesrc)
                foldername = foldername.Replace("'", "\'")
                foldername = foldername.Replace("’", "&#8217;")
                foldername = foldername.Replace("%E2%80%99", "&#8217;")
            End If
            Dim isImglog As Boolean = ((ImageHandler.IsValidImageExtension(filename) OrElse isImage) AndAlso imageWidth > 0 AndAlso imageHeight > 0)

            If isImage Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHelper.GetAvgSize(CInt(imageWidth), CInt(imageHeight), fileimagewidth, fileimageheight)
                Else
                    ImageHelper.GetAvgSize(filepath, fileimagewidth, fileimageheight)
                End If
            ElseIf isImglog Then
                ImageHelper.GetAvgSize(CInt(imageWidth), CInt(imageHeight), fileimagewidth, fileimageheight)
            End If
            img = ImageHandler.GetExtensionImgString(filepath)
            statusUrl = Path.GetFileName(img)
            Dim isByMe As Boolean = fromname = ExClient.Client.Displayname
            If Not System.IO.File.Exists(filepath) Then
                isFileExists = False
                isAudio = False
                If Not isImglog OrElse Not isByMe Then
                    isImage = False
                End If

            End If
            filemode = filemode.ToLower
            If isByMe Then
                fileType = "S"
                If filemode = "file received" Then filemode = "file sent"
            End If
            openFunction = String.Format("window.external.OpenOrDownloadFile('{0}','{1}','{2}', '{3}', '{4}', '{5}','','{6}','{7}','{8}','{9}')",
                                                 foldername, chatKey, timeString, filehash, escapedFilename, escapedFromName, messageID, fileID, parentKey, filemode)
            If fileType = "S" Then


                Select Case filemode
                    Case "file sent", "offline"
                        html.AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", _
                                              filehash, GetUnArg(fromname), GetTmArg(createdTime)).AppendLine()
                        If isImage Then
                            html.Append("<div class='small_file" & Actions.GetBigImageCss(fileimagewidth, fileimageheight) & "' style='display:inline;'><img src=""" & filesrc & """ onerror=""javascript:errorimage(this, '" & statusUrl & "')"" width='" & fileimagewidth & "' height='" & fileimageheight & "' onclick=""" & openFunction & """ />").Append("</div>")
                        ElseIf isAudio Then
                            html.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filesrc))
                            html.Append("</div>")
                        Else
                            html.Append("<div class='file_format'><img src=""" & img & """ onclick=""" & openFunction & """ /></div>")
                        End If
                        If isImage OrElse isAudio Then
                            If isAudio Then
                                fileimagewidth += 60
                            End If

                            If isHasFileID Then
                                IconDisplaywidth += 25
                            End If
                            Dim totalWidth As Integer = Math.Round(imageSize.Width + 5.0F + IconDisplaywidth)
                            html.Append("<div class='s_file_block_size'>")
                        End If
                        html.AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(WebUtility.HtmlEncode(displayfilename)).AppendLine()
                        html.Append("</div>").AppendLine()
                        If isImage OrElse isAudio Then
                            html.Append("</div>")
                        End If
                        If (Not isFileExists) AndAlso SAVE_FILE_ON_SERVER Then
                            html.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").AppendLine()
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & autodownloadFunction & """>" & ChangeLanguageForText("Download") & "</span>").AppendLine()
                            html.Append("<div class='status'></div>")
                            html.Append("</div>").AppendLine()
                        End If
                        html.Append("</div>")
                    Case "cancelled sent", "timeout", "failed", "nodevices", "cancelled received", "larger file size", "pending"
                        html.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", _
                                          filehash, GetUnArg(fromname), GetTmArg(createdTime)).AppendLine()

                        If isImage Then
                            html.Append("<div class='small_file" & Actions.GetBigImageCss(fileimagewidth, fileimageheight) & "' style='display:inline;'><img id='s_" & filehash & "' src=""" & filesrc & """ onerror=""javascript:errorimage(this, '" & statusUrl & "')"" width='" & fileimagewidth & "' height='" & fileimageheight & "' onclick=""" & openFunction & """ />").Append("</div>")
                        Else
                            html.Append("<div class='file_format'><img id='s_" & filehash & "' src=""" & img & """ onclick=""" & openFunction & """ /></div>")
                        End If
                        Dim statusAlertClass As String = String.Empty
                        Select Case filemode
                            Case "timeout"
                                statusMessage = "Timeout"
                            Case "nodevices"
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    statusMessage = errorMessage
                                    statusAlertClass = " status-alert"
                                Else
                                    statusMessage = "No Device Found"
                                End If
                            Case "larger file size"
                                isAlertFail = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    statusMessage = errorMessage
                                Else
                                    statusMessage = "Denied: Larger File Size"
                                End If
                                statusAlertClass = " status-alert"
                            Case "failed", "pending"
                                statusMessage = "Failed"
                            Case Else
                                statusMessage = "Cancelled"
                        End Select
                        html.Append("<div class='filename'>").Append(WebUtility.HtmlEncode(displayfilename))
                        html.Append("</div>")
                        html.AppendFormat("<div class='status{1}'>{0}</div>", ChangeLanguageForText(statusMessage), statusAlertClass)
                        If (Not isFileExists) AndAlso SAVE_FILE_ON_SERVER AndAlso Not isAlertFail Then
                            html.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").AppendLine()
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & autodownloadFunction & """>" & ChangeLanguageForText("Download") & "</span>").AppendLine()
                            html.Append("<div class='status'></div>")
                            html.Append("</div>").AppendLine()
                        ElseIf Not isAlertFail Then
                            html.Append("<div class='retryfile' style='display:inline;'>")
                            html.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & chatKey & """,""" & timeString & """, """ & filehash & """, """ & foldername.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>")

                            html.Append("</div>")
                        End If

                        html.Append("</div>")
                    Case "file received"

                        html.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", _
                                             filehash, GetUnArg(fromname), GetTmArg(createdTime)).AppendLine()
                        If isImage Then
                            html.Append("<div class='small_file" & Actions.GetBigImageCss(fileimagewidth, fileimageheight) & "' style='display:inline;'><img id='s_" & filehash & "' src=""" & filesrc & """ onerror=""javascript:errorimage(this, '" & statusUrl & "')"" width='" & fileimagewidth & "' height='" & fileimageheight & "' onclick=""" & openFunction & """ />").Append("</div>")
                        ElseIf isAudio Then
                            html.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filesrc))
                            html.Append("</div>")
                        Else
                            html.Append("<div class='file_format'><img id='s_" & filehash & "' src=""" & img & """ onclick=""" & openFunction & """ /></div>")
                        End If
                        Dim clz As String = String.Empty
                        html.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImage OrElse isAudio, "r_file_block_size", ""), clz)
                        html.AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(WebUtility.HtmlEncode(displayfilename)).Append("</div><br />")

                        If isFileExists Then
                            html.AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", IIf(isImage OrElse isAudio, "", "display:block;"), BrowserHelper.GetOpenFileLeftTopStyle(fileimagewidth, fileimageheight), IIf(isAudio, "audio-open", ""))
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & openFunction & """>" & ChangeLanguageForText("Open") & "</span>")
                            html.Append("<span class='fsep'>.</span>")
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & foldername & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                            html.Append("<span class='fsep'>.</span>")
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & foldername & "')"">" & ChangeLanguageForText("Move") & "</span>")
                            html.Append("</div>")
                        Else
                            html.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").AppendLine()
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & autodownloadFunction & """>" & ChangeLanguageForText("Download") & "</span>").AppendLine()
                            html.Append("<div class='status'></div>")
                            html.Append("</div>").AppendLine()
                        End If
                        html.Append("</div>")
                        html.Append("</div>")
                End Select
            Else
                Select Case filemode
                    Case "cancelled sent", "timeout", "failed", "nodevices", "cancelled received", "larger file size", "pending"
                        Dim statusAlertClass As String = String.Empty
                        With html
                            Select Case filemode
                                Case "timeout"
                                    statusMessage = "Timeout"
                                Case "nodevices"
                                    If Not String.IsNullOrEmpty(errorMessage) Then
                                        statusMessage = errorMessage
                                        statusAlertClass = " status-alert"
                                    Else
                                        statusMessage = "No Device Found"
                                    End If
                                Case "larger file size"
                                    isAlertFail = True
                                    If Not String.IsNullOrEmpty(errorMessage) Then
                                        statusMessage = errorMessage
                                    Else
                                        statusMessage = "Denied: Larger File Size"
                                    End If
                                    statusAlertClass = " status-alert"
                                Case "failed", "pending"
                                    statusMessage = "Failed"
                                Case Else
                                    statusMessage = "Cancelled"
                            End Select
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>",
                                          filehash, GetUnArg(fromname), GetTmArg(createdTime))
                            .Append("<div class='file_format'><img src=""" & img & """ /></div>")
                            .Append("<div class='filename'>").Append(WebUtility.HtmlEncode(displayfilename))
                            .Append("</div>")
                            .AppendFormat("<div class='status{1}'>{0}</div>", ChangeLanguageForText(statusMessage), statusAlertClass)
                            If Not isAlertFail Then
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & autodownloadFunction & """>" & ChangeLanguageForText("Download") & "</span>")
                                .Append("</div>").AppendLine()
                            End If
                            .Append("</div>")
                        End With
                    Case "file received"
                        With html
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>",
                                          filehash, GetUnArg(fromname), GetTmArg(createdTime)).AppendLine()
                            If isImage Then
                                .Append("<div class='small_file" & Actions.GetBigImageCss(fileimagewidth, fileimageheight) & "' style='display:inline;'><img id='s_" & filehash & "' src=""" & filesrc & """ onerror=""javascript:errorimage(this, '" & statusUrl & "')"" width='" & fileimagewidth & "' height='" & fileimageheight & "' onclick=""" & openFunction & """ />").Append("</div>")
                            ElseIf isAudio Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filesrc))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img id='s_" & filehash & "' src=""" & img & """ onclick=""" & openFunction & """ /></div>")
                            End If
                            Dim clz = String.Empty
                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImage Or isAudio, "r_file_block_size", ""), clz)
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(WebUtility.HtmlEncode(displayfilename)).Append("</div><br />")
                            If isFileExists Then
                                .AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", IIf(isImage OrElse isAudio, "", "display:block;"), BrowserHelper.GetOpenFileLeftTopStyle(fileimagewidth, fileimageheight), IIf(isAudio, "audio-open", ""))
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & foldername & "')"">" & ChangeLanguageForText("Open") & "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & foldername & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & foldername & "')"">" & ChangeLanguageForText("Move") & "</span>")
                                .Append("</div>")

                            Else
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").AppendLine()
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & autodownloadFunction & """>" & ChangeLanguageForText("Download") & "</span>").AppendLine()
                                .Append("<div class='status'></div>")
                                .Append("</div>").AppendLine()
                            End If
                            .Append("</div>")
                            .Append("</div>")
                        End With
                End Select

            End If


            Return html.ToString
        Catch ex As Exception
            Func.LogData(ex)
            Return String.Empty
        End Try
    End Function

    Private Shared Function EscapeScriptArgument(value As String) As String
        If String.IsNullOrEmpty(value) Then Return StringHelper.EscapeSingleQuotes(value)
        Return WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(value.Replace("\", "\\")).Replace(vbCr, "\r").Replace(vbLf, "\n"))
    End Function
    Public Function GetViewLogAnnouncementDisplayname(bgID As String, bgColor As String, fromName As String, dt As DateTime,
                                   type As String) As String Implements IChatView.GetViewLogAnnouncementDisplayname
        Dim friendstring As String = If(type.Equals("R"), "   Announcement From: ", "   Announcement To: ")
        Return "<div id=""" & bgID & """ class='" & bgColor & "'><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.ann3, "ac6.png",
                                     "", "bottom", "", True) & friendstring &
               WebUtility.HtmlEncode(fromName) & "</span> <span class=""msg_timeannounce"">" + Modcommon.ToFullDateTimeFormat(dt) & "</span></div><br />"
    End Function

    Public Function GetViewLogMailDisplayname(bgID As String, fromName As String, dt As DateTime, Optional ccName As String = "",
                                              Optional type As String = "") As String _
        Implements IChatView.GetViewLogMailDisplayname
        Dim friendString As String = If(type = "R", "   Mail From: ", "   Mail To: ")
        Return "<div id=""" & bgID & """><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(
            My.Resources.emaill, "ac3.png", "", "bottom", "", True) & friendString &
               WebUtility.HtmlEncode(fromName) & "</span> <span class=""msg_timeannounce"">" + Modcommon.ToFullDateTimeFormat(dt) & "</span>" _
            & IIf(Not String.IsNullOrEmpty(ccName), "<div  class=""logfromname"">   Mail CC: " & WebUtility.HtmlEncode(ccName) & "</div>", "") _
                 & "</div><br />"
    End Function
    Public Function GetViewlogDisplaynameHTML(bgID As String, userID As Long, displayName As String) As String Implements IChatView.GetViewlogDisplaynameHTML
        Dim user = UserCollection.GetUser(CInt(userID))
        If String.IsNullOrEmpty(displayName) AndAlso user IsNot Nothing Then displayName = user.Name
        Return "<br /><div id=""" & bgID & """><div  class=""logfromname "">" & HtmlHelper.GetUserImage(user, "middle", "", displayName, False) & "   " & WebUtility.HtmlEncode(displayName) & "</div></div><div class='sep'></div>"
    End Function


    Public Function GetViewLogAnnouncement(bgID As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogAnnouncement
        Return IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ draggable=""false"" class=""single_inline fileattched""> Files Attached : " & attachedFiles & "</div>", "") _
            & "<div id=""" & bgID & """><span id=""c_" & messageID & """ draggable=""false"" class=""msg_body"" >" & content & "</span><br />" _
            & "<br></div>"
    End Function

    Public Function GetViewLogMail(bgID As String, subject As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogMail
        Return "<div id=""" & bgID & """><div id=""" & bgID & """ draggable=""false"" class=""msg_body""> Subject : " & WebUtility.HtmlEncode(subject) & "</div><br />" _
            & IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ class=""msg_body""> " & "Files Attached: " & attachedFiles & "</div><br />", "") _
            & "<span id=""c_" & messageID & """ draggable=""false""  class=""msg_body"" >" & content & "</span><br />" _
            & "<br></div>"
    End Function
#End Region

End Class
