' Builds the HTML fragments that the chat's embedded web browser shows, and calls the page's
' JavaScript for status text, suggestions, loading indicators and history paging. Message bodies
' go through GetMessageHTML, which formats replies on the bot side and turns bullet lines into
' clickable samples before ICHAT_DESIGN lays them out. Source badges, "More" and "View" links and
' the empty-chat About card are built as strings and added with AppendHtml. Values placed inside
' inline onclick handlers pass through ToJsStringContent first. Drive file results arrive on a
' worker thread and are moved to the UI thread with BeginInvoke before the document is touched,
' and scrolling to the top of the chat container loads the previous batch of messages.
Imports Newtonsoft.Json
Imports OM.Plugin
Imports System.Text

Partial Public Class OboChat
    Inherits OM.Plugin.Details

#Region "Private Method"
    ''' <summary>
    ''' Set status message
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Private Function SetStatusMessage(message As String)
        ' Passes the text to the page's updatestatusmessage script function. A script or document
        ' failure is logged and swallowed, so the caller is never interrupted.
        Try
            webChat.Document.InvokeScript("updatestatusmessage", New String() {message})
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function


    ''' <summary>Writes a value as the body of a quoted JavaScript string literal that may sit inside an HTML attribute.</summary>
    ''' <param name="value">The value.</param>
    ''' <remarks></remarks>
    Private Shared Function ToJsStringContent(value As String) As String
        ' Null or empty input gives an empty string, so the caller's surrounding quotes produce ''
        ' in the script.
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim sb As New StringBuilder(value.Length)
        For Each c As Char In value
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse
               c = " "c OrElse c = "."c OrElse c = "-"c OrElse c = "_"c OrElse c = ":"c OrElse c = "/"c Then
                sb.Append(c)
            Else
                ' AscW gives the UTF-16 code unit, and "x4" pads it to four lowercase hex digits.
                ' A character outside the BMP is written as two escapes, one per surrogate, and
                ' JavaScript joins them back into one character.
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>Invoke thread to get list of files from drive API returns Json Array</summary>
    ''' <param name="files">The files.</param>
    ''' <remarks></remarks>
    Private Sub OnThreadLoadDriveFiles(files As String)
        Try
            ' BeginInvoke throws if the form's handle does not exist yet, so results that arrive
            ' before the form is created are dropped.
            If Me.Created = False Then Return
            ' The WebBrowser document may only be used on the UI thread. BeginInvoke queues the
            ' call there and returns at once, so the worker thread does not wait for rendering.
            Me.BeginInvoke(CType(Sub() OnLoadDriveFiles(files), MethodInvoker))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Call java-script function to diplay match files as suggestion</summary>
    ''' <param name="files">The files.</param>
    ''' <remarks></remarks>
    Private Sub OnLoadDriveFiles(files As String)
        Try

            ' Expects JSON that maps onto DriveFilesResponse. If the JSON is malformed or the file
            ' list is missing, control goes to the catch block and no suggestions are shown.
            Dim result = JsonConvert.DeserializeObject(Of DriveFilesResponse)(files)
            Dim iconString As String
            For Each item As DriveFile In result.DriveFiles
                ' A name with no dot counts as a folder and gets the embedded folder icon. Any
                ' dot, as in report.pdf, picks the icon from the extension.
                If Not item.Name.Contains(".") Then
                    iconString = HtmlHelper.EmbedImageToSourcePath(My.Resources.folder_26, "folder_26.png")
                    iconString = String.Format("<img class='folder' src='{0}' />", iconString)
                Else
                    iconString = HtmlHelper.GetExtensionImgString(item.Name)
                    iconString = String.Format("<img src='{0}' />", iconString)
                End If
                ' The icon markup is stored on each item, so the serialized JSON carries
                ' ready-made img tags to the page.
                item.IconHtml = iconString
            Next
            Dim resJson As String = JsonConvert.SerializeObject(result)
            ' The whole response, icons included, goes to addSuggestionList as a single JSON
            ' string argument.
            webChat.Document.InvokeScript("addSuggestionList", New String() {resJson})
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Public Method"

    Private Function GetMessageHTML(message As String, Optional isMyHtml As Boolean = True, Optional chatName As String = "",
                                    Optional css As String = "", Optional isTemp As Boolean = False, Optional dataMsg As OboDataMessageMaster = Nothing, Optional messageID As String = "",
                                    Optional messageDate As DateTime = #1/1/1900#)
        Try
            ' isMyMessage is True only when isMyHtml and isTemp are both False, that is, for final
            ' messages shown on the bot side. Only those get markdown formatting and sample links.
            Dim isMyMessage = isMyHtml = False AndAlso isTemp = False
            If isMyMessage Then
                ' Markdown formatting runs first, and sample linking then works on the HTML that
                ' formatting produced.
                message = Common.Func.FormatMarkdown(message)
            End If

            If isMyMessage Then
                message = LinkSampleLines(message)
            End If

            ' An empty chatName falls back to the form's _chatName.
            chatName = If(chatName = "", _chatName, chatName)
            ' Layout is handed to ICHAT_DESIGN, which receives this form and the computed
            ' isMyMessage flag along with the caller's values.
            Return ICHAT_DESIGN.GetMessageHTML(Me, message, isMyHtml, chatName, css, isTemp, dataMsg, messageID, messageDate, isMyMessage)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps each line that starts with a bullet in a span whose click calls the page's usesample
    ''' function. This happens only for an Obo provider. On any error the input is returned
    ''' unchanged.
    ''' </summary>
    Private Function LinkSampleLines(html As String) As String
        Try
            If String.IsNullOrEmpty(html) Then
                Return html
            End If

            ' The input is returned untouched unless a chat provider exists and its IsObo is True.
            If _chatProvider Is Nothing OrElse _chatProvider.IsObo = False Then
                Return html
            End If

            Dim samplepattern As String = "•"
            ' Check whether there is sample pattern or not
            If Not html.Contains(samplepattern) Then
                Return html
            End If
            ' Lines are split only on the exact text "<br/>", so "<br>" and "<br />" are not split
            ' points. StringSplitOptions.None keeps empty entries, so rejoining restores every
            ' original break.
            Dim lines = html.Split(New String() {"<br/>"}, StringSplitOptions.None)
            Dim str As New Text.StringBuilder
            For i = 0 To lines.Length - 1
                ' Putting the separator back before every line after the first rebuilds the same
                ' number of breaks. For example, "a<br/>• b" splits into two lines and gets one
                ' separator back.
                If i > 0 Then
                    str.Append("<br/>")
                End If
                Dim line = lines(i)
                ' Leading whitespace is ignored when checking for the bullet, but the line is
                ' wrapped with its whitespace and bullet kept.
                If line.TrimStart.StartsWith(samplepattern) Then
                    str.AppendFormat("<span class='sample-link' onclick='usesample(this)'>{0}</span>", line)
                Else
                    str.Append(line)
                End If
            Next
            Return str.ToString
        Catch ex As Exception
            Common.Func.LogData(ex)
            Return html
        End Try
    End Function


    ''' <summary>
    ''' On the user's side the time comes first and then the current user's display name, aligned
    ''' right. Otherwise the fixed name Obo comes first and then the time.
    ''' </summary>
    Private Function GetNameHtml(isMyChat As Boolean, dt As DateTime) As String
        If isMyChat Then
            Return "<div class='message-data align-right'> &nbsp; <span class='message-data-time'>" &
                Common.Modcommon.ToFullDateTimeFormat(dt) &
                "</span> &nbsp; <span class='message-data-name'>" & User.UserServices.GetCurrentUserDisplayName() & "</span> </div>"
        Else
            Return "<div class='message-data'><span class='message-data-name'>Obo</span> &nbsp; <span class='message-data-time'>" & Common.Modcommon.ToFullDateTimeFormat(dt) & "</span></div>"
        End If

    End Function

    ''' <summary>
    ''' Match-log rendering is handed to ICHAT_DESIGN with this form. Exceptions are logged.
    ''' </summary>
    Private Function GetMatchLogHTML(matchLogs As OboMatchLogDetails, Optional chatName As String = "", Optional css As String = "", Optional messageID As String = "", Optional messageDate As DateTime = #1/1/1900#)
        Try
            Return ICHAT_DESIGN.GetMatchLogHTML(Me, matchLogs, chatName, css, messageID, messageDate)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Places the current local time and a line break inside a pre block ahead of the message, then
    ''' adds a sep divider after the message block.
    ''' </summary>
    Private Function GetDebugMessage(message As String)
        Try
            Dim str As New StringBuilder
            str.Append("<div class='message'>")
            str.Append("<pre>")
            str.Append(Now()).Append("<br />")
            str.Append(message)
            str.Append("</pre>")
            str.Append("</div>")
            str.Append("<div class='sep'></div>")
            Return str.ToString
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Sub ShowEmptyChatAbout()
        Try
            If IsWebBrowserDisposed() Then Return
            ' When a provider exists, its IsObo picks the Obo card. Without a provider,
            ' Func.IsOboChat on the form's Key decides. In every other case the assistant card is
            ' used.
            Dim html = If(If(_chatProvider IsNot Nothing, _chatProvider.IsObo, Func.IsOboChat(MyBase.Key)), GetOboAboutHtml(), GetAIAssistantAboutHtml())
            ' An empty result, for example after a builder logged an exception, means nothing is
            ' appended.
            If String.IsNullOrEmpty(html) Then Return

            AppendHtml(html, False)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function GetOboAboutHtml() As String
        Try
            ' Embeds the Obo icon from resources through APP_TEMP_PATH, limited by inline style to
            ' 48 pixels in each direction.
            Dim imgHtml = Common.HtmlHelper.EmbedImageToHtmlImage(APP_TEMP_PATH, My.Resources.obo_36, "obo_36.png", "Obo", "about-icon", "style='max-width:48px; max-height:48px;'", True)
            Dim title As String = "Obo"
            ' Each visible text passes through ChangeLanguageForText so the card follows the UI
            ' language. GetAboutHtml HTML-encodes these texts later.
            Dim desc As String = ChangeLanguageForText("I'm the PrivoRio bot. Ask me in plain language and I'll help you get things done across your workspace.")

            Dim heading As String = ChangeLanguageForText("Here are a few things you can ask me:")
            Dim items As New List(Of String) From {
                ChangeLanguageForText("Manage your reminders, tasks, meetings and leave"),
                ChangeLanguageForText("Show your calendar"),
                ChangeLanguageForText("Search your chat logs and Drive files")
            }

            ' The doubled quotes are VB escapes, so the example phrases show in literal double
            ' quotes.
            Dim footer As String = ChangeLanguageForText("For example, say ""show my meetings"", ""remind me in 10 minutes about the meeting with John"" or ""create a reminder for bill payment today at 6 PM"".")
            Return GetAboutHtml(imgHtml, title, desc, heading, items, footer)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetAIAssistantAboutHtml() As String
        Try
            Dim imgHtml As String = String.Empty
            ' The tab's icon is embedded only when TabImage is set. Otherwise imgHtml stays empty
            ' and GetAboutHtml leaves out the image block.
            If TabImage IsNot Nothing Then
                imgHtml = Common.HtmlHelper.EmbedImageToHtmlImage(APP_TEMP_PATH, MyBase.TabImage, MyBase.TabImageName, _chatName, "about-icon", "style='max-width:48px; max-height:48px;'", True)
            End If
            ' The title falls back to "Assistant" when the chat has no name.
            Dim title As String = If(String.IsNullOrEmpty(_chatName), "Assistant", _chatName)
            Dim desc As String = ChangeLanguageForText("This is your Assistant. Type a message below to start the conversation.")
            Dim footer As String = ChangeLanguageForText("Use the settings icon to change the provider, model or system prompt.")
            ' Passing Nothing for heading and items leaves out the whole list section.
            Return GetAboutHtml(imgHtml, title, desc, Nothing, Nothing, footer)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>Basic empty chat About template. The caller supplies the image, title,
    ''' description, an optional heading plus bullet items, and an optional footer.</summary>
    ''' <param name="imgHtml">The img HTML.</param>
    Private Function GetAboutHtml(imgHtml As String, title As String, desc As String, Optional heading As String = Nothing,
                                  Optional items As List(Of String) = Nothing, Optional footer As String = Nothing) As String
        Try
            Dim str As New StringBuilder
            With str
                .Append("<div class='chat-about' style='text-align:center; max-width:460px; margin:32px auto; padding:24px 20px;'>")
                ' Image markup is added as given because it is already HTML. Every text argument
                ' below is HTML-encoded.
                If Not String.IsNullOrEmpty(imgHtml) Then
                    .AppendFormat("<div style='margin-bottom:14px;'>{0}</div>", imgHtml)
                End If
                .AppendFormat("<div style='font-size:18px; font-weight:bold; margin-bottom:10px;'>{0}</div>", Common.Func.HttpHtmlEncode(title))
                .AppendFormat("<div style='font-size:13px; line-height:1.5;'>{0}</div>", Common.Func.HttpHtmlEncode(desc))

                ' The heading appears only when at least one item exists. A heading with no items
                ' is dropped.
                If items IsNot Nothing AndAlso items.Count > 0 Then
                    If Not String.IsNullOrEmpty(heading) Then
                        .AppendFormat("<div style='font-size:13px; font-weight:bold; margin:18px 0 8px;'>{0}</div>", Common.Func.HttpHtmlEncode(heading))
                    End If
                    .Append("<ul style='display:inline-block; text-align:left; margin:0; padding-left:20px; font-size:13px; line-height:1.7;'>")
                    For Each item In items
                        .AppendFormat("<li>{0}</li>", Common.Func.HttpHtmlEncode(item))
                    Next
                    .Append("</ul>")
                End If

                If Not String.IsNullOrEmpty(footer) Then
                    .AppendFormat("<div style='font-size:12px; line-height:1.5; margin-top:16px; opacity:0.8;'>{0}</div>", Common.Func.HttpHtmlEncode(footer))
                End If

                .Append("</div>")
            End With
            Return str.ToString
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a localized "More" link whose click calls the page's moresearch function with the
    ''' clicked element.
    ''' </summary>
    Public Function GetMoreHtml() As String
        Try
            Dim str As New StringBuilder
            With str
                .Append(String.Format("<div class='link more' onclick='moresearch(this);'>{0}</div>", ChangeLanguageForText("More")))
            End With
            Return str.ToString
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Public Function GetViewHtml(Optional messageID As String = "", Optional messageDate As String = "") As String
        Try
            Dim str As New StringBuilder
            With str
                ' The id and date sit inside single quotes in a double-quoted onclick attribute,
                ' so both are escaped. With the defaults the call becomes viewmessage(this, '',
                ' '').
                .Append(String.Format("<div class='link view' onclick=""viewmessage(this, '{0}', '{1}');"">{2}</div>", ToJsStringContent(messageID), ToJsStringContent(messageDate), ChangeLanguageForText("View")))
            End With
            Return str.ToString
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Renders one source badge from the message's own fields. An s value not matched below leaves
    ''' the image src empty.
    ''' </summary>
    Public Function GetOldSourceHtml(dataMsg As OboDataMessageMaster) As String
        Try
            Dim str As New System.Text.StringBuilder
            Dim classList As String = " margin-left-0"
            Dim onclick As String = String.Empty
            Dim imgTitle As String = String.Empty
            Dim embedImagePath As String = String.Empty
            ' The dark icon set is used only when compact view and dark theme are both on.
            ' Otherwise the light set is used.
            If PLUGIN_HOST.GetCompactChatView AndAlso Common.Template.IS_DARK_THEME Then
                Select Case dataMsg.s
                    Case "drive"
                        embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("drive_g2", "drive_g3.png")
                        imgTitle = dataMsg.f
                    Case "log"
                        embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("chat_log_dark", "chat_log_dark.png")
                    Case "model"
                        embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("ai_dark", "ai_dark.png")
                End Select
            Else
                Select Case dataMsg.s
                    Case "drive"
                        embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("drive_g", "drive_g.png")
                        imgTitle = dataMsg.f
                    Case "log"
                        embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("chat_log", "chat_log.png")
                    Case "model"
                        embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("ai", "ai.png")

                End Select
            End If
            ' A drive source with o set opens the file. Otherwise a message id in i opens the
            ' message view. With neither, onclick stays empty and the cursor class is not added.
            If dataMsg.s = "drive" AndAlso Not String.IsNullOrEmpty(dataMsg.o) Then
                onclick = String.Format("window.external.OpenDriveFile('{0}')", ToJsStringContent(dataMsg.o))
                classList += " cursor"
            ElseIf Not String.IsNullOrEmpty(dataMsg.i) Then
                onclick = String.Format("window.external.ViewMessage('{0}', '{1}')", ToJsStringContent(dataMsg.i), ToJsStringContent(Convert.ToString(dataMsg.d)))
                classList += " cursor"
            End If

            ' s and the title are HTML-encoded for the title attribute and label. The path and
            ' onclick text go in as already built.
            str.Append(String.Format("<div class='source{0}' onclick=""{1}""><img src='{2}' title='{3}: {4}' />&nbsp;{5}</div>", classList, onclick, embedImagePath, ChangeLanguageForText("Source"), Common.Func.HttpHtmlEncode(dataMsg.s), Common.Func.HttpHtmlEncode(imgTitle)))
            Return str.ToString
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Renders one badge for each entry in x and returns an empty string when x is Nothing. Unlike
    ''' the single-source version, it also handles note and file sources.
    ''' </summary>
    Public Function GetSourceHtml(dataMsg As OboDataMessageMaster) As String
        Try
            If dataMsg.x Is Nothing Then
                Return String.Empty
            End If
            Dim str As New Text.StringBuilder
            Dim classList As String
            Dim iconClassList As String
            Dim onclick As String = String.Empty
            Dim imgTitle As String = String.Empty
            Dim embedImagePath As String = String.Empty
            Dim i As Int16 = 0
            For Each item In dataMsg.x
                ' Each per-item value is reset so nothing carries over from the previous badge.
                classList = String.Empty
                iconClassList = String.Empty
                onclick = String.Empty
                imgTitle = String.Empty
                embedImagePath = String.Empty
                ' Only the first badge gets the margin-left-0 class.
                If i = 0 Then
                    classList = " margin-left-0"
                End If
                If PLUGIN_HOST.GetCompactChatView AndAlso Common.Template.IS_DARK_THEME Then
                    Select Case item.s
                        Case "drive"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("drive_g2", "drive_g3.png")
                            imgTitle = item.f
                        Case "log"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("chat_log_dark", "chat_log_dark.png")
                        Case "model"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("ai_dark", "ai_dark.png")
                        Case "note"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("notes_g", "notes_g.png")
                            imgTitle = item.t
                            ' Only note icons get the note class on their img tag.
                            iconClassList = "note"
                        Case "file"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("file_dark", "file_dark.png")
                            imgTitle = item.f
                    End Select
                Else
                    Select Case item.s
                        Case "drive"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("drive_g", "drive_g.png")
                            imgTitle = item.f
                        Case "log"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("chat_log", "chat_log.png")
                        Case "model"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("ai", "ai.png")
                        Case "note"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("notes_g", "notes_g.png")
                            imgTitle = item.t
                            iconClassList = "note"
                        Case "file"
                            embedImagePath = PLUGIN_HOST.GetEmbedImageToSourcePath("file", "file.png")
                            imgTitle = item.f
                    End Select
                End If

                ' A file source with o set opens through OpenDriveFile, the same way as a drive
                ' source.
                If (item.s = "drive" OrElse item.s = "file") AndAlso Not String.IsNullOrEmpty(item.o) Then
                    onclick = String.Format("window.external.OpenDriveFile('{0}')", ToJsStringContent(item.o))
                    classList += " cursor"
                ElseIf Not String.IsNullOrEmpty(item.i) Then
                    ' Notes open with OpenNote using i. Other sources with i open the message
                    ' view, with d passed through Convert.ToString, which gives an empty string
                    ' for Nothing.
                    If item.s = "note" Then
                        onclick = String.Format("window.external.OpenNote('{0}')", ToJsStringContent(item.i))
                    Else
                        onclick = String.Format("window.external.ViewMessage('{0}', '{1}')", ToJsStringContent(item.i), ToJsStringContent(Convert.ToString(item.d)))
                    End If
                    classList += " cursor"
                End If

                str.Append(String.Format("<div class='source{0}' onclick=""{1}""><img class='{2}' src='{3}' title='{4}: {5}' />&nbsp;{6}</div>", classList, onclick, iconClassList, embedImagePath, ChangeLanguageForText("Source"), Common.Func.HttpHtmlEncode(item.s), Common.Func.HttpHtmlEncode(imgTitle)))
                i += 1S
            Next

            Return str.ToString
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Sub AppendLoadHtml()
        Try
            ' Chooses the ripple loader image and its file name per theme through the paired
            ' resource and template lookups.
            Dim imgPath As String = HtmlHelper.EmbedImageToSourcePath(OM.Common.Modcommon.GetResourceImage("ripple_load_32", "ripple_load_d_32"), OM.Common.Modcommon.GetTemplateValue("ripple_load_32.gif", "ripple_load_d_32.gif"))
            Dim html As String = String.Format("<img src='{0}' /><span class='status'></span>", imgPath)
            ' The loader is added as a temporary bot-side message with the " loading" css class.
            ' Because isTemp is True, no markdown or sample linking is applied.
            AppendHtml(GetMessageHTML(html, False, "", " loading", True, Nothing), True, True)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the text in an OboDataMessageMaster with e set to True, so the layout code receives it
    ''' as an error message.
    ''' </summary>
    Private Function ShowMessageAsError(message As String)
        Try
            Dim msgHtml As New OboDataMessageMaster
            msgHtml.r = message
            msgHtml.e = True
            ' The page's loading indicator is hidden before the error message is appended.
            webChat.Document.InvokeScript("hideloading")
            AppendHtml(GetMessageHTML(msgHtml.r, False, "", "", False, msgHtml), , True)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary> Get screen working area and listen screen change event </summary>
    Private Sub SetMaxSize()
        Try
            ' Reads the screen working area and applies it as the maximum size only when it has
            ' changed.
            Dim size As Size = Common.Modcommon.SystemScreenWorkingAreaSize(Me) ' get working area
            If Me.MaximumSize <> size Then
                Me.MaximumSize = size

                ' The batch size is reset only on that change: 10 messages, or 20 when the area is
                ' taller than it is wide.
                _noOfMessage = 10 ' set noof msg
                If size.Height > size.Width Then ' width is smaller than height
                    _noOfMessage = 20 ' set noof msg
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


#Region "Smooth load next batch of messages"
    ''' <summary> Start previous messsage load </summary>
    Public Sub StartPreviousMessageLoad()
        Try
            ' Returns early for a disposed form or an initially empty chat, which has no earlier
            ' history to show.
            If Me.IsDisposed Then Return
            If _isInitialEmptyChat Then Return
            ''get the scroll top 
            If GetBodyScrollTop() = 0 AndAlso Not String.IsNullOrEmpty(webChat.Document.Body.InnerHtml) Then
                Dim elementId As String = String.Format("prevmsg_{0}", _historyFirstMessageID)
                If HasElementByQuery(elementId) Then
                    webChat.Document.InvokeScript("showprevmsgloaderonly", New String() {Key, elementId})
                Else
                    webChat.Document.InvokeScript("showloadimage", New String() {Key})
                End If

            End If
            ' WebChat_OnScroll is always called and checks the scroll position again itself.
            WebChat_OnScroll()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Chat on scroll to get the scroll position and load the previous page message
    ''' when scroll is on the top most position
    ''' </summary>
    ''' <remarks></remarks>
    Public Function WebChat_OnScroll(Optional isFromSearch As Boolean = False) As Boolean
        Try
            Dim xPos As Int16 = 1
            ' An initially empty chat has nothing to page back through, unless the request comes
            ' from search.
            If _isInitialEmptyChat AndAlso isFromSearch = False Then Return True
            ''get the scroll top 
            If (GetBodyScrollTop() = 0 AndAlso Not String.IsNullOrEmpty(webChat.Document.Body.InnerHtml)) OrElse isFromSearch Then
                ' Loads the batch before _historyFromDate and _historyFirstMessageID. When
                ' isFromSearch is True, the scroll-position check is skipped.
                LoadSmoothChatLogs(_historyFromDate, _historyFirstMessageID, False, isFromSearch, False)
            End If

            Return True
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetBodyScrollTop() As Long
        ' A missing container returns the default Rectangle, whose Top is 0, so it reads as being
        ' at the top.
        Return GetBodyScrollRectangle().Top
    End Function
    Private Function GetBodyScrollRectangle() As Rectangle
        Try
            If webChat.Document IsNot Nothing Then
                ' The container id comes from the form's Key, so each chat has its own cb_
                ' element.
                Dim htmlElemnt As HtmlElement = webChat.Document.GetElementById(String.Format("cb_{0}", Me.Key))
                If htmlElemnt IsNot Nothing Then
                    Return htmlElemnt.ScrollRectangle
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function
    Private Function GetBodyClientRectangle() As Rectangle
        Dim htmlElemnt As HtmlElement = webChat.Document.GetElementById(String.Format("cb_{0}", Me.Key))
        If htmlElemnt IsNot Nothing Then
            Return htmlElemnt.ClientRectangle
        End If
    End Function

    Private Function HasElementByQuery(elementID As String) As Boolean
        Try
            If webChat.IsDisposed Then Return False
            ' The script is expected to return "1" when the element is found. Nothing or any other
            ' value counts as not found.
            Dim result As String = CStr(webChat.Document.InvokeScript("haselementbyquery", New String() {elementID}))
            If result Is Nothing Then Return False
            Return result.Equals("1")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Sub ThreadInitialLoadSmoothChatLogs()
        Try
            ' The initial history load runs on a thread-pool thread, so the caller returns at once
            ' and LoadInitialSmoothChatLogs runs off the UI thread.
            System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                              LoadInitialSmoothChatLogs()
                                                          End Sub)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#End Region
End Class
