Imports System.Text
Imports System.Web
Imports OM.Common
Imports OM.Common.Func
Imports OM.File
Imports OM.Plugin
Imports OM.Snip
Imports OM.User.User

Partial Public Class BubbleChatView : Implements IChatView

#Region "Logs"

    ''' <summary>
    ''' Builds the HTML bubble for one file message in a chat log and returns it as a string; on any
    ''' exception it logs the error and returns Nothing. It first resolves the file's location,
    ''' falling back to an offline copy found by hash. It then turns the path into file URIs escaped
    ''' for the page's attributes and script calls, and decides whether to preview the file as an
    ''' image or audio, show it as an icon, or offer a download. Next it normalises the mode, checks
    ''' a pending mode against the live transfers in FileForms, and picks a sent or received layout
    ''' by mode. Click handlers call the hosting application through window.external or the page's
    ''' own scripts.
    ''' </summary>
    Function GetFileLogHtml(ByVal chatForm As ChatMaster,
                            ByVal xArg As ExtendsChatArgs,
                            ByVal createdTime As Date,
                            ByVal fileName As String,
                            ByVal filePath As String,
                            ByVal fileMode As String,
                            ByVal fromName As String,
                            ByVal fileHash As String,
                            Optional ByVal imageWidth As Long = 0,
                            Optional ByVal imageHeight As Long = 0,
                            Optional ByVal userID As Long = 0,
                            Optional ByVal fileType As String = "",
                            Optional ByVal messageID As String = "",
                            Optional ByVal fileID As String = "",
                            Optional ByVal parentKey As String = "",
                            Optional ByVal alwaysFileDownload As Boolean = False,
                            Optional ByVal errorMessage As String = "") As String Implements IChatView.GetFileLogHtml

        Dim sb As New System.Text.StringBuilder

        Try

            HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")

            Dim width As Integer = IMAGE_MAX_SIZE
            Dim height As Integer = IMAGE_MAX_SIZE
            Dim localPath As String = String.Empty

            Dim isImageExtension As Boolean, isAudioFile As Boolean

            Dim filePathForImage As String,
                filePath_ As String,
                extensionImg As String,
                imgFileName As String,
                imageAlertText As String

            Dim isCancelledOrFail = False,
                show_ As Boolean = True,
                fileform_ As FileTransfer,
                checkFileForm As Boolean,
                size_ As SizeF
            Dim keyy As String
            Dim avg As Integer

            ' The 25-pixel width bonus added for image and audio bubbles in the sent layout
            ' depends on this flag.
            Dim hasfileID As Boolean = Not String.IsNullOrEmpty(fileID)
            Dim filedw As Short = 0

            ' The key passed to every host and script call is taken from the extended arguments
            ' when they are given, and from the chat form otherwise.
            keyy = chatForm.Key

            If xArg IsNot Nothing Then
                keyy = xArg.Key
            End If

            ' Null name and path are made empty so the String checks and Contains calls below
            ' never see Nothing.
            If filePath Is Nothing Then
                filePath = String.Empty
            End If

            If fileName Is Nothing Then
                fileName = String.Empty
            End If

            ' A bare file name with no directory counts the same as no path at all. In that case
            ' the offline store is searched by hash. When a copy is found, its first path replaces
            ' the path and the displayed name, and the hash's offline entry is then removed
            ' through RemoveOfflineFile.
            If String.IsNullOrEmpty(filePath) OrElse String.IsNullOrEmpty(IO.Path.GetDirectoryName(filePath)) Then

                If OfflineFileActions.CheckOfflineFileExists(fileHash) Then
                    Dim fPath As String = OfflineFileActions.GetOfflineFirstFilePath(fileHash)
                    If Not String.IsNullOrEmpty(fPath) Then
                        filePath = fPath
                        fileName = IO.Path.GetFileName(filePath)
                        OfflineFileActions.RemoveOfflineFile(fileHash)
                    End If
                End If

            End If

            ' Both URI variables stay Nothing for an unrooted path. VB string concatenation then
            ' writes them as empty text in the markup below.
            If Not String.IsNullOrEmpty(filePath) Then
                If IO.Path.IsPathRooted(filePath) Then
                    ' Two variables start from the same file URI because they are escaped
                    ' differently next. filePath_ is used in src attributes, and filePathForImage
                    ' is used inside single-quoted script arguments.
                    filePathForImage = New System.Uri(filePath, True).AbsoluteUri
                    filePath_ = New System.Uri(filePath, True).AbsoluteUri
                End If

                ' The audio check runs only for files that are not images, so at most one of the
                ' two flags is true from here on.
                isImageExtension = ImageHandler.IsValidImageExtension(filePath)
                If isImageExtension = False Then
                    isAudioFile = ImageHandler.IsAudioFile(filePath)
                End If

            End If

            If filePathForImage IsNot Nothing Then

                ' Three forms of quote are caught: the straight apostrophe, the raw right single
                ' quote, and that quote's percent-encoded UTF-8 bytes. For example, a URI holding
                ' a straight apostrophe has it turned into a backslash-escaped quote, so it cannot
                ' end the single-quoted script argument it is placed in.
                If filePathForImage.Contains("'") OrElse filePathForImage.Contains("%E2%80%99") OrElse filePathForImage.Contains("’") Then
                    filePath_ = Func.ConvertCharacterToHTML(filePath_)
                    filePathForImage = filePathForImage.Replace("'", "\'")
                    filePathForImage = filePathForImage.Replace("’", "&#8217;")
                    filePathForImage = filePathForImage.Replace("%E2%80%99", "&#8217;")
                End If

            End If
            ' The names as the page's script arguments take them, and the path as the retry links take it.
            Dim jsFileName As String = System.Net.WebUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fileName))
            Dim jsFromName As String = System.Net.WebUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(fromName))
            ' The retry handlers sit in single-quoted onclick attributes with double-quoted script
            ' arguments. The backslash escape is therefore swapped for the &#39; entity, which the
            ' HTML parser turns back into an apostrophe inside the double-quoted string.
            Dim retryPath As String = If(filePathForImage, "").Replace("\'", "&#39;")

            ' The label prefers the given file name and falls back to the path's file name. It
            ' stays Nothing when both are empty, and its measured text size feeds the layout
            ' widths below.
            If Not String.IsNullOrEmpty(fileName) Then
                imgFileName = IO.Path.GetFileName(fileName)
            ElseIf Not String.IsNullOrEmpty(filePath) Then
                imgFileName = IO.Path.GetFileName(filePath)
            End If

            size_ = GetTextSize(imgFileName)

            If isImageExtension Then

                ' Gallery view bounds previews at 250 by 250 instead of IMAGE_MAX_SIZE. The img
                ' tag later uses width and height as they stand after GetAvgSize.
                If xArg IsNot Nothing AndAlso xArg.GalleryView Then
                    width = 250
                    height = 250
                End If

                ' Dimensions already known from the caller are used only when both are positive.
                ' Otherwise the size is taken from the file at the path.
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHelper.GetAvgSize(imageWidth, imageHeight, width, height)
                Else
                    ImageHelper.GetAvgSize(filePath, width, height)
                End If

            End If

            ' The nested handler means a failure in the path and existence checks is only logged.
            ' Rendering then goes on with whatever flags were set before the failure.
            Try

                ' A path holding HTML quote entities is decoded back to real characters so the
                ' disk check can find the file. Image preview is turned off for such paths.
                If filePath.Contains("&#39;") Then
                    localPath = filePath.Replace("&#39;", "'")
                    isImageExtension = False
                Else
                    localPath = filePath
                End If

                If filePath.Contains("&#8217;") Then
                    localPath = localPath.Replace("&#8217;", "’")
                    isImageExtension = False
                End If

                ' With no path at all, the displayed name is used instead, so the extension icon
                ' can still be chosen from its extension.
                If String.IsNullOrEmpty(filePath) Then
                    filePath = imgFileName
                End If

                extensionImg = ImageHandler.GetExtensionImgString(filePath)
                imageAlertText = IO.Path.GetFileName(extensionImg)

                ' A file missing from disk, or a forced download, turns off both previews and sets
                ' show_ to False. The layouts below then offer Download instead of Open actions.
                If IO.File.Exists(localPath) = False OrElse alwaysFileDownload Then
                    isImageExtension = False
                    show_ = False
                    isAudioFile = False
                End If

            Catch ex As Exception
                LogData(ex)
            End Try

            fileMode = fileMode.ToLower

            ' A pending file is first looked up in FileForms by its hash. Failing that, every
            ' transfer is scanned for one whose SaveHash matches. If neither matches, the mode
            ' becomes failed, so the bubble is drawn with a failure status instead of a progress
            ' meter.
            If fileMode = "pending" Then

                If FileForms.ContainsKey(fileHash) Then
                    fileform_ = DirectCast(FileForms(fileHash), OM.File.FileTransfer)
                    checkFileForm = True
                Else
                    If FileForms.Count > 0 Then
                        For Each key As String In FileForms.Keys
                            fileform_ = DirectCast(FileForms(key), OM.File.FileTransfer)
                            If fileform_ IsNot Nothing AndAlso fileform_.SaveHash = fileHash Then
                                checkFileForm = True
                                Exit For
                            End If
                        Next
                    End If
                End If

                If Not checkFileForm Then
                    fileMode = "failed"
                End If

            End If

            ' A message whose sender name equals the current client's display name is always drawn
            ' as sent. A received mode is relabelled as sent, so your own files never show the
            ' received layout.
            If fromName = ExClient.Client().Displayname Then
                fileType = "S"
                If fileMode = "file received" Then fileMode = "file sent"
            End If

            ' Only fileType "S" takes the sent layouts. Any other value, including the empty
            ' default, takes the received layouts.
            If fileType = "S" Then

                Select Case fileMode
                    Case "file sent", "offline"

                        ' The container id is the file hash. The extra attributes come from
                        ' GetUnArg and GetTmArg for the sender name and created time, and hovering
                        ' toggles the file name through showfilename and hidefilename.
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                        If isImageExtension Then

                            ' The preview calls OpenOrDownloadFile with the escaped path, key,
                            ' created time, hash, names, ids and mode. The argument order must
                            ' match the host method's parameters.
                            sb.Append("<div class='small_file" & Actions.GetBigImageCss(width, height) & "' style='display:inline;'><img src=""" & filePath_ & """ onerror=""javascript:errorimage(this, '" & imageAlertText & "')"" width='" & width & "' height='" & height & "' onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                            sb.Append("</div>")

                        ElseIf isAudioFile Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filePath_))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img src=""" & extensionImg & """ onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If

                        ' For image and audio previews, the file name is wrapped in an
                        ' s_file_block_size div and hidden. Audio adds 60 to width and a file id
                        ' adds 25 to filedw. For example, text 120 pixels wide with a file id
                        ' gives 120 + 5 + 25 = 150.
                        If isImageExtension OrElse isAudioFile Then

                            If isAudioFile Then
                                width = width + 60
                            End If

                            If hasfileID Then
                                filedw = filedw + 25
                            End If

                            avg = CInt(size_.Width + 5 + filedw)

                            sb.Append("<div class='s_file_block_size'>")

                        End If

                        sb.AppendFormat("<div class='filename' style='{0}'>", IIf(isImageExtension OrElse isAudioFile, "display:none;", "")).Append(System.Net.WebUtility.HtmlEncode(imgFileName)).Append(vbNewLine)
                        sb.Append("</div>").Append(vbNewLine)

                        If isImageExtension OrElse isAudioFile Then
                            sb.Append("</div>")
                        End If

                        ' Download is offered only when the file is not usable locally and
                        ' SAVE_FILE_ON_SERVER is set. Otherwise a sent file with no local copy
                        ' shows no action link.
                        If Not show_ AndAlso SAVE_FILE_ON_SERVER Then

                            sb.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>") _
                                .Append(vbNewLine)

                            sb.Append("<span class='autodownloadfile' " &
                                      "onmouseover=""this.style.textDecoration='underline'"" " &
                                      "onmouseout=""this.style.textDecoration='none'"" " &
                                      "onclick=""window.external.DownloadFile('" & keyy & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & jsFileName & "', '" & jsFromName & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbNewLine)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbNewLine)

                        End If

                        sb.Append("</div>")

                    ' These modes share one failed-state layout. The inner Select below maps each
                    ' mode to its status text.
                    Case "cancelled sent", "timeout", "failed", "nodevices",
                         "cancelled received", "larger file size"

                        ' This container has no hover handlers, unlike the delivered layout, so
                        ' the file name stays visible.
                        sb.AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                        If isImageExtension Then
                            ' The preview img gets id s_ plus the hash, so page scripts can find
                            ' it by the file hash.
                            sb.Append("<div class='small_file" & Actions.GetBigImageCss(width, height) & "' style='display:inline;'><img id='s_" & fileHash & "' src=""" & filePath_ & """  onerror=""javascript:errorimage(this, '" & imageAlertText & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & extensionImg & """ onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If

                        ' extCss adds status-alert only for a nodevices message with a custom
                        ' error, and for a larger file size. All other failures keep the plain
                        ' status class.
                        Dim extCss = String.Empty

                        Select Case fileMode
                            Case "timeout"
                                imageAlertText = "Timeout"
                            Case "nodevices"
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    imageAlertText = errorMessage
                                    extCss = " status-alert"
                                Else
                                    imageAlertText = "No Device Found"
                                End If
                            Case "larger file size"
                                ' A file refused for size is marked final. Neither Download nor
                                ' Retry is drawn below, and the quick-forward block at the end is
                                ' skipped.
                                isCancelledOrFail = True
                                If Not String.IsNullOrEmpty(errorMessage) Then
                                    imageAlertText = errorMessage
                                Else
                                    imageAlertText = "Denied: Larger File Size"
                                End If
                                extCss = " status-alert"
                            Case "failed"
                                imageAlertText = "Failed"
                            Case Else
                                imageAlertText = "Cancelled"
                        End Select

                        ' The file name and the translated status text are both HTML-encoded,
                        ' because a custom errorMessage may contain markup characters.
                        sb.Append("<div class='filename'>").Append(System.Net.WebUtility.HtmlEncode(imgFileName))
                        sb.Append("</div>")
                        sb.AppendFormat("<div class='status{1}'>{0}</div>", System.Net.WebUtility.HtmlEncode(ChangeLanguageForText(imageAlertText)), extCss)

                        ' A server copy with no local file gets Download. Otherwise a Retry link
                        ' calls clickretry with the key, time, hash and the entity-escaped
                        ' retryPath.
                        If Not show_ AndAlso SAVE_FILE_ON_SERVER AndAlso Not isCancelledOrFail Then

                            sb.AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>") _
                                .Append(vbNewLine)

                            sb.Append("<span class='autodownloadfile' " &
                                      "onmouseover=""this.style.textDecoration='underline'"" " &
                                      "onmouseout=""this.style.textDecoration='none'"" " &
                                      "onclick=""window.external.DownloadFile('" & keyy & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & jsFileName & "', '" & jsFromName & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbNewLine)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbNewLine)

                        ElseIf Not isCancelledOrFail Then

                            sb.Append("<div class='retryfile' style='display:inline;'>")

                            sb.Append("<span class='retryfilespan' " &
                                      "onmouseover=""this.style.textDecoration='underline'"" " &
                                      "onmouseout=""this.style.textDecoration='none'"" " &
                                      "onclick='clickretry(this, """ & keyy & """,""" & ToStandardDateString(createdTime) & """, """ & fileHash & """, """ & retryPath & """) '>" & ChangeLanguageForText("Retry") & "</span>")

                            sb.Append("</div>")

                        End If

                        sb.Append("</div>")

                    ' Only reached when a live transfer was found above. fileform_ is then set,
                    ' and its Hash and SaveHash are read without a null check.
                    Case "pending"
                        Dim worker As New FileWorker(chatForm, xArg, fileform_, "", True)
                        ' The cancel icon is embedded from resources, and the returned source path
                        ' is put in the img src below.
                        Dim img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

                        With sb
                            ' The outer wrapper is keyed by the message hash with a c_ prefix. The
                            ' inner container is keyed by the transfer's own Hash, so progress and
                            ' cancel scripts target the transfer, not the message.
                            .AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileform_.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                            If isImageExtension Then
                                ' While sending, the preview opens the file through
                                ' OpenReceivedFile with the path alone, not through
                                ' OpenOrDownloadFile.
                                .Append("<div class='small_file" & Actions.GetBigImageCss(width, height) & "' style='display:inline;'><img id='s_" & fileform_.Hash & "' src=""" & filePath_ & """  onerror=""javascript:errorimage(this, '" & imageAlertText & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenReceivedFile('" & filePathForImage & "')"" />")
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img id='s_" & fileform_.Hash & "' src=""" & extensionImg & """ onclick=""window.external.OpenReceivedFile('" & filePathForImage & "')"" /></div>")
                            End If

                            Dim _d As String = String.Empty
                            If isImageExtension OrElse isAudioFile Then
                                ' For image and audio files the measured text width is written
                                ' into a w attribute on the block, so the page can size it.
                                _d = String.Format(" w='{0}' ", size_.Width)
                            End If

                            .AppendFormat("<div class='single_inline_block' {0}>", _d)

                            .Append("<div class='filename'>").Append(System.Net.WebUtility.HtmlEncode(imgFileName)).Append("</div>").Append(vbNewLine)

                            .Append("<div class='status'>" & ChangeLanguageForText("Sending...") & "</div><br />").Append(vbNewLine)

                            .Append("<div class='sending'>")
                            .Append("<div class='meter-container'>").Append(vbNewLine)
                            ' The meter id meter-ex_ plus the transfer hash is what progress
                            ' updates must target. The meter starts at 0%.
                            .Append("<div class='meter-wrap' id='meter-ex_" & fileform_.Hash & "' >").Append(vbNewLine)
                            .Append("<div class='meter-value'>").Append(vbNewLine)
                            .Append("<div class='meter-text'>0%</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)

                            .Append("<div class='cancel_file' >").Append(vbNewLine)
                            ' Cancel notifies the host first through CancelSendingFile, then runs
                            ' the page's cancelsendingfile with the same hash.
                            .Append("<img src=""" & img & """  onclick=""javascript:window.external.CancelSendingFile('" & fileform_.Hash & "');cancelsendingfile('" + fileform_.Hash + "');"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)

                            .Append("</div>")

                            ' The Retry link starts hidden. It passes the transfer's SaveHash
                            ' rather than its Hash, matching the key used by the pending lookup
                            ' above.
                            .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbNewLine)
                            .Append("<span class='retryfilespan' " &
                                    "onmouseover=""this.style.textDecoration='underline'"" " &
                                    "onmouseout=""this.style.textDecoration='none'"" " &
                                    "onclick='clickretry(this, """ & keyy & """,""" & ToStandardDateString(createdTime) & """, """ & fileform_.SaveHash & """, """ & retryPath & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(vbNewLine)
                            .Append("</div>")

                            .Append("</div>")
                            .Append("</div>").Append(vbNewLine)

                            .Append("</div>").Append(vbNewLine)
                        End With

                    Case "file received"
                        ' Hovering the container calls showopenfolder and hideopenfolder, unlike
                        ' the sent layout's file-name handlers.
                        sb.AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                        If isImageExtension Then
                            sb.Append("<div class='small_file" & Actions.GetBigImageCss(width, height) & "' style='display:inline;'><img id='s_" & fileHash & "' src=""" & filePath_ & """  onerror=""javascript:errorimage(this, '" & imageAlertText & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                            sb.Append("</div>")
                        ElseIf isAudioFile Then
                            sb.Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filePath_))
                            sb.Append("</div>")
                        Else
                            sb.Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & extensionImg & """ onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" /></div>")
                        End If

                        Dim style1 = ""

                        ' For previews the block is shifted left by its own width minus 5. For
                        ' example, if GetMaxSize returns 300, avg is 325, giving
                        ' left:-320px;width:325px. Plain files keep no inline style.
                        If isImageExtension OrElse isAudioFile Then
                            filedw = 0
                            avg = BrowserHelper.GetMaxSize(width, CInt(size_.Width)) + 25 + filedw
                            style1 = String.Format(" style='left:-{0}px;width:{1}px' ", avg - 5, avg)
                        End If

                        sb.AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImageExtension OrElse isAudioFile, "r_file_block_size", ""), style1)
                        sb.AppendFormat("<div class='filename' style='{0}'>", IIf(isImageExtension OrElse isAudioFile, "display:none;", "")).Append(System.Net.WebUtility.HtmlEncode(imgFileName)).Append("</div><br />")

                        ' Open, Open Folder and Move are shown only when the file exists locally
                        ' and no forced download applies. Otherwise a single Download link
                        ' replaces them.
                        If show_ Then

                            sb.AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0};'>", IIf(isImageExtension OrElse isAudioFile, "", "display:block;"))
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"">" & ChangeLanguageForText("Open") & "</span>")

                            sb.Append("<span class='fsep'>.</span>")
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" + filePathForImage + "')"">" & ChangeLanguageForText("Open Folder") & "</span>")

                            sb.Append("<span class='fsep'>.</span>")
                            sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" + filePathForImage + "')"">" & ChangeLanguageForText("Move") & "</span>")

                            sb.Append("</div>").Append(vbNewLine)
                        Else
                            sb.AppendFormat("<div class='openfile' style='display:inline;width:auto;'>") _
                                .Append(vbNewLine)

                            sb.Append("<span class='autodownloadfile' " &
                                      "onmouseover=""this.style.textDecoration='underline'"" " &
                                      "onmouseout=""this.style.textDecoration='none'"" " &
                                      "onclick=""window.external.DownloadFile('" & keyy & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & jsFileName & "', '" & jsFromName & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbNewLine)
                            sb.Append("<div class='status'></div>")
                            sb.Append("</div>").Append(vbNewLine)
                        End If

                        sb.Append("</div>")
                        sb.Append("</div>")
                End Select
            Else

                Select Case fileMode
                    ' Received failures show the extension icon with no click handler, because
                    ' there is no local file to open.
                    Case "cancelled received", "timeout", "failed", "larger file size"
                        Dim cls__ As String = String.Empty

                        With sb
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))

                            .Append("<div class='file_format'><img src=""" & extensionImg & """ /></div>")

                            .Append("<div class='filename'>").Append(System.Net.WebUtility.HtmlEncode(imgFileName))
                            .Append("</div>")

                            ' This mapping has no nodevices case, unlike the sent side. Any mode
                            ' not named here reads as Cancelled.
                            Select Case fileMode
                                Case "timeout"
                                    imageAlertText = "Timeout"
                                Case "larger file size"
                                    isCancelledOrFail = True
                                    If Not String.IsNullOrEmpty(errorMessage) Then
                                        imageAlertText = errorMessage
                                    Else
                                        imageAlertText = "Denied: Larger File Size"
                                    End If
                                    cls__ = " status-alert"
                                Case "failed"
                                    imageAlertText = "Failed"
                                Case Else
                                    imageAlertText = "Cancelled"
                            End Select

                            .AppendFormat("<div class='status{1}'>{0}</div>", System.Net.WebUtility.HtmlEncode(ChangeLanguageForText(imageAlertText)), cls__)

                            ' Every received failure except a size refusal offers Download,
                            ' whether or not a server copy exists.
                            If Not isCancelledOrFail Then
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                                .Append("<span class='autodownloadfile' " &
                                          "onmouseover=""this.style.textDecoration='underline'"" " &
                                          "onmouseout=""this.style.textDecoration='none'"" " &
                                          "onclick=""window.external.DownloadFile('" & keyy & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & jsFileName & "', '" & jsFromName & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                                .Append("</div>").Append(vbNewLine)
                            End If

                            .Append("</div>")
                        End With

                    ' A receive in progress. The container is keyed by the transfer hash, and the
                    ' markup holds every later state as well.
                    Case "pending"
                        Dim worker As New FileWorker(chatForm, xArg, fileform_, "", True)
                        Dim img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

                        With sb
                            .AppendFormat("<div id='c_{0}' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileform_.Hash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                            ' Both the icon and the empty small_file img open the file through
                            ' retryPath. This is inside single-quoted attributes, which is why its
                            ' apostrophes were turned into entities.
                            .Append("<div class='file_format'><img src=""" & extensionImg & """ onclick='window.external.OpenReceivedFile(""" & retryPath & """)' /></div>")

                            ' The small_file img starts with no src, so only the id s_ plus the
                            ' transfer hash, and the onerror alert, are set here.
                            .Append("<div class='small_file'><img id='s_" & fileform_.Hash & "' onerror=""javascript:errorimage(this, '" & imageAlertText & "')"" onclick='window.external.OpenReceivedFile(""" & retryPath & """)' />").Append("</div>")

                            .AppendFormat("<div class='single_inline_block {0}'>", IIf(isImageExtension, "r_file_block_size", ""))

                            .Append("<div class='filename'>").Append(System.Net.WebUtility.HtmlEncode(imgFileName) & "</div>").Append(vbNewLine)

                            .Append("<div class='status'>Receiving...</div><br />").Append(vbNewLine)
                            .Append("<div class='receiving'>")
                            .Append("<div class='meter-container'>").Append(vbNewLine)
                            .Append("<div class='meter-wrap' id='meter-ex_" & fileform_.Hash & "'>").Append(vbNewLine)
                            .Append("<div class='meter-value'>").Append(vbNewLine)
                            .Append("<div class='meter-text'>0%</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)

                            ' The order is reversed from sending: the page's cancelreceivingfile
                            ' runs before the host's CancelReceivingFile.
                            .Append("<div class='cancel_file'>").Append(vbNewLine)
                            .Append("<img src=""" & img & """ onclick=""javascript:cancelreceivingfile('" & fileform_.Hash & "');window.external.CancelReceivingFile('" & fileform_.Hash & "')"" align=""left"" border=""0"" />").Append(vbNewLine)
                            .Append("</div>")

                            .Append("</div>")

                            ' The received, openfile, cancelled and downloadfile blocks all start
                            ' hidden. Only the meter and Cancel are visible at first.
                            .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                            .Append("<div class='r_status'>File received.</div></div>").Append(vbNewLine)

                            ' GetOpenFileLeftTopStyle positions the Open links from the preview
                            ' box's width and height.
                            .AppendFormat("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible;{0}'>", BrowserHelper.GetOpenFileLeftTopStyle(width, height))
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" + filePathForImage + "')"">" & ChangeLanguageForText("Open") & "</span>")

                            .Append("<span class='fsep'>.</span>")
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" + filePathForImage + "')"">" & ChangeLanguageForText("Open Folder") & "</span>")

                            .Append("<span class='fsep'>.</span>")
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" + filePathForImage + "')"">" & ChangeLanguageForText("Move") & "</span>")

                            .Append("</div>")

                            .Append("<div class='cancelled' style='display:none'>").Append(vbNewLine)
                            .Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbNewLine)
                            .Append("</div>").Append(vbNewLine)

                            .Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbNewLine)
                            ' This Download passes the transfer's SessionID, escaped for script,
                            ' and leaves the three id arguments empty. The other Download links
                            ' pass the message, file and parent ids instead.
                            .Append("<span class='downloadfilespan' " &
                                    "onmouseover=""this.style.textDecoration='underline'"" " &
                                    "onmouseout=""this.style.textDecoration='none'"" " &
                                    "onclick=""window.external.DownloadFile('" & keyy & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & System.Net.WebUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(imgFileName)) & "', '" & jsFromName & "', '" & HttpUtility.JavaScriptStringEncode(fileform_.SessionID) & "','','','') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbNewLine)
                            .Append("</div>")

                            .Append("</div>")
                            .Append("</div>").Append(vbNewLine)

                            .Append("</div>").Append(vbNewLine)
                        End With

                    ' A file that arrived. The preview or icon and the Open actions all use
                    ' OpenOrDownloadFile with the current mode.
                    Case "file received"
                        With sb
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbNewLine)

                            If isImageExtension Then
                                .Append("<div class='small_file" & Actions.GetBigImageCss(width, height) & "' style='display:inline;'><img id='s_" & fileHash & "' src=""" & filePath_ & """  onerror=""javascript:errorimage(this, '" & imageAlertText & "')""  width='" & width & "' height='" & height & "' onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"" />")
                                .Append("</div>")
                            ElseIf isAudioFile Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(filePath_))
                                .Append("</div>")
                            Else
                                ' The icon escapes the sender name and ids with EscapeSingleQuotes
                                ' and then HTML-encodes them. The other handlers in this method
                                ' pass those ids unescaped.
                                .Append("<div class='file_format'><img id='s_" & fileHash & "' src=""" & extensionImg & """ onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" & System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(messageID)) & "','" & System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileID)) & "','" & System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(parentKey)) & "','" & fileMode & "')"" /></div>")
                            End If

                            Dim n As String = String.Empty

                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImageExtension OrElse isAudioFile, "r_file_block_size", ""), n)

                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isImageExtension OrElse isAudioFile, "display:none;", "")).Append(System.Net.WebUtility.HtmlEncode(imgFileName)).Append("</div><br />")

                            If show_ Then

                                ' Audio files get the audio-open class, and plain files are forced
                                ' to display:block. The left and top placement follows the preview
                                ' size.
                                .AppendFormat("<div class='openfile {2}' style='white-space: nowrap;overflow: visible;{0};{1}'>", IIf(isImageExtension OrElse isAudioFile, "", "display:block;"), BrowserHelper.GetOpenFileLeftTopStyle(width, height), IIf(isAudioFile, "audio-open", ""))
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" + filePathForImage + "','" + keyy + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + jsFileName + "', '" + jsFromName + "','','" & messageID & "','" & fileID & "','" & parentKey & "','" & fileMode & "')"">" & ChangeLanguageForText("Open") & "</span>")

                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" + filePathForImage + "')"">" & ChangeLanguageForText("Open Folder") & "</span>")

                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" + filePathForImage + "')"">" & ChangeLanguageForText("Move") & "</span>")

                                .Append("</div>")
                            Else
                                ' A missing or forced-download file gets Download with an empty
                                ' status div. The status div is placed directly after the link.
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>") _
                                    .Append(vbNewLine)

                                .Append("<span class='autodownloadfile' " &
                                          "onmouseover=""this.style.textDecoration='underline'"" " &
                                          "onmouseout=""this.style.textDecoration='none'"" " &
                                          "onclick=""window.external.DownloadFile('" & keyy & "','" & ToStandardDateString(createdTime) & "', '" & fileHash & "', '" & jsFileName & "', '" & jsFromName & "','','" & messageID & "','" & fileID & "','" & parentKey & "') "">" & ChangeLanguageForText("Download") & "</span>")
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbNewLine)
                            End If

                            .Append("</div>")
                            .Append("</div>")
                        End With

                End Select
            End If

            ' Every bubble not marked as a size refusal ends with the quick-forward block. That
            ' block is given the hash, whether the message is already starred, whether the file is
            ' local, and the message id.
            If Not isCancelledOrFail Then
                sb.Append(HtmlHelper.GetQuickForwardHtml(fileHash, StarredMessagesHelper.CheckMessageExists(fileHash), show_, messageID))
            End If


            Return sb.ToString


        Catch ex As Exception
            ' The error is logged and execution leaves the function without a Return, so the
            ' caller receives Nothing.
            LogData(ex)
        Finally
            ' The builder is cleared only after ToString has already produced the returned string,
            ' so the result is unaffected.
            sb.Clear()
        End Try
    End Function
#End Region

End Class
