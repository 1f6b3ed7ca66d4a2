Imports OM.Packet
Imports System.Text
Imports OM.File
Imports System.Web
Imports OM.Common
Imports OM.RD

Partial Public Class BubbleChatView
    Implements IChatView

    ''' <summary>
    ''' Builds the HTML fragment for one file-transfer entry in the bubble chat log and returns it
    ''' as a string, or Nothing if an exception escapes, because the outer Catch only logs and the
    ''' function result is never assigned. The markup depends on three things: whether the entry is
    ''' shown as sender ("S") or receiver, the lower-cased fileMode, and whether the file exists
    ''' locally as a previewable image or audio file. Every branch except "larger file size" ends
    ''' with the quick-forward markup.
    ''' </summary>
    Public Function GetFileLogHtml(chatForm As ChatMaster, xArg As ExtendsChatArgs, createdTime As DateTime, fileName As String, filePath As String, fileMode As String, fromName As String, fileHash As String, Optional imageWidth As Int64 = 0, Optional imageHeight As Int64 = 0, Optional userID As Int64 = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "", Optional parentKey As String = "", Optional alwaysFileDownload As Boolean = False, Optional errorMessage As String = "") As String

        Dim strBody As New StringBuilder
        Try


            ' Called only for its side effect, and the returned path is discarded. Compare the
            ' cancel icon in the pending branches, where the path returned by the same helper
            ' becomes an img src.
            HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")

            ' Both limits start at the shared image cap. For images they are narrowed to 250 in
            ' gallery views and then passed to GetAvgSize. The img width and height attributes
            ' below read maxWidth and maxHeight after that step.
            Dim maxWidth As Integer = Modcommon.IMAGE_MAX_SIZE
            Dim maxHeight As Integer = Modcommon.IMAGE_MAX_SIZE
            Dim statusInt As String
            Dim fileSize As SizeF
            Dim localPath As String = String.Empty
            Dim imagePath As String
            Dim filesize2 As String
            Dim userKey As String = chatForm.Key
            ' Receives a derived offset: text width plus 5, plus 25 when a fileID is present, or a
            ' GetMaxSize-based width plus 25. Only the sender "file received" branch turns it into
            ' inline CSS.
            Dim sep_start As Integer
            ' Stays True unless the local file is missing or a download is forced. When False, the
            ' Open / Open Folder / Move links give way to a Download link.
            Dim showOpenFile As Boolean = True
            ' Set only by the "larger file size" status. It suppresses both the Download/Retry
            ' links and the trailing quick-forward markup.
            Dim iErrGreaterSize As Boolean
            ' Filled only in the "pending" lookup below. The pending branches are reached only
            ' after that lookup found a transfer, so they can dereference it.
            Dim fileTransValue As OM.File.FileTransfer

            ' A non-empty fileID widens the sender-side size offset by 25 pixels (see sizeFileID).
            Dim fileIDFound As Boolean = Not String.IsNullOrEmpty(fileID)

            Dim sizeFileID As Int16 = 0

            ' The extension arguments' key, when supplied, replaces the chat form's key in every
            ' host callback built below.
            If Not xArg Is Nothing Then
                userKey = xArg.Key
            End If

            ' Null path and name become empty strings, so the Contains/Replace and IsNullOrEmpty
            ' checks that follow never see Nothing.
            If filePath Is Nothing Then
                filePath = String.Empty
            End If

            If fileName Is Nothing Then
                fileName = String.Empty
            End If


            ' A missing path, or a bare name with no directory part (GetDirectoryName returns
            ' empty for "report.pdf"), falls back to the offline file store keyed by hash. When a
            ' first path is found it becomes the path and name, and the offline entry is removed.
            ' A later call for the same hash will not find it again.
            If String.IsNullOrEmpty(filePath) OrElse String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(filePath)) Then

                If OM.File.OfflineFileActions.CheckOfflineFileExists(fileHash) = True Then
                    Dim firstPath As String = OM.File.OfflineFileActions.GetOfflineFirstFilePath(fileHash)
                    If Not String.IsNullOrEmpty(firstPath) Then
                        filePath = firstPath
                        fileName = System.IO.Path.GetFileName(filePath)
                        OM.File.OfflineFileActions.RemoveOfflineFile(fileHash)
                    End If
                End If
            End If

            Dim imageCheck As Boolean = False
            Dim audioCheck As Boolean = False

            Dim fileURL As String
            Dim DecodeURL As String
            Dim imgname As String


            ' Only rooted paths get URLs. For relative or empty paths fileURL stays Nothing, so
            ' the JS calls embed an empty string, and the retry links coalesce it with If(fileURL,
            ' "").
            If Not String.IsNullOrEmpty(filePath) Then
                If System.IO.Path.IsPathRooted(filePath) Then
                    ' Both URLs start identical. DecodeURL feeds img src and audio markup, while
                    ' fileURL is embedded inside single-quoted JS arguments of the host callbacks.
                    fileURL = New Uri(filePath, True).AbsoluteUri
                    DecodeURL = New Uri(filePath, True).AbsoluteUri
                End If
                ' Audio is tested only when the extension is not an image, so at most one of
                ' imageCheck and audioCheck is True at this point.
                imageCheck = ImageHandler.IsValidImageExtension(filePath)

                If imageCheck = False Then
                    audioCheck = ImageHandler.IsAudioFile(filePath)
                End If
            End If

            ' Need to fix url for file name with quotes and open with message

            If Not fileURL Is Nothing Then
                ' A straight apostrophe, a right single quote, or its percent-encoded form would
                ' break the single-quoted JS string. The src URL is converted to HTML entities,
                ' fileURL gets \' for the straight quote, and both curly forms become the &#8217;
                ' entity.
                If fileURL.Contains("'") OrElse fileURL.Contains("%E2%80%99") OrElse fileURL.Contains("’") Then
                    DecodeURL = OM.Common.Func.ConvertCharacterToHTML(DecodeURL)
                    fileURL = fileURL.Replace("'", "\'")
                    fileURL = fileURL.Replace("’", "&#8217;")
                    fileURL = fileURL.Replace("%E2%80%99", "&#8217;")
                End If
            End If

            ' The display name is the last segment of fileName if given, otherwise of filePath.
            ' With both empty, imgname stays Nothing.
            If Not String.IsNullOrEmpty(fileName) Then
                imgname = System.IO.Path.GetFileName(fileName)
            ElseIf Not String.IsNullOrEmpty(filePath) Then
                imgname = System.IO.Path.GetFileName(filePath)
            End If

            ' The measured width of the display name drives the sender-side offsets and the w
            ' attribute in the sender pending markup.
            fileSize = GetTextSize(imgname)

            If imageCheck Then
                ' Gallery views shrink the preview bounds to 250×250 before sizing.
                If xArg IsNot Nothing AndAlso xArg.GalleryView <> GalleryView.None Then
                    maxWidth = 250
                    maxHeight = 250

                End If

                ' Known dimensions are used only when both are positive. Otherwise the sizing
                ' reads the image file at filePath itself.
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    OM.Common.ImageHelper.GetAvgSize(CInt(imageWidth), CInt(imageHeight), maxWidth, maxHeight)
                Else
                    OM.Common.ImageHelper.GetAvgSize(filePath, maxWidth, maxHeight)
                End If
            End If


            ' Guarded separately, so a failure here is only logged and rendering continues with
            ' the flags as computed so far.
            Try

                ' Paths carrying HTML-entity apostrophes are decoded back to real characters for
                ' the existence check. Such entries also lose their inline image preview.
                If filePath.Contains("&#39;") Then
                    localPath = filePath.Replace("&#39;", "'")
                    imageCheck = False
                Else
                    localPath = filePath
                End If

                If localPath.Contains("&#8217;") Then
                    localPath = localPath.Replace("&#8217;", "’")
                    imageCheck = False
                End If

                ' With no path at all, the display name stands in so GetExtensionImgString can
                ' still choose an icon from the extension.
                If String.IsNullOrEmpty(filePath) Then
                    filePath = imgname
                End If


                imagePath = ImageHandler.GetExtensionImgString(filePath)
                ' The icon's file name is handed to the page's errorimage handler on the preview
                ' img tags.
                filesize2 = System.IO.Path.GetFileName(imagePath)

                ' A file absent on disk, or a forced download, turns off image and audio previews
                ' and switches the open links to Download. Example: a received photo whose local
                ' copy was deleted renders as a generic icon plus Download.
                If (System.IO.File.Exists(localPath) = False) OrElse alwaysFileDownload Then
                    imageCheck = False
                    showOpenFile = False
                    audioCheck = False
                End If

            Catch ex As Exception
                LogData(ex)
            End Try

            ' Modes are compared in lower case, so "Pending" and "pending" behave the same. A
            ' Nothing fileMode throws here, and the outer Catch returns Nothing.
            fileMode = fileMode.ToLower

            ' A pending entry needs a live transfer. First the hash is tried as a key of
            ' Util.FileForms, then each entry's SaveHash is scanned.
            If fileMode = "pending" Then

                Dim idExists As Boolean = False

                If OM.File.Util.FileForms.ContainsKey(fileHash) Then
                    fileTransValue = Util.FileForms.Item(fileHash)
                    idExists = True
                Else

                    ' The scan leaves fileTransValue on whichever entry it visited last. Only
                    ' idExists says whether it matched, and an unmatched result is rewritten to
                    ' "failed".
                    If OM.File.Util.FileForms.Count > 0 Then

                        For Each xitem As String In Util.FileForms.Keys

                            fileTransValue = Util.FileForms.Item(xitem)

                            If Not fileTransValue Is Nothing Then
                                ' Match by SaveHash. The found transfer's own Hash may differ from
                                ' fileHash, which is why the pending markup uses
                                ' fileTransValue.Hash for its inner ids.
                                If fileTransValue.SaveHash = fileHash Then
                                    idExists = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If

                ' No live transfer means the entry is rendered with the Failed status and
                ' Retry/Download options instead of a progress meter.
                If Not idExists Then
                    fileMode = "failed"
                End If

            End If

            ' An entry from the current user's display name is always treated as sender side,
            ' whatever fileType was passed, and "file received" is relabelled "file sent".
            If fromName = ExClient.Client().Displayname Then
                fileType = "S"

                If fileMode = "file received" Then

                    fileMode = "file sent"
                End If
            End If

            ' Any fileType other than "S" takes the receiver branch. Modes not listed in the
            ' chosen Select add no file markup, only the quick-forward block. For example,
            ' "offline" on the receiver side.
            If fileType = "S" Then
                Select Case fileMode
                    Case "file sent", "offline"


                        ' The container id is the file hash. GetUnArg and GetTmArg add the sender
                        ' and time attributes that every variant of the container carries.
                        strBody.AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If imageCheck Then
                            ' Names are JS-string encoded and then HTML-encoded, because they sit
                            ' inside a JS call inside a double-quoted attribute. The arguments
                            ' are, in order: URL, key, timestamp, hash, name, sender, an empty
                            ' slot, message id, file id, parent key, mode.
                            strBody.Append("<div class='small_file" & GetBigImageCss(maxWidth, maxHeight) & "' style='display:inline;'><img src=""" & DecodeURL & """ onerror=""javascript:errorimage(this, '" & filesize2 & "')"" width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                            strBody.Append("</div>")
                        ElseIf audioCheck Then
                            ' Audio files are rendered by HtmlHelper from the src-form URL instead
                            ' of an img tag.
                            strBody.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(DecodeURL))
                            strBody.Append("</div>")
                        Else
                            ' Non-previewable files show the extension icon, with the same
                            ' OpenOrDownloadFile call as the preview.
                            strBody.Append("<div class='file_format'><img src=""" & imagePath & """ onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If


                        ' Previews get an extra size wrapper around the file name. That opening
                        ' tag is closed by the matching test after the name.
                        If imageCheck OrElse audioCheck Then

                            ' Audio widens maxWidth by 60. sep_start is computed separately here
                            ' from the text width.
                            If audioCheck Then
                                maxWidth = maxWidth + 60
                            End If

                            If fileIDFound Then
                                sizeFileID = sizeFileID + 25
                            End If

                            ' Example: a name measuring 80 pixels with a fileID gives 80 + 5 + 25
                            ' = 110. Without a fileID it gives 85.
                            sep_start = fileSize.Width + 5 + sizeFileID
                            strBody.Append("<div class='s_file_block_size'>")
                        End If

                        ' If(imageCheck, True, audioCheck) is simply "image or audio". The name is
                        ' hidden for previews and shown for plain file icons.
                        strBody.AppendFormat("<div class='filename' style='{0}'>", IIf(If(imageCheck, True, audioCheck), "display:none;", "")).Append(HttpUtility.HtmlEncode(imgname)).Append(vbCrLf)
                        strBody.Append("</div>").Append(vbCrLf)

                        If If(imageCheck, True, audioCheck) Then
                            strBody.Append("</div>")
                        End If


                        ' The sender side offers Download only when the local copy is unavailable
                        ' and files are kept on the server. The status div is an empty
                        ' placeholder.
                        If showOpenFile = False AndAlso SAVE_FILE_ON_SERVER Then


                            strBody.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            strBody.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            strBody.Append("<div class='status'></div>")
                            strBody.Append("</div>").Append(vbCrLf)

                        End If

                        strBody.Append("</div>")

                    ' Terminal states on the sender side share one layout: preview or icon with an
                    ' s_-prefixed id, the name, a status line, and then Download, Retry or
                    ' nothing.
                    Case "cancelled sent", "timeout", "failed", "nodevices", "cancelled received", "larger file size"
                        strBody.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(Microsoft.VisualBasic.vbCrLf)

                        If imageCheck Then
                            strBody.Append("<div class='small_file" & GetBigImageCss(maxWidth, maxHeight) & "' style='display:inline;'><img id='s_" & fileHash & "' src=""" & DecodeURL & """  onerror=""javascript:errorimage(this, '" & filesize2 & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                            strBody.Append("</div>")
                        Else
                            strBody.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & imagePath & """ onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If

                        ' Stays empty except for the alert states. "larger file size" is always
                        ' alerted, and "nodevices" only when a custom message is given.
                        Dim errClass As String = String.Empty

                        ' Case Else covers both cancelled modes. The status text is passed through
                        ' ChangeLanguageForText and then HTML-encoded.
                        Select Case fileMode
                            Case "timeout"
                                statusInt = "Timeout"
                            Case "nodevices"
                                ' A caller-supplied error message replaces the default "No Device
                                ' Found" text.
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    statusInt = errorMessage
                                    errClass = " status-alert"
                                Else
                                    statusInt = "No Device Found"
                                End If
                            Case "larger file size"
                                ' Setting this flag removes the Download/Retry links and the
                                ' quick-forward block for the entry.
                                iErrGreaterSize = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    statusInt = errorMessage
                                Else
                                    statusInt = "Denied: Larger File Size"
                                End If
                                errClass = " status-alert"
                            Case "failed"
                                statusInt = "Failed"
                            Case Else
                                statusInt = "Cancelled"
                        End Select

                        strBody.Append("<div class='filename'>").Append(HttpUtility.HtmlEncode(imgname))
                        strBody.Append("</div>")
                        strBody.AppendFormat("<div class='status{1}'>{0}</div>", HttpUtility.HtmlEncode(ChangeLanguageForText(statusInt)), errClass)

                        ' With a server copy and a missing local file the entry offers Download.
                        ' Otherwise it offers Retry, unless the file was too large, in which case
                        ' it offers nothing.
                        If showOpenFile = False AndAlso SAVE_FILE_ON_SERVER AndAlso Not iErrGreaterSize Then
                            strBody.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            strBody.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            strBody.Append("<div class='status'></div>")
                            strBody.Append("</div>").Append(vbCrLf)
                        ElseIf Not iErrGreaterSize Then
                            strBody.Append("<div class='retryfile' style='display:inline;'>")
                            ' Here the onclick attribute is single-quoted and the arguments
                            ' double-quoted, so the \' escapes added to fileURL earlier are turned
                            ' back into &#39; entities.
                            strBody.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & userKey & """,""" & ToStandardDateString(createdTime) & """, """ & fileHash & """, """ & If(fileURL, "").Replace("\'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>")
                            strBody.Append("</div>")
                        End If

                        strBody.Append("</div>")

                    ' Live outgoing transfer. An outer c_<fileHash> wrapper holds a container
                    ' whose id, img id and meter id all use the transfer's own Hash.
                    Case "pending"

                        ' The worker is built from the matched transfer and the chat context
                        ' before the progress markup is written.
                        Dim fThread As New FileWorker(chatForm, xArg, fileTransValue, "", True, #1/1/1900#)

                        ' The cancel icon is embedded and its returned path is used as the
                        ' button's src.
                        Dim FilePath_Cancel As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

                        strBody.AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        strBody.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileTransValue.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If imageCheck Then
                            ' Unlike the other branches, the preview src here is fileURL rather
                            ' than DecodeURL, and a click only opens the file through the host.
                            strBody.Append("<div class='small_file" & GetBigImageCss(maxWidth, maxHeight) & "' style='display:inline;'><img id='" & "s_" & fileTransValue.Hash & "' src=""" & fileURL & """  onerror=""javascript:errorimage(this, '" & filesize2 & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenReceivedFile('" & fileURL & "')"" />")
                            strBody.Append("</div>")
                        Else
                            strBody.Append("<div class='file_format'><img id='" & "s_" & fileTransValue.Hash & "' src=""" & imagePath & """ onclick=""window.external.OpenReceivedFile('" & fileURL & "')"" /></div>")
                        End If

                        Dim szwidth As String = String.Empty

                        ' For previews the name's measured width is exposed as a w attribute on
                        ' the block.
                        If imageCheck OrElse audioCheck Then
                            szwidth = String.Format(" w='{0}' ", fileSize.Width)

                        End If

                        strBody.AppendFormat("<div class='single_inline_block' {0}>", szwidth)
                        strBody.Append("<div class='filename'>").Append(HttpUtility.HtmlEncode(imgname)).Append("</div>").Append(vbCrLf)
                        ' The label starts as "Sending..." and the meter at 0%. The
                        ' meter-ex_<Hash> id names the element holding that progress.
                        strBody.Append("<div class='status'>" & ChangeLanguageForText("Sending...") & "</div><br />").Append(vbCrLf)
                        strBody.Append("<div class='sending'>")

                        strBody.Append("<div class='meter-container'>").Append(vbCrLf)
                        strBody.Append("<div class='meter-wrap' id='meter-ex_" & fileTransValue.Hash & "' >").Append(vbCrLf)
                        strBody.Append("<div class='meter-value'>").Append(vbCrLf)
                        strBody.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                        strBody.Append("</div>").Append(vbCrLf)
                        strBody.Append("</div>").Append(vbCrLf)


                        strBody.Append("</div>").Append(vbCrLf)
                        strBody.Append("<div class='cancel_file' >").Append(vbCrLf)

                        ' Cancelling notifies the host first, then runs the page's
                        ' cancelsendingfile handler with the same Hash.
                        strBody.Append("<img src=""" & FilePath_Cancel & """  onclick=""javascript:window.external.CancelSendingFile('" & fileTransValue.Hash & "');cancelsendingfile('" + fileTransValue.Hash + "');"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                        strBody.Append("</div>").Append(vbCrLf)


                        strBody.Append("</div>") '  <!-- sending -->

                        ' A Retry link is rendered hidden. It uses the transfer's SaveHash, the
                        ' hash the lookup above matched against.
                        strBody.Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                        strBody.Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & userKey & """,""" & ToStandardDateString(createdTime) & """, """ & fileTransValue.SaveHash & """, """ & If(fileURL, "").Replace("\'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(vbCrLf)
                        strBody.Append("</div>")


                        strBody.Append("</div>") '  <!-- single_inline_block -->

                        strBody.Append("</div>").Append(vbCrLf) '  <!-- file_container -->
                        strBody.Append("</div>").Append(vbCrLf)

                    ' Sender-side "file received", reached when fileType "S" is passed for another
                    ' user's entry.
                    Case "file received"
                        strBody.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)

                        If imageCheck Then
                            strBody.Append("<div class='small_file" & GetBigImageCss(maxWidth, maxHeight) & "' style='display:inline;'><img id='s_" & fileHash & "' src=""" & DecodeURL & """  onerror=""javascript:errorimage(this, '" & filesize2 & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                            strBody.Append("</div>")
                        ElseIf audioCheck Then
                            strBody.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(DecodeURL))
                            strBody.Append("</div>")
                        Else
                            strBody.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & imagePath & """ onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If

                        Dim szStyle As String = String.Empty

                        ' The fileID allowance is cleared here, and the block is shifted left by 5
                        ' less than its width. Example: if GetMaxSize(maxWidth, textWidth) returns
                        ' 200, sep_start is 225 and the style is left:-220px;width:225px.
                        If imageCheck OrElse audioCheck Then
                            sizeFileID = 0
                            sep_start = BrowserHelper.GetMaxSize(maxWidth, fileSize.Width) + 25 + sizeFileID
                            szStyle = String.Format(" style='left:-{0}px;width:{1}px' ", sep_start - 5, sep_start)

                        End If


                        strBody.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(If(imageCheck, True, audioCheck), "r_file_block_size", ""), szStyle)
                        strBody.AppendFormat("<div class='filename' style='{0}'>", IIf(If(imageCheck, True, audioCheck), "display:none;", "")).Append(HttpUtility.HtmlEncode(imgname)).Append("</div><br />")

                        ' A local copy gets Open / Open Folder / Move, all driven by fileURL.
                        ' Without one, Download is shown regardless of SAVE_FILE_ON_SERVER.
                        If showOpenFile Then
                            ' Plain file icons force the link row to display:block. Previews leave
                            ' display to the stylesheet.
                            strBody.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0};'>", IIf(If(imageCheck, True, audioCheck), "", "display:block;"))
                            strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"">" & ChangeLanguageForText("Open") & "</span>")
                            strBody.Append("<span class='fsep'>.</span>")
                            strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileURL & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                            strBody.Append("<span class='fsep'>.</span>")
                            strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileURL & "')"">" & ChangeLanguageForText("Move") & "</span>")
                            strBody.Append("</div>").Append(vbCrLf)
                        Else
                            strBody.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            strBody.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                            strBody.Append("<div class='status'></div>")
                            strBody.Append("</div>").Append(vbCrLf)
                        End If

                        strBody.Append("</div>")

                        strBody.Append("</div>") '<!-- file_container -->

                End Select
            Else
                Select Case fileMode
                    ' Receiver-side terminal states show only the extension icon with no click
                    ' action. "nodevices" is not handled on this side.
                    Case "cancelled received", "timeout", "failed", "larger file size"
                        Dim statusClass As String = String.Empty
                        strBody.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))
                        strBody.Append("<div class='file_format'><img src=""" & imagePath & """ /></div>")
                        strBody.Append("<div class='filename'>").Append(HttpUtility.HtmlEncode(imgname))
                        strBody.Append("</div>")

                        ' Same status mapping as the sender side, minus "nodevices". The alert
                        ' class is applied only for oversize files.
                        Select Case fileMode
                            Case "timeout"
                                statusInt = "Timeout"
                            Case "larger file size"
                                iErrGreaterSize = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    statusInt = errorMessage
                                Else
                                    statusInt = "Denied: Larger File Size"
                                End If
                                statusClass = " status-alert"
                            Case "failed"
                                statusInt = "Failed"
                            Case Else
                                statusInt = "Cancelled"
                        End Select

                        strBody.AppendFormat("<div class='status{1}'>{0}</div>", HttpUtility.HtmlEncode(ChangeLanguageForText(statusInt)), statusClass)

                        ' The receiver can re-download any failed or cancelled file except one
                        ' refused for size.
                        If iErrGreaterSize = False Then
                            strBody.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                            strBody.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                            strBody.Append("</div>").Append(vbCrLf)
                        End If

                        strBody.Append("</div>")

                    ' Live incoming transfer. The layout mirrors the sender pending block, with
                    ' hidden received, open, cancelled and download sections placed after the
                    ' meter.
                    Case "pending"

                        Dim fThread2 As New FileWorker(chatForm, xArg, fileTransValue, "", True, #1/1/1900#)

                        Dim FilePath_Cancel As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

                        strBody.AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        strBody.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileTransValue.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        ' These onclick attributes are single-quoted with double-quoted arguments,
                        ' hence the \' to &#39; conversion on fileURL.
                        strBody.Append("<div class='file_format'><img src=""" & imagePath & """ onclick='window.external.OpenReceivedFile(""" & If(fileURL, "").Replace("\'", "&#39;") & """)' /></div>")
                        ' This preview img carries an s_<Hash> id and an error handler but no src
                        ' in the markup built here.
                        strBody.Append("<div class='small_file'><img id='" & "s_" & fileTransValue.Hash & "' onerror=""javascript:errorimage(this, '" & filesize2 & "')"" onclick='window.external.OpenReceivedFile(""" & If(fileURL, "").Replace("\'", "&#39;") & """)' />").Append("</div>")


                        strBody.AppendFormat("<div class='single_inline_block {0}'>", IIf(imageCheck, "r_file_block_size", ""))
                        strBody.Append("<div class='filename'>").Append(HttpUtility.HtmlEncode(imgname) & "</div>").Append(vbCrLf)
                        ' Unlike "Sending...", this label is not passed through
                        ' ChangeLanguageForText.
                        strBody.Append("<div class='status'>Receiving...</div><br />").Append(vbCrLf)

                        strBody.Append("<div class='receiving'>")

                        strBody.Append("<div class='meter-container'>").Append(vbCrLf)
                        strBody.Append("<div class='meter-wrap' id='meter-ex_" & fileTransValue.Hash & "'>").Append(vbCrLf)
                        strBody.Append("<div class='meter-value'>").Append(vbCrLf)
                        strBody.Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                        strBody.Append("</div>").Append(vbCrLf)
                        strBody.Append("</div>").Append(vbCrLf)

                        strBody.Append("</div>").Append(vbCrLf)
                        strBody.Append("<div class='cancel_file'>").Append(vbCrLf)

                        ' Order is reversed from the send case: the page handler runs before the
                        ' host's CancelReceivingFile.
                        strBody.Append("<img src=""" & FilePath_Cancel & """ onclick=""javascript:cancelreceivingfile('" & fileTransValue.Hash & "');window.external.CancelReceivingFile('" & fileTransValue.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)

                        strBody.Append("</div>")

                        strBody.Append("</div>") '<!-- receiving -->

                        strBody.Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                        strBody.Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)
                        ' The hidden link row is positioned from the preview bounds computed
                        ' earlier.
                        strBody.AppendFormat("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible;{0}'>", BrowserHelper.GetOpenFileLeftTopStyle(maxWidth, maxHeight))
                        strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & fileURL & "')"">" & ChangeLanguageForText("Open") & "</span>")
                        strBody.Append("<span class='fsep'>.</span>")
                        strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileURL & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                        strBody.Append("<span class='fsep'>.</span>")
                        strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileURL & "')"">" & ChangeLanguageForText("Move") & "</span>")
                        strBody.Append("</div>")

                        strBody.Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                        strBody.Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
                        strBody.Append("</div>").Append(vbCrLf)
                        strBody.Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                        ' This Download call passes the display name and the transfer's SessionID,
                        ' leaving the message, file and parent ids empty, unlike the other
                        ' Download links.
                        strBody.Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(imgname)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "', '" & HttpUtility.JavaScriptStringEncode(fileTransValue.SessionID) & "','','','') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                        strBody.Append("</div>")

                        strBody.Append("</div>") '  <!-- single_inline_block -->

                        strBody.Append("</div>").Append(vbCrLf) ' <!-- file_container -->
                        strBody.Append("</div>").Append(vbCrLf)

                    ' Completed incoming file. It has the same preview choices as the sender side,
                    ' but the name block carries no inline offset style (szStyle stays empty).
                    Case "file received"

                        strBody.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                        If imageCheck Then
                            strBody.Append("<div class='small_file" & GetBigImageCss(maxWidth, maxHeight) & "' style='display:inline;'><img id='s_" & fileHash & "' src=""" & DecodeURL & """  onerror=""javascript:errorimage(this, '" & filesize2 & "')""  width='" & maxWidth & "' height='" & maxHeight & "' onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                            strBody.Append("</div>")
                        ElseIf audioCheck Then
                            strBody.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(DecodeURL))
                            strBody.Append("</div>")
                        Else
                            strBody.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & imagePath & """ onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If

                        Dim szStyle As String = String.Empty

                        strBody.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(If(imageCheck, True, audioCheck), "r_file_block_size", ""), szStyle)

                        strBody.AppendFormat("<div class='filename' style='{0}'>", IIf(If(imageCheck, True, audioCheck), "display:none;", "")).Append(HttpUtility.HtmlEncode(imgname)).Append("</div><br />")

                        If showOpenFile Then
                            ' Placeholders: {0} forces block display for plain icons, {1} is the
                            ' position derived from the preview size, and {2} adds the audio-open
                            ' class for audio files.
                            strBody.AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", IIf(If(imageCheck, True, audioCheck), "", "display:block;"), BrowserHelper.GetOpenFileLeftTopStyle(maxWidth, maxHeight), IIf(audioCheck, "audio-open", ""))

                            strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & fileURL & "','" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"">" & ChangeLanguageForText("Open") & "</span>")
                            strBody.Append("<span class='fsep'>.</span>")
                            strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fileURL & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                            strBody.Append("<span class='fsep'>.</span>")
                            strBody.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fileURL & "')"">" & ChangeLanguageForText("Move") & "</span>")
                            strBody.Append("</div>") '  <!-- openfile -->
                        Else
                            ' With no local copy, Download is shown. It passes the message, file
                            ' and parent ids, like the sender-side links.
                            strBody.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                            strBody.Append("<span class='autodownloadfile' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & userKey & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName)) & "', '" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName)) & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                            strBody.Append("<div class='status'></div>")
                            strBody.Append("</div>").Append(vbCrLf)
                        End If

                        strBody.Append("</div>") ' <!-- single_inline_block -->

                        strBody.Append("</div>") '  <!-- file_container -->

                End Select
            End If

            ' Oversize refusals get no quick-forward block. All other entries get one keyed by
            ' file hash, with the starred state, the open flag and the message id.
            If iErrGreaterSize = False Then

                strBody.Append(HtmlHelper.GetQuickForwardHtml(fileHash, StarredMessagesHelper.CheckMessageExists(fileHash), showOpenFile, messageID))

            End If

            ' The string is captured before Finally clears the builder, so clearing does not
            ' affect the returned value.
            GetFileLogHtml = strBody.ToString

        Catch ex As Exception
            LogData(ex)
        Finally
            ' Runs on success and failure alike. On failure the function returns Nothing, since
            ' the result was never assigned.
            strBody.Clear()
        End Try

    End Function

End Class
