Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports OM
Imports PrivoRio.Win32
Imports OM.Common
Imports OM.File
Imports OM.RD

Partial Public Class BubbleChatView
    Implements IChatView
    ''' <summary>
    ''' Builds the HTML fragment for one file-transfer entry in the chat log. It first resolves a
    ''' usable local path, falling back to an offline copy found by hash. It then classifies the
    ''' file as image, audio or other and picks the markup by sender side and by the lowercased
    ''' filemode. Any exception is logged and an empty string is returned, so callers get either the
    ''' whole fragment or nothing.
    ''' </summary>
    Public Function GetViewFileLogHtml(chatKey As String, createdTime As Date, filename As String, filepath As String, filemode As String, fromname As String, filehash As String, Optional isGroupFile As Boolean = False, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "", Optional errorMessage As String = "") As String Implements IChatView.GetViewFileLogHtml
        Dim res As String = String.Empty
        Dim fileAudio As Boolean
        Dim isFileSkip As Boolean
        Dim html As New StringBuilder
        Dim src As String
        Dim directory As String = String.Empty
        ' Image detection here looks only at filepath's extension; filename is consulted
        ' separately below, for imageFile.
        Dim fileImage As Boolean = ImageHandler.IsValidImageExtension(filepath)
        ' Both bounds start at the shared maximum size. They are handed to ImageHelper.GetAvgSize,
        ' then written out as the img width and height and passed to GetBigImageCss and
        ' GetOpenFileLeftTopStyle.
        Dim IMAGE_MAX_WIDTH As Integer = Modcommon.IMAGE_MAX_SIZE
        Dim IMAGE_MAX_HEIGHT As Integer = Modcommon.IMAGE_MAX_SIZE
        ' The shown name comes from filename's last segment. If that is empty (for example
        ' filename is blank or ends in a separator), the last segment of filepath is used instead.
        Dim filenamie As String = System.IO.Path.GetFileName(filename)
        If String.IsNullOrEmpty(filenamie) AndAlso Not String.IsNullOrEmpty(filepath) Then
            filenamie = System.IO.Path.GetFileName(filepath)
        End If
        Dim isFileExist As Boolean = True
        Dim imgsrc, message As String
        Dim textSize As SizeF
        Dim singleFileWidth As Integer
        Dim srcPath As String = String.Empty
        ' Any non-empty fileID counts as a file shown in a grid.
        Dim fileInGrid As Boolean = Not String.IsNullOrEmpty(fileID)
        Dim rFileWidth As Short = 0

        ' Single quotes are escaped before HTML-encoding, because both names are placed inside
        ' single-quoted JavaScript string arguments of onclick handlers.
        Dim fNM As String = System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename))
        Dim fromNM As String = System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromname))
        Dim crTimeAg As String = ToStandardDateString(createdTime)
        ' res2 is the onclick script of every Download link. Its sixth argument is always passed
        ' empty.
        Dim res2 As String = String.Format("window.external.ViewLogDownloadFile('{0}','{1}', '{2}', '{3}', '{4}','','{5}','{6}','{7}')", chatKey, crTimeAg, filehash, fNM, fromNM, messageID, fileID, parentKey)
        ' At this point directory is still empty and filemode not yet normalized. res3 is built
        ' again below once both are final.
        Dim res3 As String = String.Format("window.external.OpenOrDownloadFile('{0}','{1}','{2}', '{3}', '{4}', '{5}','','{6}','{7}','{8}','{9}')", directory, chatKey, crTimeAg, filehash, fNM, fromNM, messageID, fileID, parentKey, filemode)

        Try
            ' Audio is only checked when the extension is not an image, so detection never marks a
            ' file as both image and audio.
            If Not fileImage Then
                fileAudio = ImageHandler.IsAudioFile(filepath)
            End If

            ' A missing path, or a bare name with no directory part, sends the lookup to the
            ' offline store keyed by filehash. If a first offline path exists, the path, both name
            ' variables and the image/audio classification are all taken from that copy.
            If String.IsNullOrEmpty(filepath) OrElse String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(filepath)) Then

                If OfflineFileActions.CheckOfflineFileExists(filehash) Then
                    Dim oFilepath As String = OfflineFileActions.GetOfflineFirstFilePath(filehash)
                    If Not String.IsNullOrEmpty(oFilepath) Then
                        filepath = oFilepath
                        filename = System.IO.Path.GetFileName(filepath)
                        filenamie = filename

                        fileImage = ImageHandler.IsValidImageExtension(filepath)
                        If Not fileImage Then
                            fileAudio = ImageHandler.IsAudioFile(filepath)
                        End If
                    End If
                End If
            End If

            ' There are three outcomes. With no path, filename becomes the path, so File.Exists
            ' below checks it against the current directory. A rooted path turns both directory
            ' and srcPath into a file URI. A relative path leaves both empty.
            If String.IsNullOrEmpty(filepath) Then
                filepath = filename
            ElseIf Path.IsPathRooted(filepath) Then
                ' Despite its name, directory holds the file's URI, not its folder. It is the
                ' value later handed to OpenOrDownloadFile, ShowInFolder, MoveReceivedFile,
                ' OpenReceivedFile and clickretry.
                directory = (New Uri(filepath, True)).AbsoluteUri
                srcPath = (New Uri(filepath, True)).AbsoluteUri
            End If

            ' imageFile needs both stored dimensions to be positive. It also accepts an image
            ' extension on filename alone. Example: filename "a.png", filepath "notes", 800x600
            ' gives fileImage False but imageFile True.
            Dim imageFile As Boolean = (ImageHandler.IsValidImageExtension(filename) OrElse fileImage) AndAlso imageWidth > 0 AndAlso imageHeight > 0
            ' Measured before HTML-encoding, so entity text such as &amp; does not inflate the
            ' measured width.
            textSize = Modcommon.GetTextSize(filenamie)
            filenamie = System.Net.WebUtility.HtmlEncode(filenamie)
            ' Handles any of three apostrophe forms in the URI: a plain ', the percent-encoded
            ' right single quote, or the literal ’. srcPath is converted with
            ' ConvertCharacterToHTML. In directory, the plain quote is backslash-escaped for the
            ' single-quoted JavaScript arguments, and both curly forms become &#8217;.
            If directory.Contains("'") OrElse directory.Contains("%E2%80%99") OrElse directory.Contains("’") Then
                srcPath = Func.ConvertCharacterToHTML(srcPath)
                directory = directory.Replace("'", "\'")
                directory = directory.Replace("’", "&#8217;")
                directory = directory.Replace("%E2%80%99", "&#8217;")
            End If

            ' For a path-detected image, positive stored dimensions are used for sizing, and
            ' otherwise the file at filepath is read. The imageFile branch only runs when
            ' fileImage is False. Every branch takes the icon from filepath's extension.
            If fileImage Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then ImageHelper.GetAvgSize(imageWidth, imageHeight, IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT) Else ImageHelper.GetAvgSize(filepath, IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT)
                imgsrc = ImageHandler.GetExtensionImgString(filepath)
            ElseIf imageFile Then
                ImageHelper.GetAvgSize(imageWidth, imageHeight, IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT)
                imgsrc = ImageHandler.GetExtensionImgString(filepath)
            Else
                imgsrc = ImageHandler.GetExtensionImgString(filepath)
            End If

            Dim imgFileName As String
            ' Only the icon's file name is kept; it is the second argument of the errorimage
            ' handler on image tags.
            imgFileName = System.IO.Path.GetFileName(imgsrc)

            ' The sender is recognized by comparing display names with VB string equality. A
            ' fromname that differs from the client's display name in any character is treated as
            ' someone else's.
            Dim isFromCurrentClient = (fromname = ExClient.Client.Displayname)

            ' This check runs after sizing. A missing local file turns off image and audio
            ' rendering, so the markup below falls back to the icon branch and offers Download or
            ' Retry instead of Open.
            If Not System.IO.File.Exists(filepath) Then
                isFileExist = False
                fileAudio = False
                fileImage = False
            End If


            ' Lowercased so it matches the lowercase Case labels. A mode matching none of them
            ' appends nothing, and the method then returns an empty string.
            filemode = filemode.ToLower()
            ' The current client's own entries always take the sender layout. "file received" is
            ' relabelled "file sent" so it renders with the sent markup and passes "file sent" to
            ' the host.
            If isFromCurrentClient Then
                fileType = "S"
                If filemode = "file received" Then
                    filemode = "file sent"
                End If
            End If
            ' Rebuilt with the final escaped directory and the normalized filemode, which goes in
            ' as the last argument.
            res3 = String.Format("window.external.OpenOrDownloadFile('{0}','{1}','{2}', '{3}', '{4}', '{5}','','{6}','{7}','{8}','{9}')", directory, chatKey, crTimeAg, filehash, fNM, fromNM, messageID, fileID, parentKey, filemode)
            ' fileType "S" comes either from the caller or from the own-sender check above.
            ' Everything else falls to the receiver layout in the Else branch.
            If fileType = "S" Then
                Select Case filemode
                    Case "file sent", "offline"
                        ' In the sent layout, hovering toggles the filename through showfilename
                        ' and hidefilename. GetUnArg and GetTmArg add the sender and time
                        ' attributes.
                        html.AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)
                        If fileImage Then
                            html.AppendFormat("<div class='small_file{0}' style='display:inline;'><img src=""{1}"" onerror=""javascript:errorimage(this, '{2}')"" width='{3}' height='{4}' onclick=""{5}"" />", Actions.GetBigImageCss(IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT), srcPath, imgFileName, IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT, res3).Append("</div>")
                        Else
                            If fileAudio Then
                                html.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(srcPath))
                                html.Append("</div>")
                            Else
                                ' Only here is res3 entity-encoded for quotes and angle brackets
                                ' before being placed in the onclick attribute. The other branches
                                ' insert res3 as it is.
                                html.Append(String.Concat("<div class='file_format'><img src=""", imgsrc, """ onclick=""", res3.Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;"), """ /></div>"))
                            End If
                        End If
                        ' For image or audio entries, the filename div is wrapped in an
                        ' s_file_block_size block. It is opened here and closed after the filename
                        ' under the same condition, so the tags stay balanced.
                        If fileImage OrElse fileAudio Then
                            If fileAudio Then
                                IMAGE_MAX_WIDTH += 60
                            End If
                            If fileInGrid Then
                                rFileWidth += 25
                            End If
                            Dim reFBlockSize As Integer = textSize.Width + 5 + rFileWidth
                            html.Append("<div class='s_file_block_size'>")
                        End If
                        ' The filename text is hidden for image and audio entries, where the media
                        ' itself is shown.
                        html.AppendFormat("<div class='filename' style='{0}'>", IIf(fileImage OrElse fileAudio, "display:none;", "")).Append(filenamie).Append(vbCrLf)
                        html.Append("</div>").Append(vbCrLf)

                        If fileImage OrElse fileAudio Then
                            html.Append("</div>")
                        End If

                        ' A Download link is added only when the local file is missing and
                        ' SAVE_FILE_ON_SERVER is set.
                        If Not isFileExist AndAlso SAVE_FILE_ON_SERVER Then
                            html.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>", New Object(-1) {}).Append(vbCrLf)
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & res2 & """>" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            html.Append("<div class='status'></div>")
                            html.Append("</div>").Append(vbCrLf)
                        End If
                        html.Append("</div>")
                    ' Sent entries that did not complete show a status line, then either a
                    ' Download link or a Retry link.
                    Case "cancelled sent", "timeout", "failed", "nodevices", "cancelled received", "larger file size", "pending"
                        html.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)
                        If fileImage Then
                            ' Image and icon tags get the id s_ plus the hash, while the
                            ' container's id is the hash alone.
                            html.AppendFormat("<div class='small_file{0}' style='display:inline;'><img id='s_" & filehash & "' src=""{1}"" onerror=""javascript:errorimage(this, '{2}')"" width='{3}' height='{4}' onclick=""{5}"" />", Actions.GetBigImageCss(IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT), srcPath, imgFileName, IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT, res3).Append("</div>")
                        Else
                            html.Append(String.Concat("<div class='file_format'><img id='s_" & filehash & "' src=""", imgsrc, """ onclick=""", res3, """ /></div>"))
                        End If
                        Dim statusStyle As String = String.Empty
                        ' Maps the mode to a status text, which is then run through
                        ' ChangeLanguageForText. Example: "larger file size" with an empty
                        ' errorMessage gives class 'status status-alert' with "Denied: Larger File
                        ' Size". The leading space in statusStyle lets it append to the class
                        ' name. "failed" and "pending" both show "Failed", and the two cancelled
                        ' modes show "Cancelled".
                        Select Case filemode
                            Case "timeout"
                                message = "Timeout"
                            Case "nodevices"
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    message = errorMessage
                                    statusStyle = " status-alert"
                                Else
                                    message = "No Device Found"
                                End If
                            Case "larger file size"
                                ' isFileSkip marks an oversize denial. It suppresses both the
                                ' Download and the Retry link below.
                                isFileSkip = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    message = errorMessage
                                Else
                                    message = "Denied: Larger File Size"
                                End If
                                statusStyle = " status-alert"
                            Case "failed", "pending"
                                message = "Failed"
                            Case Else
                                message = "Cancelled"
                        End Select
                        html.Append("<div class='filename'>").Append(filenamie)
                        html.Append("</div>")

                        html.AppendFormat("<div class='status{1}'>{0}</div>", ChangeLanguageForText(message), statusStyle)

                        ' A missing file with server storage gets Download. Otherwise any
                        ' non-skipped entry gets Retry, even when the file exists locally.
                        If Not isFileExist AndAlso SAVE_FILE_ON_SERVER AndAlso Not isFileSkip Then
                            html.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>", New Object(-1) {}).Append(vbCrLf)
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & res2 & """>" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            html.Append("<div class='status'></div>")
                            html.Append("</div>").Append(vbCrLf)
                        ElseIf Not isFileSkip Then
                            html.Append("<div class='retryfile' style='display:inline;'>")
                            ' The Retry arguments are double-quoted JavaScript strings inside a
                            ' single-quoted attribute, so single quotes in directory are turned
                            ' into &#39; to keep the attribute closed.
                            html.Append("<span class='retryfilespan' " &
                                        "onmouseover=""this.style.textDecoration='underline'"" " &
                                        "onmouseout=""this.style.textDecoration='none'"" " &
                                        "onclick='clickretry(this, """ & chatKey & """,""" & crTimeAg & """, """ & filehash & """, """ & directory.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>")
                            html.Append("</div>")
                        End If
                        html.Append("</div>")
                    ' Reached only when the caller passes fileType "S" for someone else's message,
                    ' since the current client's own "file received" was already relabelled.
                    Case "file received"
                        html.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)
                        If fileImage Then
                            html.AppendFormat("<div class='small_file{0}' style='display:inline;'><img id='s_" & filehash & "' src=""{1}"" onerror=""javascript:errorimage(this, '{2}')"" width='{3}' height='{4}' onclick=""{5}"" />", Actions.GetBigImageCss(IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT), srcPath, imgFileName, IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT, res3).Append("</div>")
                        Else
                            If fileAudio Then
                                html.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(srcPath))
                                html.Append("</div>")
                            Else
                                html.Append(String.Concat("<div class='file_format'><img id='s_" & filehash & "' src=""", imgsrc, """ onclick=""", res3, """ /></div>"))
                            End If
                        End If
                        Dim rblocksize = String.Empty
                        Dim hiddenFileOpen As String = String.Empty
                        ' rblocksize stays empty, so the second placeholder writes nothing into
                        ' the tag.
                        html.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(fileImage OrElse fileAudio, "r_file_block_size", ""), rblocksize)
                        html.AppendFormat("<div class='filename' style='{0}'>", IIf(fileImage OrElse fileAudio, "display:none;", "")).Append(filenamie).Append("</div><br />")

                        ' With the file on disk, the entry shows Open (via res3), Open Folder and
                        ' Move, separated by fsep spans. Without it, the entry shows a Download
                        ' link.
                        If isFileExist Then
                            ' Non-media entries get display:block so the links take their own
                            ' line. GetOpenFileLeftTopStyle receives the image bounds computed
                            ' above.
                            html.AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", IIf(fileImage OrElse fileAudio, "", "display:block;"), BrowserHelper.GetOpenFileLeftTopStyle(IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT), IIf(fileAudio, "audio-open", ""))
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & res3 & """>" & ChangeLanguageForText("Open") & "</span>")
                            html.Append("<span class='fsep'>.</span>")
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & directory & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                            html.Append("<span class='fsep'>.</span>")
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & directory & "')"">" & ChangeLanguageForText("Move") & "</span>")
                            html.Append("</div>")
                        Else
                            html.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>", New Object(-1) {}).Append(vbCrLf)
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & res2 & """>" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            html.Append("<div class='status'></div>")
                            html.Append("</div>").Append(vbCrLf)
                        End If
                        html.Append("</div>")

                        ' Closes the single_inline_block, then the file_container opened at the
                        ' start of this case.
                        html.Append("</div>")
                End Select
            Else
                ' Receiver layout for entries from other users.
                Select Case filemode
                    ' Incoming entries that did not complete show a plain icon with no click
                    ' handler. A Download link is added unless the entry is an oversize denial.
                    ' Unlike the sender layout, this link does not depend on the file being
                    ' missing or on SAVE_FILE_ON_SERVER, and no Retry link is offered.
                    Case "cancelled received", "cancelled sent", "timeout", "failed", "nodevices", "larger file size", "pending"
                        Dim retryBtn As String = String.Empty
                        Dim statusStyle As String = String.Empty
                        html.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime))
                        html.Append(String.Concat("<div class='file_format'><img src=""", imgsrc, """ /></div>"))

                        ' Uses the same status mapping as the sender layout: "failed" and
                        ' "pending" show "Failed", the cancelled modes show "Cancelled", and
                        ' oversize or errorMessage-driven "nodevices" get the status-alert style.
                        Select Case filemode
                            Case "timeout"
                                message = "Timeout"
                            Case "nodevices"
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    message = errorMessage
                                    statusStyle = " status-alert"
                                Else
                                    message = "No Device Found"
                                End If
                            Case "larger file size"
                                isFileSkip = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    message = errorMessage
                                Else
                                    message = "Denied: Larger File Size"
                                End If
                                statusStyle = " status-alert"
                            Case "failed", "pending"
                                message = "Failed"
                            Case Else
                                message = "Cancelled"
                        End Select
                        html.Append("<div class='filename'>").Append(filenamie)
                        html.Append("</div>")
                        html.AppendFormat("<div class='status{1}'>{0}</div>", ChangeLanguageForText(message), statusStyle)
                        If Not isFileSkip Then
                            html.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>", New Object(-1) {})
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & res2 & """>" & ChangeLanguageForText("Download") & "</span>")
                            html.Append("</div>").Append(vbCrLf)
                        End If
                        html.Append("</div>")
                    ' Same structure as the sender-side received case, except that Open calls
                    ' OpenReceivedFile instead of res3.
                    Case "file received"
                        html.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", filehash, GetUnArg(fromname), GetTmArg(createdTime)).Append(vbCrLf)
                        If fileImage Then
                            html.AppendFormat("<div class='small_file{0}' style='display:inline;'><img id='s_" & filehash & "' src=""{1}"" onerror=""javascript:errorimage(this, '{2}')"" width='{3}' height='{4}' onclick=""{5}"" />", Actions.GetBigImageCss(IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT), srcPath, imgFileName, IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT, res3).Append("</div>")
                        Else
                            If fileAudio Then
                                html.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(srcPath))
                                html.Append("</div>")
                            Else
                                html.Append(String.Concat("<div class='file_format'><img id='s_" & filehash & "' src=""", imgsrc, """ onclick=""", res3, """ /></div>"))
                            End If
                        End If
                        Dim fileNameMaxWidthStyle As String = String.Empty
                        ' fileNameMaxWidthStyle is always empty here, so no extra attribute is
                        ' written.
                        html.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(fileImage OrElse fileAudio, "r_file_block_size", ""), fileNameMaxWidthStyle)

                        html.AppendFormat("<div class='filename' style='{0}'>", IIf(fileImage OrElse fileAudio, "display:none;", "")).Append(filenamie).Append("</div><br />")

                        If isFileExist Then
                            html.AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", IIf(fileImage OrElse fileAudio, "", "display:block;"), BrowserHelper.GetOpenFileLeftTopStyle(IMAGE_MAX_WIDTH, IMAGE_MAX_HEIGHT), IIf(fileAudio, "audio-open", ""))
                            ' Open passes only the file URI held in directory to the host.
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & directory & "')"">" & ChangeLanguageForText("Open") & "</span>")
                            html.Append("<span class='fsep'>.</span>")
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & directory & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                            html.Append("<span class='fsep'>.</span>")
                            html.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & directory & "')"">" & ChangeLanguageForText("Move") & "</span>")
                            html.Append("</div>")
                        Else
                            html.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>", New Object(-1) {}).Append(vbCrLf)
                            html.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""" & res2 & """>" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            html.Append("<div class='status'></div>")
                            html.Append("</div>").Append(vbCrLf)
                        End If
                        html.Append("</div>")
                        html.Append("</div>")
                End Select
            End If

            ' Only reached when no step threw; otherwise res keeps its empty initial value.
            res = html.ToString
        Catch ex As Exception
            ' The exception is logged and not rethrown.
            Func.LogData(ex)
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Builds the header line of an announcement. Only a type of exactly "R" gives "From"; Equals
    ''' is case-sensitive, so "r" or any other value gives "To". The sender name is HTML-encoded,
    ''' while bgID and bgColor go into the attributes as given.
    ''' </summary>
    Public Function GetViewLogAnnouncementDisplayname(bgID As String, bgColor As String, fromName As String, dt As Date, type As String) As String Implements IChatView.GetViewLogAnnouncementDisplayname
        Dim ann As String
        If type.Equals("R") Then
            ann = "   Announcement From: "
        Else
            ann = "   Announcement To: "
        End If
        ' The icon is embedded from the ann3 resource under the name ac6.png, and the date is
        ' written by ToFullDateTimeFormat.
        Dim html As String = "<div id=""" & bgID & """ class='" & bgColor & "'><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.ann3, "ac6.png", "", "bottom", "", True) & ann & System.Net.WebUtility.HtmlEncode(fromName) & "</span> <span class=""msg_timeannounce"">" & ToFullDateTimeFormat(dt) & "</span></div><br />"
        Return html
    End Function

    ''' <summary>
    ''' Builds the header line of a mail entry, using the same pattern as the announcement header.
    ''' Here type is compared with =, so an empty or omitted type gives "Mail To".
    ''' </summary>
    Public Function GetViewLogMailDisplayname(bgID As String, fromName As String, dt As Date, Optional ccName As String = "", Optional type As String = "") As String Implements IChatView.GetViewLogMailDisplayname
        Dim mail As String
        If type = "R" Then
            mail = "   Mail From: "
        Else
            mail = "   Mail To: "
        End If
        ' The CC line is added only for a non-empty ccName, which is HTML-encoded like the sender
        ' name.
        Dim html As String = "<div id=""" & bgID & """><div class='bottom_8_sep'></div><span  class=""logfromnamea"">" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.emaill, "ac3.png", "", "bottom", "", True) & mail & System.Net.WebUtility.HtmlEncode(fromName) & "</span> <span class=""msg_timeannounce"">" & ToFullDateTimeFormat(dt) & "</span>" & IIf(Not String.IsNullOrEmpty(ccName), "<div  class=""logfromname"">   Mail CC: " & System.Net.WebUtility.HtmlEncode(ccName) & "</div>", "") & "</div><br />"
        Return html
    End Function

    ''' <summary>
    ''' Builds the sender header shown above a group of log lines.
    ''' </summary>
    Public Function GetViewlogDisplaynameHTML(bgID As String, userID As Long, displayName As String) As String Implements IChatView.GetViewlogDisplaynameHTML
        ' The user is looked up even when a display name is given, because the user object is also
        ' passed to GetUserImage for the avatar.
        Dim user = UserCollection.GetUser(userID)
        ' A blank displayName is replaced by the user's Name only when the lookup found a user.
        ' Otherwise it stays blank and only the image is shown.
        If String.IsNullOrEmpty(displayName) AndAlso user IsNot Nothing Then
            displayName = user.Name
        End If
        Dim html As String = "<br /><div id=""" & bgID & """><div  class=""logfromname "">" & HtmlHelper.GetUserImage(user, "middle", "", displayName, False) & "   " & System.Net.WebUtility.HtmlEncode(displayName) & "</div></div><div class='sep'></div>"
        Return html
    End Function

    ''' <summary>
    ''' Builds the body of an announcement. attachedFiles and content are inserted without encoding,
    ''' so callers pass them as ready HTML.
    ''' </summary>
    Public Function GetViewLogAnnouncement(bgID As String, readImg As String, messageID As String, content As String, Optional attachedFiles As String = "") As String Implements IChatView.GetViewLogAnnouncement
        ' The attachment line is emitted only for a non-empty attachedFiles. When present, it
        ' carries the same bgID as the body div that follows.
        Dim divFile As String = IIf(Not String.IsNullOrEmpty(attachedFiles), "<div id=""" & bgID & """ draggable=""false"" class=""single_inline fileattched""> Files Attached : " & attachedFiles & "</div>", "")
        ' The body span's id is c_ followed by the message id, and bgID again becomes the id of
        ' the outer div.
        Dim html As String = divFile & "<div id=""" & bgID & """><span id=""c_" & messageID & """ draggable=""false"" class=""msg_body"" >" & content & "</span><br /><br></div>"
        Return html
    End Function

End Class
