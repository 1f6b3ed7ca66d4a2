Imports System.Text
Imports System.Net
''' <summary>
''' Builds the HTML fragments that a bubble-style chat view shows: date separators, name and time
''' headers, message bubbles, and file-transfer cards with their action links. GetHistoryChat is the
''' stateful path. It reads and updates the ChatMaster it is given (PreviousDate, PreviousName,
''' Gcolor, LastMessage, ChatTime), so whether it emits a date header or assigns a sender colour
''' depends on earlier calls, and history must be fed in time order. Own and other people's messages
''' are told apart by comparing the display name with ExClient.Client().Displayname. GetFileLogHtml
''' picks a card layout from the transfer direction and the lower-cased transfer mode, and its links
''' call window.external methods, passing the file hash, path and chat key. Several interface
''' members return Nothing instead of markup.
''' </summary>
Public Class BubbleChatDesign
    Implements IChatDesign

    ''' <summary>
    ''' Holds no state of its own. Everything a method needs comes in as arguments or from shared
    ''' objects such as ExClient, OM.File.Util.FileForms and the ChatMaster passed in.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reset CSS comes first and main CSS second, joined by a CRLF, so that for rules of equal
    ''' specificity the main sheet wins the cascade. Swapping the order would let the reset undo the
    ''' design's styling.
    ''' </summary>
    Public Function GetStyles() As String Implements IChatDesign.GetStyles
        Return BubbleChatDesignCSS.GetResetCSS() + vbCrLf + BubbleChatDesignCSS.GetMainCSS()
    End Function

    ''' <summary>
    ''' Returns Nothing, so callers get no common CSS from this design.
    ''' </summary>
    Public Function GetCommonCSS() As String Implements IChatDesign.GetCommonCSS
        Return Nothing
    End Function

    ''' <summary>
    ''' DateDiff counts calendar days from dt to today after both are cut to midnight, so the time
    ''' of day never matters. A result of 0 gives the "Today" box and 1 gives "Yesterday". Any other
    ''' value, including negative values for future dates, falls to the day/month box. For example,
    ''' a dt three days ago yields 3 and renders the two-digit day over the abbreviated month name
    ''' in the current culture.
    ''' </summary>
    Public Function GetDateHeaderBox(dt As Date) As String Implements IChatDesign.GetDateHeaderBox
        Dim day As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date)
        Dim str As String
        Select Case day
            Case 0
                str = "<div class=""dashedline""><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>"
                Return str
            Case 1
                str = "<div class=""dashedline""><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>"
                Return str
            Case Else
                str = "<div class=""dashedline""><div class=""dateheader""><div class=""datebox""><span class=""datefont"">" + dt.ToString("dd") + "<br></span><span class=""monthfont"">" + dt.ToString("MMM") + "</span></div></div></div><div class='sep'></div>"
                Return str
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing, so no delete-notice markup is produced by this design.
    ''' </summary>
    Public Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String Implements IChatDesign.GetDeleteMessage
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing; name headers for this design come from the private GetNameHtml instead.
    ''' </summary>
    Public Function GetDisplaynameHTML(displayName As String, dt As Date) As String Implements IChatDesign.GetDisplaynameHTML
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, so no edit markup is produced by this design.
    ''' </summary>
    Public Function GetEditMessage(messageID As String, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String Implements IChatDesign.GetEditMessage
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns one file card as HTML, or Nothing when an exception is caught or when a pending
    ''' transfer is no longer tracked. Unknown fileMode values for a direction match no Case and
    ''' yield an empty string. fileType "S" selects the sent layouts and any other value selects the
    ''' received layouts. The optional userID argument does not affect the output.
    ''' </summary>
    Public Function GetFileLogHtml(ByVal chatForm As ChatMaster, createdTime As Date, fileName As String, filePath As String, fileMode As String, fromName As String, fileHash As String, Optional imageWidth As Long = 0, Optional imageHeight As Long = 0, Optional userID As Long = 0, Optional fileType As String = "", Optional messageID As String = "", Optional fileID As String = "") As String Implements IChatDesign.GetFileLogHtml
        Dim str As New StringBuilder
        Try
            ' Embedded resource image for the open-file icon, built once per call.
            Dim openfileEmbedString As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            ' counter and counter1 hold the thumbnail width and height written into img tags,
            ' starting at 200. isfileExist starts True and is cleared only when the existence
            ' check below fails.
            Dim fullFileName As String, extension As String, isimage As Boolean, filenameonly As String, extensionName As String, counter As Integer = 200, counter1 As Integer = 200, converted As String = "", isfileExist As Boolean = True, isAudiofile As Boolean = False
            ' Normalises both names to empty so the IsNullOrEmpty, Contains and Replace calls
            ' below never see Nothing.
            If filePath Is Nothing Then filePath = String.Empty
            If fileName Is Nothing Then fileName = String.Empty
            If Not String.IsNullOrEmpty(filePath) Then
                ' fullFileName is set only for a rooted path and becomes its absolute file URI.
                ' For relative paths it stays Nothing, and the string concatenations below then
                ' insert nothing where the URI would go.
                If IO.Path.IsPathRooted(filePath) Then fullFileName = New Uri(filePath).AbsoluteUri
                ' Audio detection runs only for non-images, so isimage and isAudiofile are never
                ' both True.
                isimage = ImageHandler.IsValidImageExtension(filePath)
                If isimage = False Then
                    isAudiofile = ImageHandler.IsAudioFile(filePath)
                End If
            End If
            If fullFileName IsNot Nothing Then
                ' fullFileName is later placed inside single-quoted HTML attributes and JavaScript
                ' strings. A plain apostrophe becomes %27, and the typographic right quote, raw or
                ' percent-encoded, becomes the HTML entity &#8217;.
                If fullFileName.Contains("'") OrElse fullFileName.Contains("%E2%80%99") OrElse fullFileName.Contains("’") Then
                    fullFileName = fullFileName.Replace("'", "%27")
                    fullFileName = fullFileName.Replace("’", "&#8217;")
                    fullFileName = fullFileName.Replace("%E2%80%99", "&#8217;")
                End If
            End If
            ' filenameonly stays Nothing when fileName is empty. It is the label shown on the
            ' card.
            If Not String.IsNullOrEmpty(fileName) Then
                filenameonly = IO.Path.GetFileName(fileName)
            End If
            ' Text size is measured on the unencoded name, before HtmlEncode, and later sets the
            ' width of image and audio blocks. plainFileName keeps the unencoded copy as a
            ' fallback path.
            Dim ts As SizeF = Modcommon.GetTextSize(filenameonly)
            Dim plainFileName As String = filenameonly
            filenameonly = WebUtility.HtmlEncode(filenameonly)
            ' With known positive dimensions GetAvgSize works from them; otherwise it is given the
            ' file path. Either way counter and counter1 are handed over as the size to write into
            ' the thumbnail tag.
            If isimage Then
                If imageWidth > 0 AndAlso imageHeight > 0 Then
                    ImageHandler.GetAvgSize(imageWidth, imageHeight, counter, counter1)
                Else
                    ImageHandler.GetAvgSize(filePath, counter, counter1)
                End If
            End If
            ' Failures in this block are logged and rendering continues with whatever flags and
            ' extension values were set so far.
            Try
                ' A path carrying the &#39; entity is turned back into a real apostrophe, but only
                ' in converted, the copy used for the existence check. The image flag is dropped,
                ' so such files render with the extension icon rather than a thumbnail.
                If filePath.Contains("&#39;") Then
                    converted = filePath.Replace("&#39;", "'")
                    isimage = False
                Else
                    converted = filePath
                End If
                ' The same treatment applies to the &#8217; entity, which maps back to the
                ' typographic quote for the existence check and likewise disables the thumbnail.
                If converted.Contains("&#8217;") Then
                    converted = converted.Replace("&#8217;", "’")
                    isimage = False
                End If
                ' When no path was supplied, the bare file name stands in so an extension icon can
                ' still be chosen from it.
                If String.IsNullOrEmpty(filePath) Then
                    filePath = plainFileName
                End If
                ' extension is used as the img src for the type icon. extensionName, its last path
                ' segment, is passed to errorimage so a broken thumbnail can be swapped for it.
                extension = ImageHandler.GetExtensionImgString(filePath)
                extensionName = IO.Path.GetFileName(extension)
                ' A missing file clears the image and audio flags, so the card falls back to the
                ' icon. isfileExist then decides whether Download links appear instead of Open,
                ' Open Folder and Move.
                If Not IO.File.Exists(converted) Then
                    isimage = False
                    isfileExist = False
                    isAudiofile = False
                End If
            Catch ex As Exception
                OM.Common.Func.LogData(ex)
            End Try

            ' Mode matching below is case-insensitive because of this lowering. A Nothing fileMode
            ' throws here, and the outer Catch logs it so the function returns Nothing.
            fileMode = fileMode.ToLower()
            ' A "pending" transfer with no entry in OM.File.Util.FileForms is shown as failed. The
            ' sender gets a Retry link and the receiver gets a Download link instead of a progress
            ' bar that could never advance.
            If fileMode = "pending" AndAlso Not OM.File.Util.FileForms.ContainsKey(fileHash) Then
                fileMode = "failed"
            End If

            If fileType = "S" Then 'Sent
                ' "file sent" and "offline" share the completed-send card, whose hover handlers
                ' call showfilename and hidefilename.
                Select Case fileMode
                    Case "file sent", "offline"
                        With str
                            ' The container id is the file hash, and GetUnArg and GetTmArg add
                            ' sender and time attributes from fromName and createdTime.
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showfilename(this)' onmouseout='hidefilename(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isimage Then
                                ' Thumbnail sized by counter and counter1. Clicking asks the host
                                ' to open the file by its URI, and a load error hands
                                ' extensionName to errorimage.
                                .Append("<div class='small_file' style='display:inline;'><img src='" + fullFileName + "' onerror=""javascript:errorimage(this, '" + extensionName + "')"" width='" + CStr(counter) + "' height='" + CStr(counter1) + "' onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" />").Append("</div>")
                            ElseIf isAudiofile Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(fullFileName))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" + extension + """ onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" /></div>")
                            End If
                            If isimage OrElse isAudiofile Then
                                ' Images and audio get an extra wrapper sized to the measured
                                ' file-name text. It must be closed separately after the filename
                                ' div below.
                                .AppendFormat("<div class='s_file_block_size' style='width:{0}px;height:{1}px'>", ts.Width, ts.Height)
                            End If
                            ' The file name is hidden for image and audio cards and shown for
                            ' others.
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isimage OrElse isAudiofile, "display:none;", "")).Append(filenameonly).Append(vbCrLf)
                            .Append("</div>").Append(vbCrLf)

                            If isimage OrElse isAudiofile Then
                                .Append("</div>") '//End of s_file_block_size
                            End If

                            ' A sender's Download link is offered only when the local file is
                            ' missing and SAVE_FILE_ON_SERVER is on.
                            If isfileExist = False AndAlso SAVE_FILE_ON_SERVER Then
                                .AppendFormat("<br /><div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                                ' DownloadFile gets eight arguments: chat key, standard-format
                                ' time, hash, file name, sender name, an empty string, message id
                                ' and file id. Names are escaped for single quotes first and then
                                ' HTML-encoded so they survive both the JavaScript string and the
                                ' attribute.
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" + chatForm.Key + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" + messageID + "','" + fileID + "') "">" + ChangeLanguageForText("Download") + "</span>").Append(vbCrLf)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbCrLf)
                            End If

                            .Append("</div>")
                        End With
                    ' Unsuccessful sends share one card with a status line and a Retry link. No
                    ' audio player is drawn in this card.
                    Case "cancelled sent", "timeout", "failed", "nodevices"
                        With str
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isimage Then
                                .Append("<div class='small_file' style='display:inline;'><img src='" + fullFileName + "'  onerror=""javascript:errorimage(this, '" + extensionName + "')""  width='" + CStr(counter) + "' height='" + CStr(counter1) + "' onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" />").Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" + extension + """ onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" /></div>")
                            End If
                            Dim status As String
                            ' Maps the mode to a status label before localisation. For example,
                            ' "nodevices" becomes "No Devices Found", and "cancelled sent" falls
                            ' to Case Else and becomes "Cancelled".
                            Select Case fileMode
                                Case "timeout"
                                    status = "Timeout"
                                Case "nodevices"
                                    status = "No Devices Found"
                                Case "failed"
                                    status = "Failed"
                                Case Else
                                    status = "Cancelled"
                            End Select
                            .Append("<div class='filename'>").Append(filenameonly)
                            .AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(status))
                            .Append("</div>")

                            .Append("<div class='retryfile' style='display:inline;'>")
                            ' The onclick attribute is single-quoted, so the RetryFile arguments
                            ' use doubled quotes to become JavaScript double-quoted strings.
                            ' RetryFile gets the chat key, standard-format time, hash and file
                            ' URI.
                            .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.RetryFile(""" + chatForm.Key + """,""" + ToStandardDateString(createdTime) + """, """ & fileHash & """, """ & fullFileName & """) '>" + ChangeLanguageForText("Retry") + "</span>")
                            .Append("</div>")

                            .Append("</div>")
                        End With
                    Case "pending"
                        ' After the mode normalisation above, this key is present whenever
                        ' fileMode is still "pending". If the entry is gone, Exit Function returns
                        ' Nothing, and the Finally block still clears the builder.
                        If OM.File.Util.FileForms.ContainsKey(fileHash) Then
                            Dim tmpFile As OM.File.FileTransfer = OM.File.Util.FileForms(fileHash)
                            Dim fw As New FileWorker(chatForm, tmpFile, "", True, #1/1/1900#)
                            ' Embedded cancel icon for the in-progress card.
                            Dim cancelEmbedString As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel, "cancel.gif")
                            With str

                                .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                                If isimage Then
                                    ' The thumbnail id "s_" plus the hash makes this image
                                    ' addressable by transfer hash.
                                    .Append("<div class='small_file' style='display:inline;'><img id='s_" + fileHash + "' src='" + fullFileName + "'  onerror=""javascript:errorimage(this, '" + extensionName + "')""  width='" + CStr(counter) + "' height='" + CStr(counter1) + "' onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" />").Append("</div>")


                                Else
                                    .Append("<div class='file_format'><img src=""" + extension + """ onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" /></div>")
                                End If
                                Dim width As String = String.Empty
                                If isimage OrElse isAudiofile Then
                                    ' The w attribute carries the block width, with a floor of
                                    ' 170. A name measuring 120 gives 170, and one measuring 240
                                    ' gives 240.
                                    width = String.Format(" w='{0}' ", IIf(ts.Width > 170, ts.Width, 170))
                                End If
                                .AppendFormat("<div class='single_inline_block' {0}>", width)
                                .Append("<div class='filename'>").Append(filenameonly).Append("</div>").Append(vbCrLf)
                                .Append("<div class='status'>" + ChangeLanguageForText("Sending...") + "</div><br />").Append(vbCrLf)
                                .Append("<div class='sending'>")
                                .Append("<div class='meter-container'>").Append(vbCrLf)
                                ' The meter element id is "meter-ex_" plus the hash, tying the
                                ' progress bar to this transfer, which starts at 0%.
                                .Append("<div class='meter-wrap' id='meter-ex_" + fileHash + "' >").Append(vbCrLf)
                                .Append("<div class='meter-value'>").Append(vbCrLf)
                                .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("<div class='cancel_file' >").Append(vbCrLf)
                                ' Clicking cancel first runs the page's cancelsendingfile for this
                                ' hash and then asks the host to cancel the send.
                                .Append("<img src=""" & cancelEmbedString & """  onclick=""javascript:cancelsendingfile('" + fileHash + "');window.external.CancelSendingFile('" & fileHash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("</div>")
                                .Append("</div>") '//Ending single inline div
                                .Append("</div>").Append(vbCrLf)
                            End With
                        Else
                            Exit Function
                        End If
                    ' A sent card in the "file received" mode uses the same layout as the
                    ' receiver's completed card further down.
                    Case "file received"
                        With str
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isimage Then
                                .Append("<div class='small_file' style='display:inline;'><img src='" + fullFileName + "'  onerror=""javascript:errorimage(this, '" + extensionName + "')""  width='" + CStr(counter) + "' height='" + CStr(counter1) + "' onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" />").Append("</div>")
                            ElseIf isAudiofile Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(fullFileName))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" + extension + """ onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" /></div>")
                            End If
                            Dim width As String = String.Empty
                            If isimage OrElse isAudiofile Then
                                ' The width goes into an inline style with the same 170 minimum as
                                ' the pending card. Only image and audio cards also get the
                                ' r_file_block_size class.
                                width = String.Format(" style='width:{0}px;' ", IIf(ts.Width > 170, ts.Width, 170))
                            End If
                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isimage OrElse isAudiofile, "r_file_block_size", ""), width)
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isimage OrElse isAudiofile, "display:none;", "")).Append(filenameonly).Append("</div><br />")
                            ' An existing local file gets Open, Open Folder and Move actions, each
                            ' passing the file URI to the host. A missing file gets a Download
                            ' link without the SAVE_FILE_ON_SERVER check used on the "file sent"
                            ' card.
                            If isfileExist Then

                                .AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isimage OrElse isAudiofile, "", "display:block;")).Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.OpenReceivedFile(""" + fullFileName + """)'>" + ChangeLanguageForText("Open") + "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>.</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.ShowInFolder(""" + fullFileName + """)'>" + ChangeLanguageForText("Open Folder") + "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>.</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.MoveReceivedFile(""" + fullFileName + """)'>" + ChangeLanguageForText("Move") + "</span>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                            Else
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" + chatForm.Key + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" + messageID + "','" + fileID + "') "">" + ChangeLanguageForText("Download") + "</span>").Append(vbCrLf)
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbCrLf)
                            End If
                            .Append("</div>") '//Ending single inline div
                            .Append("</div>")
                        End With
                End Select
            Else
                Select Case fileMode
                    ' Unsuccessful receives have no "nodevices" case; that mode matches no Case
                    ' here and yields an empty string.
                    Case "cancelled received", "timeout", "failed"
                        With str
                            Dim status As String
                            ' Same label mapping as for sends. "cancelled received" falls to Case
                            ' Else and becomes "Cancelled".
                            Select Case fileMode
                                Case "timeout"
                                    status = "Timeout"
                                Case "failed"
                                    status = "Failed"
                                Case Else
                                    status = "Cancelled"
                            End Select
                            .AppendFormat("<div id='{0}' class='file_container' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime))
                            ' The type icon has no click handler here and no thumbnail is drawn,
                            ' since the transfer did not complete.
                            .Append("<div class='file_format'><img src=""" + extension + """ /></div>")
                            .Append("<div class='filename'>").Append(filenameonly)
                            .AppendFormat("<div class='status'>{0}</div>", ChangeLanguageForText(status))
                            .Append("</div>")
                            .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>")
                            ' A failed receive always offers Download, with the same
                            ' eight-argument call as the other Download links.
                            .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" + chatForm.Key + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" + messageID + "','" + fileID + "') "">" + ChangeLanguageForText("Download") + "</span>")
                            .Append("</div>").Append(vbCrLf)
                            .Append("</div>")
                        End With
                    Case "pending"
                        ' As with sends, the pending card is built only while FileForms still
                        ' holds the hash; otherwise the function returns Nothing.
                        If OM.File.Util.FileForms.ContainsKey(fileHash) Then
                            Dim tmpFile As OM.File.FileTransfer = OM.File.Util.FileForms(fileHash)
                            Dim fw As New FileWorker(chatForm, tmpFile, "", True, #1/1/1900#)
                            With str
                                Dim cancelEmbedString As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel, "cancel.gif")
                                .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                                ' Both the type icon and an empty thumbnail tag with id "s_" plus
                                ' the hash are emitted. The thumbnail has no src yet.
                                .Append("<div class='file_format'><img src=""" + extension + """ onclick='window.external.OpenReceivedFile(""" + fullFileName + """)' /></div>")
                                .Append("<div class='small_file'><img id='s_" + fileHash + "' onerror=""javascript:errorimage(this, '" + extensionName + "')"" onclick='window.external.OpenReceivedFile(""" + fullFileName + """)' />").Append("</div>")
                                ' Only image transfers get r_file_block_size on the progress
                                ' block; audio does not, unlike the completed cards.
                                .AppendFormat("<div class='single_inline_block {0}'>", IIf(isimage, "r_file_block_size", ""))
                                .Append("<div class='filename'>").Append(filenameonly + "</div>").Append(vbCrLf)
                                .Append("<div class='status'>Receiving...</div><br />").Append(vbCrLf)
                                .Append("<div class='receiving'>")
                                .Append("<div class='meter-container'>").Append(vbCrLf)
                                .Append("<div class='meter-wrap' id='meter-ex_" + fileHash + "'>").Append(vbCrLf)
                                .Append("<div class='meter-value'>").Append(vbCrLf)
                                .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("<div class='cancel_file'>").Append(vbCrLf)
                                ' Clicking cancel first runs the page's cancelreceivingfile for
                                ' this hash and then asks the host to cancel the receive.
                                .Append("<img src=""" & cancelEmbedString & """ onclick=""javascript:cancelreceivingfile('" + fileHash + "');window.external.CancelReceivingFile('" & fileHash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)

                                .Append("</div>")
                                .Append("</div>") '//Ending single inline div
                                ' The "received", "openfile" and "cancelled" blocks are written
                                ' hidden with display:none next to the progress block, so the card
                                ' already holds every end state for this transfer.
                                .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                                .Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)
                                .Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.OpenReceivedFile(""" + fullFileName + """)'>" + ChangeLanguageForText("Open") + "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.ShowInFolder(""" + fullFileName + """)'>" + ChangeLanguageForText("Open Folder") + "</span>")
                                .Append("<span class='fsep'>.</span>")
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.MoveReceivedFile(""" + fullFileName + """)'>" + ChangeLanguageForText("Move") + "</span>")
                                .Append("</div>")
                                .Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                                .Append("<div class='rc_status'>" + ChangeLanguageForText("Cancelled") + "</div>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                                .Append("</div>")
                                .Append("</div>").Append(vbCrLf)
                            End With
                        Else
                            Exit Function
                        End If
                    ' The completed-receive card matches the sender's "file received" card:
                    ' thumbnail, audio player or icon, then the Open, Open Folder and Move actions
                    ' or a Download link depending on isfileExist.
                    Case "file received"
                        With str
                            .AppendFormat("<div id='{0}' class='file_container' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1} {2}>", fileHash, GetUnArg(fromName), GetTmArg(createdTime)).Append(vbCrLf)
                            If isimage Then
                                .Append("<div class='small_file' style='display:inline;'><img src='" + fullFileName + "'  onerror=""javascript:errorimage(this, '" + extensionName + "')""  width='" + CStr(counter) + "' height='" + CStr(counter1) + "' onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" />").Append("</div>")
                            ElseIf isAudiofile Then
                                .Append("<div class='audio_file' style='display:inline;'>").Append(HtmlHelper.GetAudioHTML(fullFileName))
                                .Append("</div>")
                            Else
                                .Append("<div class='file_format'><img src=""" + extension + """ onclick=""window.external.OpenReceivedFile('" + fullFileName + "')"" /></div>")
                            End If
                            Dim width As String = String.Empty
                            If isimage OrElse isAudiofile Then
                                width = String.Format(" style='width:{0}px;' ", IIf(ts.Width > 170, ts.Width, 170))
                            End If
                            ' For image and audio cards the block gets r_file_block_size and a
                            ' width of at least 170 pixels, and the file name is hidden.
                            .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isimage OrElse isAudiofile, "r_file_block_size", ""), width)
                            .AppendFormat("<div class='filename' style='{0}'>", IIf(isimage OrElse isAudiofile, "display:none;", "")).Append(filenameonly).Append("</div><br />")
                            If isfileExist Then

                                .AppendFormat("<div class='openfile' style='white-space: nowrap;overflow: visible;{0}'>", IIf(isimage OrElse isAudiofile, "", "display:block;")).Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.OpenReceivedFile(""" + fullFileName + """)'>" + ChangeLanguageForText("Open") + "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>.</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.ShowInFolder(""" + fullFileName + """)'>" + ChangeLanguageForText("Open Folder") + "</span>").Append(vbCrLf)
                                .Append("<span class='fsep'>.</span>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.MoveReceivedFile(""" + fullFileName + """)'>" + ChangeLanguageForText("Move") + "</span>").Append(vbCrLf)
                                .Append("</div>").Append(vbCrLf)
                            Else
                                ' A missing local file on a received card always offers Download,
                                ' with no server-setting check.
                                .AppendFormat("<div class='openfile' style='display:inline;width:auto;'>").Append(vbCrLf)
                                .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" + chatForm.Key + "','" + ToStandardDateString(createdTime) + "', '" + fileHash + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fileName)) + "', '" + WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fromName)) + "','','" + messageID + "','" + fileID + "') "">" + ChangeLanguageForText("Download") + "</span>")
                                .Append("<div class='status'></div>")
                                .Append("</div>").Append(vbCrLf)
                            End If
                            .Append("</div>") '//Ending single inline div
                            .Append("</div>")
                        End With
                End Select
            End If
            ' ToString runs before the Finally block, so clearing the builder afterwards does not
            ' affect the returned string.
            Return str.ToString()
        Catch ex As Exception
            ' Any exception while building the card is logged and the function returns Nothing.
            OM.Common.Func.LogData(ex)
        Finally
            str.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, so no appended-file markup is produced by this design.
    ''' </summary>
    Public Function AppendFile(sentDate As Date, hash As String, readImg As String, fileHTML As String) As String Implements IChatDesign.AppendFile
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing; group messages in this design go through GetHistoryChat.
    ''' </summary>
    Public Function GetGroupchatIncomingMessage(chatForm As ChatMaster, messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String Implements IChatDesign.GetGroupchatIncomingMessage
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing; group messages in this design go through GetHistoryChat.
    ''' </summary>
    Public Function GetGroupchatOutgoingMessage(chatForm As ChatMaster, messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "") As String Implements IChatDesign.GetGroupchatOutgoingMessage
        Return Nothing
    End Function

    ''' <summary>
    ''' Renders one history entry, prefixed with a date header when the day changes, and records
    ''' this entry on chatForm so the next call can decide about headers and names. Returns "" for
    ''' an edited entry with an empty message, and Nothing if an exception is caught.
    ''' </summary>
    Public Function GetHistoryChat(chatForm As ChatMaster, sameUser As Boolean, chattime As Date, userID As Long, type As String, toName As String, fromName As String, Optional msg As String = "", Optional msgID As String = "", Optional filestr As String = "", Optional isUnread As Boolean = False, Optional isEdit As Boolean? = False, Optional isApiNotify As Boolean? = False, Optional apiColor As String = "", Optional apiTitle As String = "", Optional isDelivered As Boolean? = False, Optional isServerDelivered As Boolean? = False, Optional isVoicecall As Boolean? = False, Optional isGroupChatSubject As Boolean = False, Optional fileName As String = "", Optional isRightSideNotify As Boolean = False, Optional msgformat As String = "", Optional replyMessageID As String = "", Optional fileAttachedPath As String = "") As String Implements IChatDesign.GetHistoryChat
        Dim chatstring As String = String.Empty
        Dim tmpstr As String = String.Empty, isTaken As Boolean, tmpNameColor As String = String.Empty, readImage As String = String.Empty, jm As OM.Common.JsonMessage = Nothing
        Dim result As String, result1 As String = String.Empty, result2 As String = String.Empty
        Try
            ' jm starts as Nothing and is handed to GetReplyMessage. If it comes back set, its
            ' Message replaces msg. The reply markup normally goes before the message body, but a
            ' replyMessageID of "1" moves it into result2 so it is appended after the body.
            If Not String.IsNullOrEmpty(replyMessageID) Then
                result1 = HtmlHelper.GetReplyMessage(jm, msg, userID, chatForm.Key, replyMessageID, chatForm.Gcolor, "", chatForm, Nothing, type, fileAttachedPath, msgID)
                If replyMessageID = "1" Then
                    result2 = result1
                    result1 = String.Empty
                End If
                If jm IsNot Nothing Then
                    msg = jm.Message
                End If
            End If

            ' The nullable flags are forced to False when they have no value, so the If tests
            ' below always see a defined value.
            If Not isDelivered.HasValue Then
                isDelivered = False
            End If

            If Not isServerDelivered.HasValue Then
                isServerDelivered = False
            End If

            ' The bullet defaults to "read". Unread sent entries become delivered,
            ' server-delivered or non-delivered, checked in that order. Unread received entries
            ' become "unread".
            readImage = HtmlHelper.GetBulletImage(, "read")

            If isUnread Then
                If type.Equals("S") Then
                    If isDelivered Then
                        readImage = HtmlHelper.GetBulletImage(, "delivered")
                    ElseIf isServerDelivered Then
                        readImage = HtmlHelper.GetBulletImage(, "server-delivered")
                    Else
                        readImage = HtmlHelper.GetBulletImage(, "non-delivered")
                    End If
                Else
                    readImage = HtmlHelper.GetBulletImage(, "unread")
                End If
            End If

            If Not isEdit.HasValue Then
                isEdit = False
            End If

            If apiColor Is Nothing Then
                apiColor = String.Empty
            End If

            ' Edits override the bullet. Unread sent edits have only delivered and non-delivered
            ' variants with no server-delivered case, and unread received edits use "o_edit". An
            ' edit with no text returns "" before any chatForm state changes.
            If isEdit Then
                If String.IsNullOrEmpty(msg) Then Return ""
                readImage = HtmlHelper.GetBulletImage(, "edit")

                If isUnread Then
                    If type.Equals("S") Then
                        If isDelivered Then
                            readImage = HtmlHelper.GetBulletImage(, "edit-delivered")
                        Else
                            readImage = HtmlHelper.GetBulletImage(, "edit-non-delivered")
                        End If
                    Else
                        readImage = HtmlHelper.GetBulletImage(, "o_edit")
                    End If
                End If
            End If

            ' ChatTime is stored in 12-hour form with AM/PM.
            chatForm.ChatTime = chattime.ToString("hh:mm tt")
            ' In group chats and rooms each new sender, unless marked sameUser, gets a colour from
            ' Gcolorarr indexed by the current count modulo 5. Senders cycle through five colours:
            ' the 1st to 5th get indexes 0 to 4, and the 8th, added at count 7, gets index 2. Both
            ' branches compute the same index, since count mod 5 equals count below 5.
            If chatForm.IsGroupChat OrElse chatForm.IsChatRoom Then
                If Not sameUser AndAlso Not chatForm.Gcolor.ContainsKey(fromName) Then
                    If chatForm.Gcolor.Count >= 5 Then
                        chatForm.Gcolor.Add(fromName, chatForm.Gcolorarr(chatForm.Gcolor.Count Mod 5)) 'Message color
                    Else
                        chatForm.Gcolor.Add(fromName, chatForm.Gcolorarr(chatForm.Gcolor.Count)) 'Message color
                    End If
                End If
            End If

            ' A PreviousDate in year 1900 means no earlier entry. When the previous entry fell on
            ' the same calendar day, the date header is skipped.
            If Not chatForm.PreviousDate.Year = 1900 Then
                If DateDiff(DateInterval.Day, chatForm.PreviousDate.Date, chattime.Date) = 0 Then
                    GoTo Line1
                End If
            End If
            ' Unless TodayLogClick is set, a day change forces sameUser to False so the name
            ' header repeats under the new date header.
            If Not chatForm.TodayLogClick Then
                sameUser = False
                If chattime.Date.Equals(Now.Date) Then
                    ' In a group chat the very first entry of today gets no "Today" header.
                    If chatForm.IsGroupChat Then
                        If chatForm.PreviousDate.Year = 1900 Then
                            GoTo Line1
                        End If
                    End If
                    ' Same header markup as GetDateHeaderBox, except for a space before each label
                    ' span. Yesterday here is measured from Date.Today rather than with DateDiff.
                    chatstring += "<div class=""dashedline""><div class=""todaydateheader""><div class=""todaydatebox""> <span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>"
                ElseIf chattime.Date.Equals(Date.Today.AddDays(-1).Date) Then
                    chatstring += "<div class=""dashedline""><div class=""dateheader""><div class=""yesterdaydatebox""> <span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>"
                Else
                    chatstring += "<div class=""dashedline""><div class='dateheader'><div class=""datebox""><span class=""datefont"">" + chattime.ToString("dd") + "<br></span><span class=""monthfont"">" + chattime.ToString("MMM") + "</span></div></div></div><div class='sep'></div>"
                End If
            End If


' Plain text runs through a fixed pipeline, each step taking the previous result: line-break
' handling with the chat's text style, ampersand replacement and link conversion (or ConvertUrl
' alone for API notifications), local-path links, and finally emoticon images. Prebuilt file
' markup in filestr and voice-call text skip the pipeline.
Line1:      If Not isVoicecall Then
                If String.IsNullOrEmpty(filestr) Then
                    result = StringHelper.ReplaceToPRE(msg, chatForm.ApplyTextStyle(msgformat, "10", isTaken), isTaken) 'change \r or \n to <pre/>
                    If Not isApiNotify Then
                        result = StringHelper.ReplaceAMP(result)
                        result = Pathing.ConvertUrlsToLinks(result) 'Convert strings into URL
                    Else
                        result = Pathing.ConvertUrl(result)
                    End If
                    result = Pathing.ConvertLocalPath(result) 'Convert local path into link
                    result = Emotions.ReplaceEmotionSymbolToImage(result)
                Else
                    result = filestr 'message
                End If
            Else
                result = msg
            End If

            ' Only the first matching kind is rendered, in this order: API notification,
            ' right-side notice, group subject, voice call, normal message. The API element id is
            ' "c_" plus msgID, and fromName is cleared so PreviousName is stored empty.
            If isApiNotify Then
                If String.IsNullOrEmpty(apiTitle) Then
                    apiTitle = fromName
                End If
                chatstring += ApiNotification.GetNotificationMessage(apiTitle, chattime, result, apiColor, String.Format("c_{0}", msgID), True, "")
                fromName = String.Empty
            ElseIf isRightSideNotify Then
                ' Right-side notices use the raw msg rather than the processed result.
                chatstring += "<div class='sep'></div><div class=""msg_leftgc"" >" & msg & "</div><div class='sep'></div>"
            ElseIf isGroupChatSubject Then 'Display on topright of groupchats only
                ' The subject assignment replaces chatstring instead of appending, so any date
                ' header built above is dropped. The subject text gets newline-to-<br> and URL
                ' conversion.
                chatstring = String.Format("<div id='subject'>{0}</div>", result)
                chatstring = StringHelper.ReplaceNewlineToBR(chatstring)
                chatstring = Pathing.ConvertUrl(chatstring)
                ' When an image with fileName exists under TEMP_PATH, it becomes the chat photo,
                ' and in DEFAULTVIEW the main window's tab title and image are refreshed to match.
                Dim tmpath As String = IO.Path.Combine(TEMP_PATH, fileName)
                If IO.File.Exists(tmpath) Then
                    chatForm.lblPhoto.Image = ImageFromFile(tmpath)
                    If DEFAULTVIEW Then
                        frmMain.TabCon.ChangeTabTitleAndImage(chatForm.Key, chatForm.Text, chatForm.lblPhoto.Image)
                    End If
                End If
            ElseIf isVoicecall Then
                ' Voice-call rows use the culture's short time format rather than the hh:mm tt
                ' form used for names.
                chatstring += "<div class=""msg_alertstatus_main""><div class='radius_box'>" + HtmlHelper.GetCallImage(result) + "<span class=""msg_alertstatus"">" + result + "</span></div><div id=""newmsg""  class=""msg_time"">" + chattime.ToShortTimeString + "</div></div>"
            Else
                ' Consecutive entries from the same sender skip the name header, and the bubble
                ' body is reply-before, message, reply-after.
                If Not sameUser Then
                    chatstring += GetNameHtml(fromName, chattime)
                End If
                chatstring += GetMessageHTML(fromName, result1 + result + result2)
            End If

            ' LastMessage receives the processed text even for notifications. A voice call resets
            ' the previous-entry data through ClearPrevData; anything else records its sender and
            ' time for the next call's header and date checks.
            chatForm.LastMessage = result
            If isVoicecall Then
                chatForm.ClearPrevData()
            Else
                chatForm.PreviousName = fromName
                chatForm.PreviousDate = chattime
            End If
            Return chatstring
        Catch ex As Exception
            ' Failures are logged and the function returns Nothing. The Finally assignments do not
            ' change an already returned value.
            OM.Common.Func.LogData(ex)
        Finally
            chatstring = String.Empty
            tmpstr = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Only sameUser, displayName, receivedDate and content affect the output; content is inserted
    ''' as ready HTML. The markup is identical to GetOutgoingMessage, because bubble side and class
    ''' come from the display name, not the direction.
    ''' </summary>
    Public Function GetIncomingMessage(messageID As String, sameUser As Boolean, displayName As String, receivedDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "") As String Implements IChatDesign.GetIncomingMessage
        Dim chatstring As String = String.Empty
        If Not sameUser Then
            chatstring += GetNameHtml(displayName, receivedDate)
        End If

        chatstring += GetMessageHTML(displayName, content)
        Return chatstring
    End Function

    ''' <summary>
    ''' Same output as GetIncomingMessage. Own messages are recognised by display name, not by this
    ''' method being called.
    ''' </summary>
    Public Function GetOutgoingMessage(messageID As String, sameUser As Boolean, displayName As String, sentDate As Date, bulletClass As String, bulletStyle As String, readImg As String, textStyle As String, content As String, Optional replyMessage As String = "", Optional forwardMessage As String = "", Optional sealMsg As String = "") As String Implements IChatDesign.GetOutgoingMessage
        Dim chatstring As String = String.Empty
        If Not sameUser Then
            chatstring += GetNameHtml(displayName, sentDate)
        End If

        chatstring += GetMessageHTML(displayName, content)
        Return chatstring
    End Function

    ''' <summary>
    ''' Returns Nothing, so no recipient name header is produced by this design.
    ''' </summary>
    Public Function GetToUserDisplaynameHTML(displayName As String, dt As Date) As String Implements IChatDesign.GetToUserDisplaynameHTML
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing; voice-call rows are built inside GetHistoryChat.
    ''' </summary>
    Public Function GetVoiceMessage(content As String, receivedDate As Date) As String Implements IChatDesign.GetVoiceMessage
        Return Nothing
    End Function

    ''' <summary>
    ''' Own messages get a right-aligned header with the time before the name; others get the name
    ''' first. The name is HTML-encoded here, unlike message content.
    ''' </summary>
    Private Function GetNameHtml(displayName As String, dt As Date) As String
        If displayName = ExClient.Client().Displayname Then
            Return "<div Class='message-data align-right'><span Class='message-data-time'>" & ToTimeFormat(dt) & "</span> &nbsp; <span Class='message-data-name'>" & WebUtility.HtmlEncode(displayName) & "</span> <i class='fa fa-circle Me'></i></div>"
        Else
            Return "<div Class='message-data'><span Class='message-data-name'>" & WebUtility.HtmlEncode(displayName) & "</span> <i class='fa fa-circle Me'></i> &nbsp; <span Class='message-data-time'>" & ToTimeFormat(dt) & "</span></div>"
        End If
    End Function

    ''' <summary>
    ''' The bubble class follows the same display-name test as GetMessageCSS, so the two must stay
    ''' in sync. content is wrapped without encoding.
    ''' </summary>
    Private Function GetMessageHTML(displayName As String, content As String) As String
        Dim cls As String
        If displayName = ExClient.Client().Displayname Then
            cls = "my-message"
        Else
            cls = "other-message"
        End If

        Return "<div Class='message " + cls + "'>" & content & "</div>"
    End Function

    ''' <summary>
    ''' A 12-hour clock with a culture-specific designator, so 14:05 renders as "02:05" followed by
    ''' that designator.
    ''' </summary>
    Private Function ToTimeFormat(dt As Date) As String
        Return dt.ToString("hh:mm tt")
    End Function

    ''' <summary>
    ''' Returns the same class names that GetMessageHTML puts on bubbles, for callers that style or
    ''' locate messages themselves.
    ''' </summary>
    Public Function GetMessageCSS(displayName As String) As String Implements IChatDesign.GetMessageCSS
        If displayName = ExClient.Client().Displayname Then
            Return "my-message"
        Else
            Return "other-message"
        End If
    End Function


End Class
