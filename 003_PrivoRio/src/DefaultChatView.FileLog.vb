Imports System.Web
Imports OM.Common
Imports OM.Common.Func
Imports OM.File
Imports OM.Packet
Partial Public Class DefaultChatView
    Implements IChatView

#Region "Privates"


    Public Function GetFileLogHtml(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal createdTime As DateTime, ByVal fileName As String, ByVal filePath As String, ByVal fileMode As String, ByVal fromName As String, ByVal fileHash As String, Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "", Optional ByVal alwaysFileDownload As Boolean = False, Optional ByVal errorMessage As String = "") As String Implements IChatView.GetFileLogHtml
        Dim imageString As String
        Dim imgURL As String
        '----------What has to be shown -----------

        Dim filePre As String 'filePrename

        Dim filename_txt As String
        Dim destinationURL As String = String.Empty
        Dim isImage, isAudio As Boolean

        Dim isLarger As Boolean
        Dim ft As FileTransfer
        Dim haveFileForm As Boolean

        Dim sBuilder = New System.Text.StringBuilder
        Try
            HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            Dim width_avg As Integer : width_avg = IMAGE_MAX_SIZE
            Dim height_avg As Integer : height_avg = IMAGE_MAX_SIZE
            Dim filepath_txt As String : filepath_txt = String.Empty
            Dim file_exists As Boolean : file_exists = True
            Dim frm As String = chatForm.Key
            If xArg IsNot Nothing Then
                frm = xArg.Key
            End If
            If filePath Is Nothing Then filePath = String.Empty
            If fileName Is Nothing Then fileName = String.Empty
            If String.IsNullOrEmpty(filePath) OrElse String.IsNullOrEmpty(IO.Path.GetDirectoryName(filePath)) Then
                If OfflineFileActions.CheckOfflineFileExists(fileHash) Then
                    Dim uFilePath = OfflineFileActions.GetOfflineFirstFilePath(fileHash)
                    If Not String.IsNullOrEmpty(uFilePath) Then
                        filePath = uFilePath
                        fileName = IO.Path.GetFileName(filePath)
                        OfflineFileActions.RemoveOfflineFile(fileHash)
                    End If
                End If

            End If

            If Not String.IsNullOrEmpty(filePath) Then
                If IO.Path.IsPathRooted(filePath) Then
                    destinationURL = New System.Uri(filePath, True).AbsoluteUri
                    imgURL = New System.Uri(filePath, True).AbsoluteUri
                End If

                isImage = ImageHandler.IsValidImageExtension(filePath)
                If Not isImage Then
                    isAudio = ImageHandler.IsAudioFile(filePath)
                End If

            End If
            'Apply javascript fix for quotes - in HTML code
            If destinationURL IsNot Nothing Then
                If destinationURL.Contains("'") OrElse destinationURL.Contains("%E2%80%99") OrElse destinationURL.Contains("’") Then
                    imgURL = Func.ConvertCharacterToHTML(imgURL)
                    destinationURL = destinationURL.Replace("'", "\'")
                    destinationURL = destinationURL.Replace("’", "&#8217;")
                    destinationURL = destinationURL.Replace("%E2%80%99", "&#8217;")
                End If
            End If

            If Not String.IsNullOrEmpty(fileName) Then
                filename_txt = IO.Path.GetFileName(fileName)
            ElseIf Not String.IsNullOrEmpty(filePath) Then
                filename_txt = IO.Path.GetFileName(filePath)
            End If

            Dim textSize As SizeF = GetTextSize(filename_txt)
            Dim filename_html As String = System.Net.WebUtility.HtmlEncode(filename_txt)
            ' The names as the page's script arguments take them.
            Dim jsFileName As String = System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName))
            Dim jsFromName As String = System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName))
            If isImage Then

                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    OM.Common.ImageHelper.GetAvgSize(CInt(imageWidth), CInt(imageHeight), width_avg, height_avg)
                Else
                    OM.Common.ImageHelper.GetAvgSize(filePath, width_avg, height_avg)
                End If

            End If

            Try
                '----------Check wheather he file to open is existing-------------
                If (filePath.Contains("&#39;")) Then
                    filepath_txt = filePath.Replace("&#39;", "'")
                    isImage = False
                Else
                    filepath_txt = filePath
                End If
                If (filePath.Contains("&#8217;")) Then
                    filepath_txt = filepath_txt.Replace("&#8217;", "’")
                    isImage = False
                End If
                If String.IsNullOrEmpty(filePath) Then filePath = filename_txt
                imageString = ImageHandler.GetExtensionImgString(filePath)

                filePre = IO.Path.GetFileName(imageString)

                If Not IO.File.Exists(filepath_txt) OrElse alwaysFileDownload Then
                    isImage = False
                    file_exists = False
                    isAudio = False
                End If

            Catch ex As Exception
                Func.LogData(ex)
            End Try
            fileMode = fileMode.ToLower
            If fileMode = "pending" Then
                If OM.File.Util.FileForms.ContainsKey(fileHash) Then
                    ft = OM.File.Util.FileForms(fileHash)
                    haveFileForm = True
                Else

                    If OM.File.Util.FileForms.Count > 0 Then
                        For Each k As String In OM.File.Util.FileForms.Keys
                            ft = OM.File.Util.FileForms(k)
                            If ft IsNot Nothing Then
                                If ft.SaveHash = fileHash Then
                                    haveFileForm = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
                If Not haveFileForm Then
                    fileMode = "failed"
                End If
            End If
            If fileType = "S" Then
                '----------------------Start ---replace the imagestring file---------------------
                Select Case fileMode
                    Case "file sent", "offline"
                        With sBuilder
                            .AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime), IIf(isImage OrElse isAudio, "s_file_container", "")).Append(vbNewLine)
                            If isImage Then
                                .Append("<div class='small_file' style='display:inline;'>" & "<img src=""" + imgURL + """ onerror=""javascript:errorimage(this, '" + filePre + "')"" width='" + width_avg.ToString + "' height='" + height_avg.ToString + "' onclick=""window.external.OpenReceivedFile('" + destinationURL + "')"" />").Append("</div>")
                            ElseIf isAudio Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(imgURL))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'>" & "<img src=""" + imageString + """ onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"" /></div>")
                            End If

                            If isImage OrElse isAudio Then
                                .Append("<div class='s_file_block_size'>")
                            End If
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(filename_html).Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            If isImage OrElse isAudio Then .Append("</div>")
                            If Not file_exists AndAlso SAVE_FILE_ON_SERVER Then
                                .AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbNewLine)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" + "window.external.DownloadFile('" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" + ChangeLanguageForText("Download") + "</span>").Append(vbNewLine)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbNewLine)
                            End If
                            .Append("</div>")
                        End With

                    Case "cancelled sent", "timeout", "failed", "nodevices", "cancelled received", "larger file size"
                        With sBuilder
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                            If isImage Then
                                .Append("<div class='small_file' style='display:inline;'>" & "<img src=""" + imgURL + """  onerror=""javascript:errorimage(this, '" + filePre + "')"" " + " width='" + width_avg.ToString + "' height='" + height_avg.ToString + "' onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"" />").Append("</div>")
                            Else

                                .Append("<div class='file_format'>" & "<img src=""" + imageString + """ onclick=""window.external.OpenReceivedFile('" + destinationURL + "')"" /></div>")
                            End If
                            Dim statusCls As String = String.Empty
                            Dim statusTxt As String
                            Select Case fileMode
                                Case "timeout"
                                    statusTxt = "Timeout"
                                Case "nodevices"
                                    If Not String.IsNullOrEmpty(errorMessage) Then
                                        statusTxt = errorMessage
                                        statusCls = " status-alert"
                                    Else
                                        statusTxt = "No Device Found"
                                    End If
                                Case "larger file size"
                                    isLarger = True
                                    If Not String.IsNullOrEmpty(errorMessage) Then
                                        statusTxt = errorMessage
                                    Else
                                        statusTxt = "Denied: Larger File Size"
                                    End If
                                    statusCls = " status-alert"
                                Case "failed"
                                    statusTxt = "Failed"
                                Case Else
                                    statusTxt = "Cancelled"
                            End Select

                            .Append("<div class='filename'>" & filename_html)

                            .AppendFormat("<div class='status{1}'>{0}</div>", ChangeLanguageForText(statusTxt), statusCls)
                            .Append("</div>")
                            If Not file_exists AndAlso SAVE_FILE_ON_SERVER AndAlso Not isLarger Then
                                .AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbNewLine)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" + "window.external.DownloadFile('" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" + ChangeLanguageForText("Download") + "</span>").Append(vbNewLine)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbNewLine)
                            Else
                                If Not isLarger Then
                                    .Append("<div class='retryfile' style='display:inline;'>")
                                    .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ + frm + """,""" + ToStandardDateString(createdTime) + """, """ + fileHash + """, """ + destinationURL.Replace("'", "&#39;") + """) '>" + ChangeLanguageForText("Retry") + "</span>")

                                    .Append("</div>")
                                End If
                            End If

                            .Append("</div>")

                        End With
                    Case "pending" 'pending

                        Dim fileform As New FileWorker(chatForm, xArg, ft, "", True, #1/1/1900#)
                        Dim CancelTxt = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        With sBuilder
                            .AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", ft.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)
                            If (isImage) Then

                                .Append("<div class='small_file' style='display:inline;'>" & "<img id='s_" & ft.Hash & "' src=""" & imgURL & """  onerror=""javascript:errorimage(this, '" & filePre & "')""  width='" & width_avg & "' height='" & height_avg & "' onclick=""window.external.OpenReceivedFile('" & destinationURL & "')"" />").Append("</div>")
                            Else
                                .Append("<div class='file_format'>" & "<img src=""" + imageString + """ onclick=""window.external.OpenReceivedFile('" + destinationURL + "')"" /></div>")

                            End If
                            Dim _fMod As String = String.Empty
                            If isImage OrElse isAudio Then
                                _fMod = String.Format(" w='{0}' ", IIf(textSize.Width < 185, 185, textSize.Width))
                            End If
                            .AppendFormat("<div class='single_inline_block' {0}>", _fMod)
                            .Append("<div class='filename'>" & filename_html & "</div>").Append(vbNewLine)
                            .Append("<div class='status'>" & ChangeLanguageForText("Sending...") + "</div><br />").Append(vbNewLine)
                            .Append("<div class='sending'>")
                            .Append("<div class='meter-container'>").Append(vbNewLine)
                            .Append("<div class='meter-wrap' id='meter-ex_" & ft.Hash & "' >").Append(vbNewLine)
                            .Append("<div class='meter-value'>").Append(vbNewLine)
                            .Append("<div class='meter-text'>" & "0%" & "</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("<div class='cancel_file' >").Append(vbNewLine)
                            .Append("<img src=""" + CancelTxt & """  onclick=""javascript:cancelsendingfile('" + ft.Hash + "');window.external.CancelSendingFile('" & ft.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>")
                            'retry
                            .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbNewLine)
                            .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ + frm + """,""" + ToStandardDateString(createdTime) + """, """ & ft.SaveHash & """, """ & destinationURL.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(vbNewLine)
                            .Append("</div>")
                            .Append("</div>")
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                        End With

                    Case "file received"
                        With sBuilder
                            .AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime), IIf(isImage OrElse isAudio, "r_file_container", "")).Append(vbNewLine)
                            If isImage Then
                                .Append("<div class='small_file' style='display:inline;'>" & "<img src=""" + imgURL + """  onerror=""javascript:errorimage(this, '" + filePre + "')"" " + " width='" + width_avg.ToString + "' height='" + height_avg.ToString + "' onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"" />").Append("</div>")
                            ElseIf isAudio Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(imgURL))
                                .Append("</div>")
                            Else

                                .Append("<div class='file_format'>" & "<img src=""" + imageString + """ onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"" /></div>")
                            End If


                            Dim dn_start As String = String.Empty
                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImage OrElse isAudio, "r_single_inline_block", ""), dn_start)
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(filename_html).Append("</div><br />")


                            If file_exists Then
                                .AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isImage OrElse isAudio, "", "display:block;"))
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"">" + ChangeLanguageForText("Open") + "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" + destinationURL + "')"">" + ChangeLanguageForText("Open Folder") + "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" + destinationURL + "')"">" + ChangeLanguageForText("Move") + "</span>")
                                .Append("</div>")
                            Else
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbNewLine)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" + "window.external.DownloadFile('" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" + ChangeLanguageForText("Download") + "</span>").Append(vbNewLine)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbNewLine)
                            End If

                            .Append("</div>")


                            .Append("</div>")


                        End With
                End Select
                '----------------------End-----------------------------------

            Else
                Select Case fileMode

                    Case "cancelled received", "timeout", "failed", "larger file size" 'not sending
                        Dim statusCls As String = String.Empty
                        Dim statusTxt As String
                        With sBuilder
                            Select Case fileMode
                                Case "timeout"
                                    statusTxt = "Timeout"
                                Case "larger file size"
                                    isLarger = True
                                    If Not String.IsNullOrEmpty(errorMessage) Then
                                        statusTxt = errorMessage
                                    Else
                                        statusTxt = "Denied: Larger File Size"
                                    End If
                                    statusCls = " status-alert"
                                Case "failed"
                                    statusTxt = "Failed"
                                Case Else
                                    statusTxt = "Cancelled"
                            End Select

                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))
                            .Append("<div class='file_format'>" & "<img src=""" + imageString + """ /></div>")

                            .Append("<div class='filename'>" & filename_html)
                            .AppendFormat("<div class='status{1}'>{0}</div>", ChangeLanguageForText(statusTxt), statusCls)
                            .Append("</div>")
                            If Not isLarger Then
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" + "window.external.DownloadFile('" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" + ChangeLanguageForText("Download") + "</span>")
                                .Append("</div>").Append(vbNewLine)
                            End If

                            .Append("</div>")
                        End With

                    Case "pending"

                        Dim fileform As New FileWorker(chatForm, xArg, ft, "", True, #1/1/1900#)
                        Dim CancelTxt = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
                        With sBuilder
                            .AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)
                            .AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", ft.Hash, GetUnArg(fromName), GetTmArg(createdTime), IIf(isImage OrElse isAudio, "r_file_container", "")).Append(vbNewLine)
                            .Append("<div class='file_format'>" & "<img src=""" + imageString + """ onclick='window.external.OpenReceivedFile(""" + destinationURL.Replace("'", "&#39;") + """)' /></div>")
                            .Append("<div class='small_file'>" & "<img id='s_" & ft.Hash & "' onerror=""javascript:errorimage(this, '" & filePre & "')"" onclick='window.external.OpenReceivedFile(""" & destinationURL.Replace("'", "&#39;") & """)' />").Append("</div>")
                            .AppendFormat("<div class='single_inline_block {0}'>", IIf(isImage OrElse isAudio, "r_file_block_size", ""))
                            .Append("<div class='filename'>" + filename_html + "</div>").Append(vbNewLine)
                            .Append("<div class='status'>Receiving...</div><br />").Append(vbNewLine)

                            .Append("<div class='receiving'>")

                            .Append("<div class='meter-container'>").Append(vbNewLine)
                            .Append("<div class='meter-wrap' id='meter-ex_" & ft.Hash & "'>").Append(vbNewLine)
                            .Append("<div class='meter-value'>").Append(vbNewLine)
                            .Append("<div class='meter-text'>" & "0%" & "</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)

                            .Append("<div class='cancel_file'>").Append(vbNewLine)
                            .Append("<img src=""" + CancelTxt + """ onclick=""javascript:cancelreceivingfile('" & ft.Hash & "');" + "window.external.CancelReceivingFile('" & ft.Hash & "')"" align=""left"" border=""0"" />").Append(vbNewLine)
                            .Append("</div>")
                            .Append("</div>") '.Receiving
                            .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                            .Append("<div class='r_status'>File received.</div></div>").Append(vbNewLine)
                            .Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>")


                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" + destinationURL + "')"">" + ChangeLanguageForText("Open") + "</span>")
                            .Append("<span class='fsep'>.</span>")
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" + destinationURL + "')"">" + ChangeLanguageForText("Open Folder") + "</span>")
                            .Append("<span class='fsep'>.</span>")
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" + destinationURL + "')"">" + ChangeLanguageForText("Move") + "</span>")

                            .Append("</div>") '.Openfile

                            .Append("<div class='cancelled' style='display:none'>").Append(vbNewLine)
                            .Append("<div class='rc_status'>" + ChangeLanguageForText("Cancelled") + "</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbNewLine)
                            .Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename_txt)) + "', '" + jsFromName + "', '" + StringHelper.EscapeSingleQuotes(ft.SessionID) + "','','','') "">" + ChangeLanguageForText("Download") + "</span>").Append(vbNewLine)
                            .Append("</div>")
                            .Append("</div>") 'single_inline_block
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                        End With

                    Case "file received" 'success
                        With sBuilder
                            .AppendFormat("<div id='{0}' class='file_container {3}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime), IIf(isImage OrElse isAudio, "r_file_container", "")).Append(vbNewLine)
                            If (isImage) Then
                                .Append("<div class='small_file' style='display:inline;'>" & "<img src=""" + imgURL + """  onerror=""javascript:errorimage(this, '" + filePre + "')"" " + " width='" + width_avg.ToString + "' height='" + height_avg.ToString + "' onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"" />").Append("</div>")
                            ElseIf isAudio Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(imgURL))
                                .Append("</div>")
                            Else

                                .Append("<div class='file_format'>" & "<img src=""" + imageString + """ onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"" /></div>")
                            End If

                            Dim dn_start As String = String.Empty
                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImage OrElse isAudio, "r_file_block_size", ""), dn_start)
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isImage OrElse isAudio, "display:none;", "")).Append(filename_html).Append("</div><br />")

                            If file_exists Then
                                .AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isImage OrElse isAudio, "", "display:block;"))
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" + destinationURL + "','" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "','" + fileMode + "')"">" + ChangeLanguageForText("Open") + "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" + destinationURL + "')"">" + ChangeLanguageForText("Open Folder") + "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" + destinationURL + "')"">" + ChangeLanguageForText("Move") + "</span>")
                                .Append("</div>")
                            Else
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbNewLine)
                                .Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" + "window.external.DownloadFile('" + frm + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" + messageID + "','" + fileID + "','" + parentKey + "') "">" + ChangeLanguageForText("Download") + "</span>")
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbNewLine)
                            End If

                            .Append("</div>") 'single_block
                            .Append("</div>")

                        End With

                End Select

            End If

            If Not isLarger Then
                sBuilder.Append(HtmlHelper.GetQuickForwardHtml(fileHash, StarredMessagesHelper.CheckMessageExists(fileHash), file_exists, messageID))
            End If
            Return sBuilder.ToString
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            sBuilder.Clear()
        End Try
    End Function
#End Region
End Class
