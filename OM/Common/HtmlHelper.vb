Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Common

    ''' <summary>
    ''' The HTML, CSS and JavaScript pieces the chat, view-log and plug-in pages are built from. Images are
    ''' written once into TEMP_PATH and referenced by their file URI.
    ''' </summary>
    Public Module HtmlHelper

        Private ReadOnly _imageExtensions As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp"}

#Region "Images"

        ''' <summary>Saves the image as TEMP_PATH\fileName (once) and returns its file URI; "" when it cannot.</summary>
        Public Function EmbedImageToSourcePath(img As Image, fileName As String) As String
            Try
                If img Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Return String.Empty
                Dim folder As String = If(String.IsNullOrEmpty(TEMP_PATH), Path.GetTempPath(), TEMP_PATH)
                Directory.CreateDirectory(folder)
                Dim filePath As String = Path.Combine(folder, fileName)
                If Not IO.File.Exists(filePath) Then
                    SyncLock GetType(HtmlHelper)
                        If Not IO.File.Exists(filePath) Then img.Save(filePath)
                    End SyncLock
                End If
                Return ConvertApostrophe(New Uri(filePath).AbsoluteUri)
            Catch ex As Exception
                LogData(fileName, ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>Saves the image as folder\fileName (once) and returns its file URI; "" when it cannot.</summary>
        Public Function EmbedImageToSourcePath(folder As String, img As Image, fileName As String) As String
            Try
                Dim filePath As String = Path.Combine(folder, fileName)
                If img IsNot Nothing AndAlso Not IO.File.Exists(filePath) Then
                    Directory.CreateDirectory(folder)
                    img.Save(filePath, Imaging.ImageFormat.Png)
                End If
                Return New Uri(filePath).AbsoluteUri
            Catch ex As Exception
                LogData(ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>Writes the image into folder under fileName (once, or again when overwrite) and returns an img tag pointing at it.</summary>
        Public Function EmbedImageToHtmlImage(folder As String, img As Image, fileName As String, title As String,
                                              cssClass As String, attributes As String, overwrite As Boolean) As String
            Try
                Dim filePath As String = Path.Combine(folder, fileName)
                If img IsNot Nothing AndAlso (overwrite OrElse Not IO.File.Exists(filePath)) Then
                    Directory.CreateDirectory(folder)
                    img.Save(filePath, Imaging.ImageFormat.Png)
                End If
                Return String.Format("<img src='{0}' title='{1}' alt='{1}' class='{2}' {3}/>",
                                     New Uri(filePath).AbsoluteUri, HttpHtmlEncode(title), cssClass, attributes)
            Catch ex As Exception
                LogData(ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>An img tag of a resource image saved into TEMP_PATH.</summary>
        Public Function EmbedImageToHtmlImage(img As Image, fileName As String, Optional title As String = "", Optional cssClass As String = "",
                                                     Optional attributes As String = "", Optional isDraggable As Boolean = False) As String
            Dim src As String = EmbedImageToSourcePath(img, fileName)
            Return String.Format("<img src='{0}' class='{1}' title='{2}' {3}{4}/>", src, cssClass, HttpHtmlEncode(title), attributes,
                                 If(isDraggable, "", " draggable='false' "))
        End Function

        ''' <summary>An img tag of a picture file (width and height when above 0).</summary>
        Public Function EmbedImageToHtmlImage(fileFullPath As String, Optional title As String = "", Optional cssClass As String = "",
                                                     Optional attributes As String = "", Optional width As Integer = 0, Optional height As Integer = 0) As String
            Dim src As String = fileFullPath
            Try
                If Not String.IsNullOrEmpty(fileFullPath) AndAlso Path.IsPathRooted(fileFullPath) Then src = ConvertApostrophe(New Uri(fileFullPath).AbsoluteUri)
            Catch ex As Exception
                LogData(fileFullPath, ex)
            End Try
            Return String.Format("<img src='{0}' class='{1}' title='{2}' {3}{4}{5}/>", src, cssClass, HttpHtmlEncode(title), attributes,
                                 If(width > 0, String.Format(" width='{0}'", width), ""), If(height > 0, String.Format(" height='{0}'", height), ""))
        End Function

        ''' <summary>The small bullet before a chat line; cssClass gives its delivery state.</summary>
        Public Function GetBulletImage(Optional title As String = "", Optional cssClass As String = "") As String
            Return String.Format("<img src='{0}' class='bullet {1}' title='{2}' draggable='false' />",
                                 EmbedImageToSourcePath(Modcommon.GetResourceImage("bullets"), "bullets.png"), cssClass, HttpHtmlEncode(title))
        End Function

        Public Function GetStarredImage(Optional cssClass As String = "") As String
            Return EmbedImageToSourcePath(Modcommon.GetResourceImage("starred", "starred_d"), Modcommon.GetTemplateValue("starred.png", "starred_d.png"))
        End Function

        Public Function GetSealImage() As String
            Return EmbedImageToSourcePath(Modcommon.GetResourceImage("seal"), "seal.png")
        End Function

        ''' <summary>The call icon of a call notice: the missed-call icon when the text tells of a missed call.</summary>
        Public Function GetCallImage(content As String) As String
            Dim missed As Boolean = Not String.IsNullOrEmpty(content) AndAlso content.IndexOf("miss", StringComparison.OrdinalIgnoreCase) >= 0
            Dim name As String = If(missed, "miss_call", "voice_call")
            Return String.Format("<img src='{0}' class='middle' draggable='false' />", EmbedImageToSourcePath(Modcommon.GetResourceImage(name), name & ".png"))
        End Function

        ''' <summary>The icon URI of a file by its extension (a picture shows itself).</summary>
        Public Function GetExtensionImgString(fileName As String) As String
            Dim ext As String = Path.GetExtension(If(fileName, "")).TrimStart("."c).ToLower()
            Dim icon As String
            Select Case ext
                Case "doc", "docx" : icon = "file_word"
                Case "xls", "xlsx", "csv" : icon = "file_excel"
                Case "ppt", "pptx" : icon = "file_ppt"
                Case "pdf" : icon = "file_pdf"
                Case "zip", "rar", "7z" : icon = "file_zip"
                Case "txt", "log" : icon = "file_txt"
                Case "mp3", "wav", "ogg", "m4a", "wma" : icon = "file_audio"
                Case "mp4", "avi", "mov", "wmv", "mkv" : icon = "file_video"
                Case Else : icon = "file_32"
            End Select
            Return EmbedImageToSourcePath(Modcommon.GetResourceImage(icon), icon & ".png")
        End Function

#End Region

#Region "Users and rooms"

        ''' <summary>The file URI of the user's photo: the profile photo when it exists, else the letter or default photo.</summary>
        Public Function GetUserImagePathOnly(user As User.UserInfo, Optional displayName As String = "", Optional isBig As Boolean = False, Optional isRound As Boolean = False) As String
            Try
                Dim photoKey As String = Nothing
                Dim lu As User.LUser = TryCast(user, User.LUser)
                If lu IsNot Nothing Then photoKey = lu.PhotoKey
                If Not String.IsNullOrEmpty(photoKey) Then
                    Dim photoPath As String = Path.Combine(If(isBig, PROFILE_BIG_PATH, PROFILE_PATH), photoKey)
                    If IO.File.Exists(photoPath) Then Return New Uri(photoPath).AbsoluteUri
                End If
                If user IsNot Nothing AndAlso String.IsNullOrEmpty(displayName) Then displayName = user.Name
                Return EmbedImageToSourcePath(GetLetterImage(displayName), "letter_" & GetLetters(displayName) & ".png")
            Catch ex As Exception
                LogData(ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>An img tag of the user's photo (see GetUserImagePathOnly).</summary>
        Public Function GetUserImage(user As User.UserInfo, Optional cssClass As String = "", Optional attributes As String = "", Optional displayName As String = "", Optional isRound As Boolean = True) As String
            Return String.Format("<img src='{0}' class='{1}{2}' {3}/>", GetUserImagePathOnly(user, displayName, False, isRound), cssClass, If(isRound, " round", ""), attributes)
        End Function

        ''' <summary>A round picture of the initials of a name, for users and groups without a photo.</summary>
        Friend Function GetLetterImage(name As String) As Image
            Dim size As Integer = Math.Max(PROFILE_SIZE, 16)
            Dim bmp As New Bitmap(size, size)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Dim c As Color = Template.USER_COLORS(Math.Abs(If(name, "").GetHashCode()) Mod Template.USER_COLORS.Length)
                Using b As New SolidBrush(c)
                    g.FillEllipse(b, 0, 0, size - 1, size - 1)
                End Using
                Using f As New Font("Segoe UI", size / 3.0F, FontStyle.Bold, GraphicsUnit.Pixel)
                    Dim sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    g.DrawString(GetLetters(name), f, Brushes.White, New RectangleF(0, 0, size, size), sf)
                End Using
            End Using
            Return bmp
        End Function

        Private Function GetLetters(name As String) As String
            Dim words As String() = If(name, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim letters As String = String.Concat(words.Take(2).Select(Function(w) Char.ToUpper(w(0))))
            letters = Regex.Replace(letters, "[^\p{L}\p{N}]", "")
            Return If(letters.Length = 0, "U", letters)
        End Function

        Public Function GetChatRoomImagePath(photoKey As String) As String
            If Not String.IsNullOrEmpty(photoKey) Then
                Dim photoPath As String = Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey)
                If IO.File.Exists(photoPath) Then Return New Uri(photoPath).AbsoluteUri
            End If
            Return EmbedImageToSourcePath(Modcommon.GetResourceImage("c_hash"), "c_hash.png")
        End Function

        Public Function GetChatRoomImage(photoPath As String, Optional cssClass As String = "", Optional attributes As String = "", Optional title As String = "") As String
            Return EmbedImageToHtmlImage(photoPath, title, cssClass, attributes, 20, 20)
        End Function

        ''' <summary>True when the source is a photo the viewer can open (a picture file on this machine).</summary>
        Public Function IsValidProfilePhoto(photo As String) As Boolean
            Try
                If String.IsNullOrEmpty(photo) Then Return False
                Dim localPath As String = ConvertFileUriToLocalPath(photo)
                Return IO.File.Exists(localPath) AndAlso (_imageExtensions.Contains(Path.GetExtension(localPath).ToLower()) OrElse Path.GetExtension(localPath) = "")
            Catch ex As Exception
                LogData(ex)
                Return False
            End Try
        End Function

        ''' <summary>Opens a profile photo with the program the system uses for pictures.</summary>
        Public Sub OpenUserProfile(profilePath As String)
            OpenFile(profilePath)
        End Sub

#End Region

#Region "Files"

        ''' <summary>Opens a file (or its folder, with the file selected, when openFolder) in the system's program.</summary>
        Public Sub OpenFile(Optional filePath As String = "", Optional openFolder As Boolean = False)
            Try
                Dim localPath As String = ConvertFileUriToLocalPath(filePath)
                If String.IsNullOrEmpty(localPath) OrElse Not IO.File.Exists(localPath) Then
                    MessageBox.Show(ChangeLanguageForText("File does not exist!"), PRODUCT_NAME)
                    Exit Sub
                End If
                If openFolder Then
                    Process.Start("explorer.exe", String.Format("/select,""{0}""", localPath))
                Else
                    Process.Start(New ProcessStartInfo(localPath) With {.UseShellExecute = True})
                End If
            Catch ex As Exception
                LogData(filePath, ex)
            End Try
        End Sub

        ''' <summary>Lets the user save a copy of a received file elsewhere (Save As).</summary>
        Public Sub MoveFile(filePath As String)
            Try
                Dim localPath As String = ConvertFileUriToLocalPath(filePath)
                If Not IO.File.Exists(localPath) Then
                    MessageBox.Show(ChangeLanguageForText("File does not exist!"), PRODUCT_NAME)
                    Exit Sub
                End If
                Using dlg As New SaveFileDialog With {.FileName = Path.GetFileName(localPath), .Filter = "All files (*.*)|*.*"}
                    If dlg.ShowDialog() = DialogResult.OK Then IO.File.Copy(localPath, dlg.FileName, True)
                End Using
            Catch ex As Exception
                LogData(filePath, ex)
            End Try
        End Sub

        ''' <summary>True when the element's HTML is a file line (a file block or an open-file link).</summary>
        Public Function IsSentFile(outerHtml As String) As Boolean
            If String.IsNullOrEmpty(outerHtml) Then Return False
            Return outerHtml.IndexOf("s_file_block", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   outerHtml.IndexOf("openreceivedfile", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   outerHtml.IndexOf("OpenOrDownloadFile", StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>An audio player for a received sound file.</summary>
        Public Function GetAudioHTML(filePath As String) As String
            Dim src As String = filePath
            Try
                If Path.IsPathRooted(filePath) Then src = New Uri(filePath).AbsoluteUri
            Catch ex As Exception
                LogData(filePath, ex)
            End Try
            Return String.Format("<audio controls preload='none'><source src=""{0}"">{1}</audio>", ConvertApostrophe(src), HttpHtmlEncode(Path.GetFileName(filePath)))
        End Function

        ''' <summary>The line of a file a plug-in posted (a URL whose name is Base64 "id-name"): the picture, or its icon and name.</summary>
        Public Function GetPluginFileHTML(url As String, Optional isLink As Boolean = True) As String
            Try
                If String.IsNullOrEmpty(url) Then Return String.Empty
                Dim parts As String() = url.Split("/"c)
                Dim fileName As String = Base64String(Path.GetFileNameWithoutExtension(parts(parts.Length - 1)))
                Dim dash As Integer = fileName.IndexOf("-"c)
                If dash >= 0 Then fileName = fileName.Substring(dash + 1)
                Dim fileUrl As String = If(url.StartsWith("//"), "http:" & url, url)
                Dim onclick As String = If(isLink, String.Format(" onclick='javascript:openinnewtab(""{0}"")'", HttpHtmlEncode(EscapeSingleQuotes(fileUrl))), "")
                If _imageExtensions.Contains(Path.GetExtension(fileName).ToLower()) Then
                    Return String.Format("<img class='plugin_file' src='{0}'{1} />", HttpHtmlEncode(fileUrl), onclick)
                End If
                Return String.Format("<img class='plugin_file' src='{0}'{1} /> {2}", GetExtensionImgString(fileName), onclick, HttpHtmlEncode(fileName))
            Catch ex As Exception
                LogData(url, ex)
                Return url
            End Try
        End Function

        ''' <summary>The quick actions under a received file: forward, star (unless starred) and open.</summary>
        Public Function GetQuickForwardHtml(fileHash As String, isStarred As Boolean, showOpenFile As Boolean, messageID As String) As String
            Dim sb As New StringBuilder()
            sb.AppendFormat("<div class='quick_forward' id='qf_{0}'>", fileHash)
            sb.AppendFormat("<span class='qf_item' title='{1}' onclick=""window.external.QuickForward('{2}','{0}')"">{1}</span>", messageID, ChangeLanguageForText("Forward"), fileHash)
            If Not isStarred Then
                sb.AppendFormat("<span class='qf_item' title='{1}' onclick=""window.external.StarMessage('{0}')"">{1}</span>", messageID, ChangeLanguageForText("Star"))
            End If
            If showOpenFile Then
                sb.AppendFormat("<span class='qf_item' title='{1}' onclick=""window.external.OpenReceivedFile('{0}')"">{1}</span>", fileHash, ChangeLanguageForText("Open"))
            End If
            sb.Append("</div>")
            Return sb.ToString()
        End Function

        ''' <summary>The name a drive file link shows: its file name without the drive folders.</summary>
        Public Function ConvertDriveFilePathToName(filePath As String, isLink As Boolean, isFolder As Boolean, versionKey As String, createdBy As String,
                                                         fileSize As Long, isShared As Boolean, role As String, fileID As String, createdName As String) As String
            If Not String.IsNullOrEmpty(createdName) Then Return createdName
            If String.IsNullOrEmpty(filePath) Then Return String.Empty
            Dim name As String = filePath.Replace("\", "/").TrimEnd("/"c)
            name = name.Substring(name.LastIndexOf("/"c) + 1)
            If Not isLink Then Return name
            Return String.Format("<a class='drive_link' href='#' onclick=""window.external.OpenDriveFile('{0}')"">{1}</a>", EscapeSingleQuotes(filePath), HttpHtmlEncode(name))
        End Function

        ''' <summary>The text of a drive-file line as a plain link (its href), for copying.</summary>
        Public Function GetAndConvertDriveFileToLink(innerHtml As String) As String
            If String.IsNullOrEmpty(innerHtml) Then Return String.Empty
            Dim m As Match = Regex.Match(innerHtml, "(?:href|data-src)\s*=\s*[""']([^""']+)[""']", RegexOptions.IgnoreCase)
            If m.Success Then Return HttpHtmlDecode(m.Groups(1).Value)
            Return HttpHtmlDecode(Regex.Replace(innerHtml, "<[^>]+>", ""))
        End Function

#End Region

#Region "Replies"

        ''' <summary>The class an important message (reply code "6") gets.</summary>
        Public Function GetImportantCss(replyMessageID As String) As String
            Return If(replyMessageID = "6", " important-message", "")
        End Function

        ''' <summary>Puts the important-message mark in front of an important message's text (reply code "6").</summary>
        Public Function InjectImportantIcon(content As String, Optional replyMessageID As String = "6") As String
            If replyMessageID <> "6" Then Return content
            Return String.Format("<span class='important-icon' title='{0}'>!</span>{1}", ChangeLanguageForText("Important"), content)
        End Function

        ''' <summary>The first quoted message of a reply's JSON body; Nothing when the body is not such JSON.</summary>
        Public Function GetJsonReplyMessageDetails(message As String) As JsonMessageDetails
            Try
                Dim jm As JsonMessage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JsonMessage)(message)
                If jm Is Nothing OrElse jm.UsersMessages Is Nothing OrElse jm.UsersMessages.Count = 0 Then Return Nothing
                Return jm.UsersMessages(0)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The text of a message that is a reply: the new text of its JSON body (with the quoted text after it when
        ''' withQuoted), or the body itself when it is not JSON.
        ''' </summary>
        Public Function GetChildReplyMessage(message As String, replyMessageID As String, Optional isHtml As Boolean = False,
                                                    Optional withQuoted As Boolean = False, Optional plainText As Boolean = False) As String
            Try
                If String.IsNullOrEmpty(replyMessageID) Then Return message
                Dim jm As JsonMessage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JsonMessage)(message)
                If jm Is Nothing Then Return message
                Dim text As String = jm.Message
                If withQuoted AndAlso jm.UsersMessages IsNot Nothing AndAlso jm.UsersMessages.Count > 0 Then
                    text &= " " & jm.UsersMessages(0).Message
                End If
                If plainText Then text = HttpHtmlDecode(Regex.Replace(If(text, ""), "<[^>]+>", ""))
                Return text
            Catch ex As Exception
                Return message
            End Try
        End Function

        ''' <summary>
        ''' The quoted block(s) shown above a reply, from the message's JSON body (jMessage receives the parsed body).
        ''' Group chats colour each name from hashColor; clicking a quote scrolls to the quoted message.
        ''' </summary>
        Public Function GetReplyMessage(xArg As Object, ByRef jMessage As JsonMessage, msg As String, userId As Long, groupChatKey As String, replyId As String,
                                               Optional hashColor As Hashtable = Nothing, Optional bgColor As String = "", Optional chatForm As Object = Nothing,
                                               Optional viewLogForm As Object = Nothing, Optional type As String = "", Optional fileAttachedPath As String = "",
                                               Optional messageID As String = "", Optional isForward As Boolean = False, Optional isEdit As Boolean = False,
                                               Optional remoteServerID As Long = 0, Optional fromName As String = "", Optional toName As String = "",
                                               Optional votedUsers As String = "", Optional isCentralLog As Boolean = False) As String
            Try
                jMessage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JsonMessage)(msg)
            Catch ex As Exception
                jMessage = Nothing
            End Try
            If jMessage Is Nothing OrElse jMessage.UsersMessages Is Nothing Then Return String.Empty
            Dim isGroupChat As Boolean = userId = 0
            Dim sb As New StringBuilder()
            For Each um As JsonMessageDetails In jMessage.UsersMessages
                Dim color As String = String.Empty
                If isGroupChat AndAlso hashColor IsNot Nothing AndAlso Not String.IsNullOrEmpty(um.Displayname) AndAlso hashColor.ContainsKey(um.Displayname) Then
                    Dim c As Object = hashColor(um.Displayname)
                    color = If(TypeOf c Is Color, FromColor(CType(c, Color)), CStr(c))
                End If
                Dim quoted As String = If(um.Message, "")
                If CBitToBoolean(um.IsFile) AndAlso Not String.IsNullOrEmpty(fileAttachedPath) Then quoted = Path.GetFileName(fileAttachedPath)
                If Not um.IsHtml Then quoted = HttpHtmlEncode(quoted).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
                sb.AppendFormat("<div id='r_{0}' class='reply'{1} onclick='javascript:scrolltoelement(""c_{2}"")'>", messageID,
                                If(String.IsNullOrEmpty(bgColor), "", String.Format(" style='background-color:{0}'", bgColor)), If(um.FileHash, replyId))
                sb.AppendFormat("<div class='reply_container'><span class='reply_name'{0}>{1}</span><span class='msg_time'>{2}</span><br />",
                                If(String.IsNullOrEmpty(color), "", String.Format(" style='color:{0}'", color)), HttpHtmlEncode(um.Displayname), HttpHtmlEncode(um.Date))
                sb.AppendFormat("<div class='reply_message'>{0}</div></div></div><div class='sep'></div>", quoted)
            Next
            Return sb.ToString()
        End Function

#End Region

#Region "Page pieces"

        ''' <summary>
        ''' An earlier-messages link of the log page: its text runs clickCall; the loader image (class load) and the text
        ''' (class info) are what the page's showprevmsgloader and hideprevmsgloader switch.
        ''' </summary>
        Public Function GetLoadMoreHtml(id As String, clickCall As String, text As String) As String
            Dim src As String = EmbedImageToSourcePath(Modcommon.GetResourceImage("load_20", "load_20_2"), Modcommon.GetTemplateValue("load_20.gif", "load_20_2.gif"))
            Return String.Format("<div id='{0}' class='load-more previous_message'><img class='load' src='{1}' style='display:none' /><span class='info' onclick='{2}'>{3}</span></div>",
                                 id, src, clickCall, HttpHtmlEncode(text))
        End Function

        Public Function GetEmptyStateHtml(title As String, detail As String, Optional narrow As Boolean = False) As String
            Return String.Format("<div class='empty-state{0}'><div class='empty-state-title'>{1}</div><div class='empty-state-detail'>{2}</div></div>",
                                 If(narrow, " narrow", ""), HttpHtmlEncode(title), detail)
        End Function

        Public Function GetApiMessageIconHtml(title As String) As String
            Return String.Format("<span class='api-icon' title='{0}'>&#9881;</span>", HttpHtmlEncode(title))
        End Function

        ''' <summary>The pinned-message strip at the top of a chat (filled by the page's script).</summary>
        Public Function GetPinMessageHtml(chatKey As String) As String
            Return String.Format("<div id='pin_{0}' class='pin-message' style='display:none'><span class='pin-icon'>&#128204;</span><span class='pin-text'></span></div>", chatKey)
        End Function

        ''' <summary>The first pre element inside the element (the text of a chat line).</summary>
        Public Function GetFirstPreTag(element As HtmlElement) As HtmlElement
            If element Is Nothing Then Return Nothing
            If String.Equals(element.TagName, "PRE", StringComparison.OrdinalIgnoreCase) Then Return element
            Dim pres As HtmlElementCollection = element.GetElementsByTagName("pre")
            If pres IsNot Nothing AndAlso pres.Count > 0 Then Return pres(0)
            Return Nothing
        End Function

#End Region

#Region "Styles and scripts"

        Private Function Css(light As String, dark As String) As String
            Return If(Template.IS_DARK_THEME, dark, light)
        End Function

        Private Function Hex(c As Color) As String
            Return FromColor(c)
        End Function

        ''' <summary>The body, link and text styles of a log page in the current theme.</summary>
        Public Function GetStyles() As String
            Return String.Format("body{{margin:0;padding:6px;font-family:'Segoe UI',Arial,sans-serif;font-size:13px;color:{0};background:{1};}}" &
                                 "a{{color:{2};}}pre{{white-space:pre-wrap;word-wrap:break-word;margin:0;font-family:inherit;}}.sep{{clear:both;}}" &
                                 ".middle{{vertical-align:middle;}}.bullet{{vertical-align:middle;margin-right:4px;}}",
                                 Hex(Template.FORE_COLOR), Hex(Template.BACKGROUND_COLOR), Hex(Template.LINK_FORE_COLOR)) &
                   GetReplyCSS()
        End Function

        Private Function GetReplyCSS() As String
            Return String.Format(".reply{{border-left:3px solid {0};background:{1};padding:4px 8px;margin:2px 0;cursor:pointer;border-radius:3px;}}" &
                                 ".reply_name{{font-weight:bold;margin-right:6px;}}.msg_time{{color:{2};font-size:11px;}}.reply_message{{white-space:pre-wrap;}}" &
                                 ".important-message{{border-left:3px solid {3};}}.important-icon{{color:{3};font-weight:bold;margin-right:4px;}}",
                                 Hex(Template.REPLY_LEFT_COLOR), Hex(Template.REPLY_BG_COLOR), Hex(Template.DATE_HEADER_COLOR), Hex(Template.ALERT_COLOR))
        End Function

        Public Function GetJavascript() As String
            Return "
var highlights = [], highlightindex = -1, highlighttext = '', prevhighlightslength = 0;
function unhighlight() {
  var spans = document.getElementsByClassName('search-highlight');
  while (spans.length > 0) {
    var par = spans[0].parentNode;
    par.replaceChild(document.createTextNode(spans[0].textContent), spans[0]);
    par.normalize();
  }
  highlights = [];
  highlightindex = -1;
  highlighttext = '';
}
function highlighttextnodes(node, text) {
  if (node.nodeType == 3) {
    var pos = node.nodeValue.toLowerCase().indexOf(text);
    if (pos == -1 || !text) return;
    var match = node.splitText(pos);
    match.splitText(text.length);
    var span = document.createElement('span');
    span.className = 'search-highlight';
    span.style.backgroundColor = '#FFFF00';
    span.appendChild(match.cloneNode(true));
    match.parentNode.replaceChild(span, match);
    highlights.push(span);
    highlighttextnodes(span.nextSibling, text);
  } else if (node.nodeType == 1 && !/^(script|style)$/i.test(node.tagName)) {
    for (var i = 0; i < node.childNodes.length; i++) {
      if (node.childNodes[i].className != 'search-highlight') highlighttextnodes(node.childNodes[i], text);
    }
  }
}
function findit(text, forward, key, gallery, id) {
  var root = document.getElementById(id ? id : (gallery == 'True' ? 'gallery_' : 'cb_') + key) || document.body;
  var index = (text == highlighttext) ? highlightindex : -1;
  unhighlight();
  highlighttextnodes(root, String(text).toLowerCase());
  if (prevhighlightslength > 0 && index > -1) index += highlights.length - prevhighlightslength;
  prevhighlightslength = 0;
  highlighttext = text;
  if (highlights.length == 0) return -1;
  if (forward == 1) {
    index = (index + 1) % highlights.length;
  } else {
    index = (index < 1 ? highlights.length : index) - 1;
  }
  highlights[index].style.backgroundColor = '#FF9632';
  highlights[index].scrollIntoView();
  highlightindex = index;
  return index;
}
function setprevhighlightslength() {
  prevhighlightslength = highlights.length;
}
function resetprevhighlightslength() {
  prevhighlightslength = 0;
}
function setelementclassname(id, classname) {
  var ele = document.getElementById(id);
  classname = classname.replace(/^\s+|\s+$/g, '');
  if (ele && (' ' + ele.className + ' ').indexOf(' ' + classname + ' ') == -1) ele.className += ' ' + classname;
}
function appendbodyclassname(oldclass, newclass) {
  var names = (' ' + document.body.className + ' ');
  var olds = oldclass.split(/\s+/);
  for (var i = 0; i < olds.length; i++) {
    if (olds[i]) names = names.replace(' ' + olds[i] + ' ', ' ');
  }
  document.body.className = (names + ' ' + newclass).replace(/\s+/g, ' ').replace(/^\s+|\s+$/g, '');
}
function selectelement(id) {
  var ele = document.getElementById(id) || document.getElementById('c_' + id);
  if (ele && ele.className.indexOf('select-message') == -1) ele.className += ' select-message';
}
function unselectelement(id) {
  var ele = document.getElementById(id) || document.getElementById('c_' + id);
  if (ele) ele.className = ele.className.replace(/\s*select-message/g, '');
}
function showstarredmessage(mid, html) {
  var ele = document.getElementById('c_' + mid);
  if (ele && !document.getElementById('sr_' + mid)) ele.insertAdjacentHTML('afterend', html);
}
function hidestarredmessage(mid) {
  var star = document.getElementById('sr_' + mid);
  if (star) star.parentNode.removeChild(star);
}
function getlastseenusers(key, mid, dt) {
  window.external.GetLastseenUsers(mid, key, dt);
}
function showlastseenusers(key, mid, html) {
  var pop = document.getElementById('au_seen-users-list');
  var bullet = document.getElementById('b_' + mid) || document.getElementById('c_' + mid);
  if (!pop || !bullet) return;
  pop.getElementsByClassName('ack-list')[0].innerHTML = html;
  bullet.parentNode.appendChild(pop);
  pop.style.display = 'block';
}
function hideseenusers() {
  var pop = document.getElementById('au_seen-users-list');
  if (pop) pop.style.display = 'none';
}
function messageidof(ele) {
  while (ele && !(ele.id && ele.id.indexOf('c_') == 0)) ele = ele.parentNode;
  return ele ? ele.id.substring(2) : '';
}
function chatkeyof(ele) {
  while (ele && !(ele.id && ele.id.indexOf('cb_') == 0)) ele = ele.parentNode;
  return ele ? ele.id.substring(3) : '';
}
function togglereactbar(that) {
  var bar = that.parentNode.parentNode.getElementsByClassName('react-bar-wrap')[0];
  if (bar) bar.style.display = (bar.style.display == 'none') ? 'block' : 'none';
}
function autoshowreactemoji(key, mid) {
  var ele = document.getElementById('c_' + mid);
  if (!ele) return;
  var bar = ele.getElementsByClassName('react-bar-wrap')[0];
  if (!bar) {
    bar = document.getElementById('au_react-emoji');
    if (bar) ele.appendChild(bar);
  }
  if (bar) bar.style.display = 'block';
}
function qfwdclick(that) {
  window.external.QuickForward('', messageidof(that));
}
function deletereactmessage(that) {
  var re = that;
  while (re && !(re.id && re.id.indexOf('re_') == 0)) re = re.parentNode;
  if (!re) return;
  var mid = re.id.substring(3);
  var ele = document.getElementById('c_' + mid);
  window.external.SendReactMessage(chatkeyof(re), mid, '', ele ? ele.getAttribute('tm') : '', ele ? ele.getAttribute('otr') : '');
}
function selecttooltoptab(that, emoji) {
  var tabs = that.parentNode.getElementsByTagName('li');
  for (var i = 0; i < tabs.length; i++) tabs[i].className = '';
  that.className = 'selected';
  var lists = that.parentNode.parentNode.getElementsByTagName('ul');
  for (var j = 0; j < lists.length; j++) {
    if (lists[j].className.indexOf('tooltip-list') == 0) lists[j].style.display = (lists[j].className == 'tooltip-list tab' + emoji) ? 'block' : 'none';
  }
}
" & GetCommonJs() &
                   "function openinnewtab(url){window.open(url);}" &
                   "function scrollbottom(){window.scrollTo(0,document.body.scrollHeight);}" &
                   "function filepart(hash,c){var f=$id(hash);return f?f.getElementsByClassName(c)[0]:null;}" &
                   "function showfilepart(hash,c,d){var e=filepart(hash,c);if(e){e.style.display=d;}}" &
                   "function setfilestatus(hash,text,cls){var e=filepart(hash,'status');if(e){e.innerHTML=window.external.ChangeLanguage(text);if(cls!==undefined){e.className='status'+cls;}}}" &
                   "function fileprogress(hash,p){var m=$id('meter-ex_'+hash);if(!m){return;}var v=m.getElementsByClassName('meter-value')[0],t=m.getElementsByClassName('meter-text')[0];if(v){v.style.width=p+'%';}if(t){t.innerHTML=p+'%';}}" &
                   "function filestatus(hash,status){setfilestatus(hash,status);}" &
                   "function updatefilesize(hash,size){var e=filepart(hash,'filesize');if(e){e.innerHTML=size;e.style.display='inline';}}" &
                   "function acceptfile(hash){showfilepart(hash,'accept','none');}" &
                   "function sentfile(hash,savehash){showfilepart(hash,'sending','none');showfilepart(hash,'retryfile','none');var e=filepart(hash,'status');if(e){e.innerHTML='';}}" &
                   "function cancelsendingfile(hash){showfilepart(hash,'sending','none');setfilestatus(hash,'Cancelled');showfilepart(hash,'retryfile','inline');}" &
                   "function timeoutsendingfile(hash,msg,retry,cls){showfilepart(hash,'sending','none');setfilestatus(hash,msg,(retry==2?' status-alert':'')+cls);if(retry==1){showfilepart(hash,'retryfile','inline');}}" &
                   "function clickretry(el,key,dt,hash,url){el.parentNode.style.display='none';window.external.RetryFile(key,dt,hash,url);}" &
                   "function showdownloadfile(hash){var d=filepart(hash,'downloadfile');if(!d){return;}var p=d.previousElementSibling;if(!p||p.className!='fsep'){d.insertAdjacentHTML('beforebegin','<span class=""fsep"">.</span>');}d.style.display='inline';}" &
                   "function cancelreceivingfile(hash){showfilepart(hash,'receiving','none');showfilepart(hash,'cancelled','inline');showdownloadfile(hash);}" &
                   "function timeoutreceivingfile(hash,msg,download){showfilepart(hash,'receiving','none');setfilestatus(hash,msg);if(download==1){showdownloadfile(hash);}}" &
                   "function filereceived(hash,savehash){showfilepart(hash,'receiving','none');showfilepart(hash,'cancelled','none');showfilepart(hash,'downloadfile','none');if(filepart(hash,'openfile')){showfilepart(hash,'openfile','inline');}else{showfilepart(hash,'received','inline');}}" &
                   "function showsmallimage(hash,path,w,h,mine,x,y,savehash,css){var i=$id('s_'+hash);if(!i){return;}i.src=path;i.width=w;i.height=h;i.parentNode.className+=css;showfilepart(hash,'file_format','none');var o=filepart(hash,'openfile');if(o&&mine==0){o.style.position='absolute';o.style.left=x+'px';o.style.top=y+'px';}}" &
                   "function showaudiofile(hash,html){var a=filepart(hash,'audio_file');if(a){a.innerHTML=html;}showfilepart(hash,'file_format','none');}" &
                   "function receivershowaudiofile(hash,html){showaudiofile(hash,html);}" &
                   "function openordownloadfile(hash,url,key,dt,savehash,name,from,session,mid,fid,parent){window.external.OpenOrDownloadFile(url,key,dt,savehash,name,from,session,mid,fid,parent,'');}" &
                   "function openreceivedfile(hash,path){window.external.OpenReceivedFile(path);}" &
                   "function updatedownloadfilestatus(hash,msg){var f=$id(hash);if(!f){return;}var l=f.getElementsByClassName('status');if(l.length>0){l[l.length-1].innerHTML=msg;}}" &
                   "function appenddrivefileprogress(id,html){var e=$id(id);if(e){e.insertAdjacentHTML('beforeend',html);}}" &
                   "function hidedrivefile(mid,hash,evt){if(evt){evt.stopPropagation();}var c=$id('c_'+mid);var d=c?c.getElementsByClassName('drive_file')[0]:null;if(d){d.parentNode.removeChild(d);}}" &
                   "var chatscrolldisabled=false;function disable_scroll(){chatscrolldisabled=true;}function instantenablescroll(){chatscrolldisabled=false;}" &
                   "function closest(e,c,stop){while(e&&e.className!==undefined){if(e.className.indexOf(c)>-1){return e;}if(e.className.indexOf(stop)>-1){return null;}e=e.parentElement;}return null;}" &
                   "function msieversion(){var u=navigator.userAgent,i=u.indexOf('MSIE ');return i>-1?parseInt(u.substring(i+5)):0;}" &
                   "function checkreplyarrowimg(){var p=document.getElementsByClassName('chat-pane active')[0];if(p){window.external.OnReplyMessageArrow(p.id.substring(5));}}" &
                   "function hideackusers(mid){var p=$id('au_'+mid);if(p){p.style.display='none';}}" &
                   "function collapsereactbar(e){var b=e.getElementsByClassName('react-bar-wrap')[0];if(b){b.style.display='none';}}" &
                   "function updatereactmessage(mid,html){var e=$id('re_'+mid);if(e){e.innerHTML=html||'';e.style.display=html?'':'none';}}" &
                   "function showreacttooltip(e){var t=e.getElementsByClassName('tooltip')[0];if(t){t.style.display='block';}}" &
                   "function hidereacttooltip(e){var t=e.getElementsByClassName('tooltip')[0];if(t){t.style.display='none';}}" &
                   "function autoselecttooltoptab(mid,emoji){var r=$id('re_'+mid),l=r?r.getElementsByClassName('tooltip-tabs')[0]:null;if(!l){return;}l=l.getElementsByTagName('li');for(var i=0;i<l.length;i++){if(l[i].getAttribute('uc')==emoji){selecttooltoptab(l[i],emoji);}}}" &
                   "function showjustnotify(text){var n=$id('just-notify');if(!n){return;}n.innerHTML=text;n.style.display='block';setTimeout(function(){n.style.display='none';},3000);}" &
                   "function errorimage(e,icon){e.onerror=null;e.src='" & GetTempFolderUri() & "'+icon;}" &
                   "function showfileblock(e,c,d){var b=e.getElementsByClassName(c)[0];if(b){b.style.display=d;}}" &
                   "function showfilename(e){showfileblock(e,'s_file_block_size','block');}function hidefilename(e){showfileblock(e,'s_file_block_size','none');}" &
                   "function showopenfolder(e){showfileblock(e,'r_file_block_size','block');}function hideopenfolder(e){showfileblock(e,'r_file_block_size','none');}" &
                   "function removeseal(e,mid){var s=hasClass(e,'msg_body')?e:e.parentNode,b=s.nextElementSibling;s.parentNode.removeChild(s);if(b){b.style.display='';}}" &
                   "function ellipsizeelement(e){var w=e.innerHTML.split('<br>');while(e.scrollHeight>e.offsetHeight&&w.length>1){w.pop();e.innerHTML=w.join('<br>')+'...';}}" &
                   "function ellipsizetext(c){var l=document.getElementsByClassName(c);for(var i=0;i<l.length;i++){ellipsizeelement(l[i]);}}" &
                   "function ellipsizetextlastelement(c){var l=document.getElementsByClassName(c);if(l.length>0){ellipsizeelement(l[l.length-1]);}}"
        End Function

        ''' <summary>The file URI of TEMP_PATH with its closing slash: the file icons (ImageHandler.GetExtensionImgString) are there.</summary>
        Private Function GetTempFolderUri() As String
            Try
                Dim uri As String = New Uri(Path.Combine(If(String.IsNullOrEmpty(TEMP_PATH), Path.GetTempPath(), TEMP_PATH), "x")).AbsoluteUri
                Return ConvertApostrophe(uri.Substring(0, uri.Length - 1))
            Catch ex As Exception
                LogData(ex)
                Return String.Empty
            End Try
        End Function

        Public Function GetCommonJs() As String
            Return "function $id(id){return document.getElementById(id);}" &
                   "function getElementsByClassName(n,c){return n.getElementsByClassName(c);}" &
                   "function setbodyclassname(c){document.body.className=c;}" &
                   "function hasClass(e,c){return (' '+e.className+' ').indexOf(' '+c+' ')>-1;}" &
                   "function addClass(e,c){if(!hasClass(e,c)){e.className=(e.className+' '+c).replace(/^\s+/,'');}}" &
                   "function removeClass(e,c){e.className=(' '+e.className+' ').replace(' '+c+' ',' ').replace(/^\s+|\s+$/g,'');}"
        End Function

        Public Function GetChatLogDarkCSS() As String
            Return "body{color:#E4E6EB;background:#1E1F22;}a{color:#8AB4F8;}.reply{background:#2B2D31;}.msg_time,.logdate{color:#949BA4;}" &
                   ".greybk{background:#2B2D31;}.whitebk{background:#1E1F22;}"
        End Function

        Public Function GetCustomCheckboxCSS() As String
            Return String.Format(".custom-checkbox{{position:relative;display:inline-block;padding-left:22px;cursor:pointer;user-select:none;}}" &
                                 ".custom-checkbox input{{position:absolute;opacity:0;cursor:pointer;}}" &
                                 ".custom-checkbox .checkmark{{position:absolute;left:0;top:1px;width:14px;height:14px;border:1px solid {0};border-radius:3px;background:{1};}}" &
                                 ".custom-checkbox input:checked ~ .checkmark{{background:{2};border-color:{2};}}" &
                                 ".custom-checkbox input:checked ~ .checkmark:after{{content:'';position:absolute;left:4px;top:1px;width:4px;height:8px;border:solid #fff;border-width:0 2px 2px 0;transform:rotate(45deg);}}",
                                 Hex(Template.CONTROL_SEP_COLOR), Hex(Template.EDIT_BG_COLOR), Hex(Template.SELECT_BLUE_COLOR))
        End Function

        Public Function GetFontCSS() As String
            Dim family As String = If(String.IsNullOrEmpty(CHAT_FONT_NAME), "'Segoe UI',Arial,sans-serif", "'" & CHAT_FONT_NAME & "'")
            Dim size As String = If(String.IsNullOrEmpty(CHAT_FONT_SIZE), "13px", CHAT_FONT_SIZE & "pt")
            Return String.Format("body,pre,.msg_body{{font-family:{0};font-size:{1};}}", family, size)
        End Function

        Public Function GetFontCSSCompactView() As String
            Return GetFontCSS() & ".msg_body{line-height:1.35;margin:1px 0;}.nickname{font-weight:bold;}"
        End Function

        Public Function GetFontCSSCompactViewforViewlog() As String
            Return GetFontCSSCompactView() & ".logfromname{font-weight:bold;margin-top:6px;}"
        End Function

        Public Function GetAnimationCSS() As String
            Return "@keyframes blink{0%{opacity:1;}50%{opacity:.3;}100%{opacity:1;}}.blink{animation:blink 1s linear 3;}" &
                   "@keyframes fadein{from{opacity:0;}to{opacity:1;}}.fadein{animation:fadein .3s ease-in;}"
        End Function

        Public Function GetCustomMinBackgroundMessageCSS(hasBackground As Boolean) As String
            If Not hasBackground Then Return String.Empty
            Return String.Format(".msg_body,.nickname,.msg_alertstatus{{background:{0};border-radius:6px;padding:2px 6px;display:inline-block;}}",
                                 Css("rgba(255,255,255,0.85)", "rgba(30,31,34,0.85)"))
        End Function

        Public Function GetCustomBackgroundDarkThemeMessageCSS() As String
            Return ".msg_body,.nickname{color:#E4E6EB;}.msg_body{background:rgba(30,31,34,0.85);}"
        End Function

        Public Function GetCustomBackgroundCSS() As String
            Return String.Format(".bg-item{{display:inline-block;width:96px;height:64px;margin:6px;border:2px solid transparent;border-radius:6px;background-size:cover;cursor:pointer;}}" &
                                 ".bg-item.selected{{border-color:{0};}}", Hex(Template.SELECT_BLUE_COLOR))
        End Function

        Public Function GetCustomBackgroundDarkThemeCSS() As String
            Return "body{background:#1E1F22;color:#E4E6EB;}.bg-item{border-color:#3F4147;}"
        End Function

        Public Function GetChatBackgroundJS() As String
            Return GetCommonJs() &
                   "function selectbackground(e,file){var l=document.getElementsByClassName('bg-item');for(var i=0;i<l.length;i++){removeClass(l[i],'selected');}addClass(e,'selected');window.external.SelectBackground(file);}" &
                   GetThemeImageJS() &
                   "function selectmenu(e,id){var l=$id('theme-menu').getElementsByTagName('li'),c=['bubble-style','bubble-color','bg-chat','bubble-font'];activecard(l,e);for(var i=0;i<c.length;i++){$id(c[i]).style.display=c[i]==id?'':'none';}}" &
                   "function activecard(l,e){for(var i=0;i<l.length;i++){removeClass(l[i],'active');}addClass(e,'active');}" &
                   "function swapbodyclass(o,n){if(o){removeClass(document.body,o);}if(n){addClass(document.body,n);}}" &
                   "function selectbubblestyle(c){var e=$id('bubble-style').getElementsByClassName(c)[0];if(e){activecard($id('bubble-style').getElementsByClassName('chat-style'),e);}}" &
                   "function choosebubblestyle(c){var o=$id('bubble-style').getElementsByClassName('chat-style active')[0].className.match(/chat-style\d+/)[0];selectbubblestyle(c);swapbodyclass(o,c);window.external.ChangeBubbleStyle(o,c);}" &
                   "function shadowclass(e){return 'box-shadow-'+e.className.split(' ')[1];}" &
                   "function selectbubbleshadow(c){var l=$id('bubble-shadow').getElementsByClassName('box-shadow');for(var i=0;i<l.length;i++){if(shadowclass(l[i])==c){activecard(l,l[i]);}}}" &
                   "function choosebubbleshadow(e){var o=shadowclass($id('bubble-shadow').getElementsByClassName('box-shadow active')[0]),n=shadowclass(e);activecard($id('bubble-shadow').getElementsByClassName('box-shadow'),e);swapbodyclass(o,n);window.external.ChangeBubbleShadow(o,n);}" &
                   "function bodycolor(l){var t=document.body.className.split(' ');for(var i=0;i<t.length;i++){if(t[i].indexOf('bcolor-'+l)==0){return t[i];}}return '';}" &
                   "function applybubblecolor(l){var e=$id(l+'-bubble-color').getElementsByClassName('active')[0],o=bodycolor(l),n='bcolor-'+e.className.split(' ')[1];if($id('chk'+l+'gradient').checked){n+='-g'+$id(l+'g-direction').innerHTML.toLowerCase();}swapbodyclass(o,n);window.external.ChangeBubbleColor(o,n);}" &
                   "function choosebubblecolor(e){activecard(e.parentNode.getElementsByTagName('li'),e);applybubblecolor(e.parentNode.id.charAt(0));}" &
                   "function findandchoosebubblecolor(c){var p=c.replace('bcolor-','').split('-g'),l=p[0].charAt(0),e=$id(l+'-bubble-color').getElementsByClassName(p[0])[0],d=$id(l+'popover-list').getElementsByTagName('li');if(!e){return;}activecard(e.parentNode.getElementsByTagName('li'),e);" &
                   "if(p.length>1){$id('chk'+l+'gradient').checked=true;removeClass($id('bubble'+l+'gcolor'),'disabled');for(var i=0;i<d.length;i++){if(d[i].innerHTML.toLowerCase()==p[1]){activecard(d,d[i]);$id(l+'g-direction').innerHTML=d[i].innerHTML;}}}}" &
                   "function togglegdirection(e){var l=e.id.charAt(3);if(e.checked){removeClass($id('bubble'+l+'gcolor'),'disabled');}else{addClass($id('bubble'+l+'gcolor'),'disabled');$id('au_bubble'+l+'gcolor').style.display='none';}applybubblecolor(l);}" &
                   "function validateandshowackusers(id,x){var p=$id('au_'+id);if(hasClass($id(id),'disabled')){return;}p.style.left=x+'px';p.style.display=p.style.display=='none'?'block':'none';}" &
                   "function selectgradientdirection(e){var l=e.parentNode.id.charAt(0);activecard(e.parentNode.getElementsByTagName('li'),e);$id(l+'g-direction').innerHTML=e.innerHTML;applybubblecolor(l);}" &
                   "function loadfontfamilyselectbox(id,list){var s=$id(id),v=list.split(';');s.options.length=0;for(var i=0;i<v.length;i++){s.options.add(new Option(v[i],v[i]));}}" &
                   "function selectbubblefontfamily(f,z){$id('cbofont-family').value=f;$id('cbofont-size').value=z;}"
        End Function

        ''' <summary>The picked background image on the theme pages: addimage shows a file URI, removeimage clears it.</summary>
        Private Function GetThemeImageJS() As String
            Return "function addimage(src){var b=document.getElementsByClassName('radius_box')[0],i=b.getElementsByTagName('img')[0];if(!i){i=document.createElement('img');i.style.maxWidth='100%';b.appendChild(i);}i.src=src;document.getElementsByClassName('add-image')[0].style.display='none';$id('clearimage').style.display='';}" &
                   "function removeimage(){var i=document.getElementsByClassName('radius_box')[0].getElementsByTagName('img')[0];if(i){i.parentNode.removeChild(i);}document.getElementsByClassName('add-image')[0].style.display='';$id('clearimage').style.display='none';window.external.RemoveThemeImage();}"
        End Function

        Public Function GetFileAlreadyExistsCSS() As String
            Return String.Format(".file_exists{{color:{0};font-size:11px;margin-left:6px;}}", Hex(Template.ALERT_COLOR))
        End Function

        Public Function GetPinMessageCSS() As String
            Return String.Format(".pin-message{{position:sticky;top:0;z-index:5;background:{0};border-bottom:1px solid {1};padding:4px 8px;cursor:pointer;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;}}" &
                                 ".pin-icon{{margin-right:6px;}}", Hex(Template.REPLY_BG_COLOR), Hex(Template.LINE_SEP_COLOR))
        End Function

        Public Function GetButtonCSS() As String
            Return String.Format(".btn{{display:inline-block;padding:5px 14px;border-radius:4px;border:1px solid {0};background:{0};color:#fff;cursor:pointer;font-size:12px;}}" &
                                 ".btn.secondary{{background:transparent;color:{0};}}.btn:disabled{{opacity:.5;cursor:default;}}", Hex(Template.SELECT_BLUE_COLOR))
        End Function

        Public Function GetButtonStyles() As String
            Return GetButtonCSS()
        End Function

        Public Function GetLightDocumentSlimScrollBarCSS(Optional isDark As Boolean = False) As String
            Dim thumb As String = If(isDark OrElse Template.IS_DARK_THEME, "#4E5058", "#C1C7CD")
            Return String.Format("::-webkit-scrollbar{{width:6px;height:6px;}}::-webkit-scrollbar-thumb{{background:{0};border-radius:3px;}}" &
                                 "html{{scrollbar-width:thin;scrollbar-color:{0} transparent;scrollbar-face-color:{0};scrollbar-track-color:transparent;}}", thumb)
        End Function

        Public Function GetLightDocumentSlimScrollBarJS() As String
            Return "function scrolltotop(){window.scrollTo(0,0);}function isatbottom(){return (window.innerHeight+window.pageYOffset)>=document.body.scrollHeight-2;}"
        End Function

        Public Function GetDeviceHistoryCSS() As String
            Return GetStyles() & String.Format("table.device{{width:100%;border-collapse:collapse;}}table.device th,table.device td{{text-align:left;padding:4px 6px;border-bottom:1px solid {0};}}" &
                                               "table.device th{{color:{1};font-weight:600;}}", Hex(Template.LINE_SEP_COLOR), Hex(Template.HEADER_FORE_COLOR2))
        End Function

        Public Function GetDeviceHistoryJS() As String
            Return GetCommonJs() & "function cleartoken(id){window.external.ClearPassword(id);}" &
                   "function clearimgkey(id){var k=$id(id)?$id(id).getElementsByClassName('key-img')[0]:null;if(k){k.parentNode.removeChild(k);}}"
        End Function

        Public Function GetViewlogStyles() As String
            Return GetStyles() & String.Format(".logdate{{color:{0};font-size:11px;margin:8px 0 2px;}}.logfromname{{font-weight:bold;}}" &
                                               ".greybk{{background:{1};}}.whitebk{{background:{2};}}", Hex(Template.DATE_HEADER_COLOR), Hex(Template.LEFT_BG_COLOR), Hex(Template.BACKGROUND_COLOR))
        End Function

        Public Function GetViewlogJavascript() As String
            Return "function getelementbyquery(key,id){return document.getElementById(id);}function getgalleryelementbyquery(key,id){return document.getElementById(id);}" &
                   "function selectsearchtext(id){var e=document.getElementById('c_'+id);if(!e){return;}var h=e.getElementsByClassName('search-highlight')[0]||e;var r=document.createRange();r.selectNodeContents(h);var s=window.getSelection();s.removeAllRanges();s.addRange(r);}" &
                   GetJavascript() & "function highlight(t){if(window.find){window.find(t);}}"
        End Function

        Public Function GetViewLogUserListCSS() As String
            Return String.Format(".user-item{{padding:6px 8px;cursor:pointer;border-bottom:1px solid {0};}}.user-item:hover{{background:{1};}}.user-item.selected{{background:{2};}}" &
                                 ".user-item img{{width:24px;height:24px;border-radius:50%;vertical-align:middle;margin-right:6px;}}",
                                 Hex(Template.LINE_SEP_COLOR), Hex(Template.ACTIVE_BG_COLOR), Hex(Template.ROW_SEL_BG_COLOR))
        End Function

        Public Function GetViewLogUserListDarkCSS() As String
            Return ".user-item{border-bottom-color:#3F4147;color:#E4E6EB;}.user-item:hover{background:#35373C;}.user-item.selected{background:#404249;}"
        End Function

        Public Function GetViewLogUserListjs() As String
            Return "function openfirstmessage(){var r=document.getElementsByClassName('message-row')[0];if(r){window.external.OpenMessage(r.id);}}" &
                   "function showlog(e,id){window.external.OpenMessage(id);}" &
                   GetCommonJs() &
                   "function selectuser(e,key){var l=document.getElementsByClassName('user-item');for(var i=0;i<l.length;i++){removeClass(l[i],'selected');}addClass(e,'selected');window.external.SelectUser(key);}" &
                   "function showloadmoreloader(id){var e=$id(id);if(!e){return;}var l=e.getElementsByClassName('load')[0],s=e.getElementsByClassName('info')[0];if(l){l.style.display='inline';}if(s){s.style.display='none';}}" &
                   "function hideloadmoreloader(id){var e=$id(id);if(e){e.style.display='none';}}"
        End Function

        Public Function GetEmptyStateCSS() As String
            Return String.Format(".empty-state{{text-align:center;margin-top:60px;color:{0};}}.empty-state.narrow{{margin-top:20px;}}.empty-state-title{{font-size:15px;font-weight:600;}}" &
                                 ".empty-state-detail{{font-size:12px;margin-top:6px;}}", Hex(Template.HEADER_FORE_COLOR3))
        End Function

        Public Function GetLoadMoreCSS() As String
            Return String.Format(".load-more{{text-align:center;margin:6px 0;}}.load-more span{{color:{0};cursor:pointer;font-size:12px;}}.load-more span:hover{{text-decoration:underline;}}",
                                 Hex(Template.LINK_FORE_COLOR))
        End Function

        Public Function GetThemeCSS() As String
            Return String.Format(".theme-item{{display:inline-block;width:32px;height:32px;margin:5px;border-radius:50%;cursor:pointer;border:3px solid transparent;}}" &
                                 ".theme-item.selected{{border-color:{0};}}", Hex(Template.FORE_COLOR))
        End Function

        Public Function GetThemeJS() As String
            Return GetCommonJs() &
                   "function selecttheme(e,i){var l=document.getElementsByClassName('theme-item');for(var j=0;j<l.length;j++){removeClass(l[j],'selected');}addClass(e,'selected');window.external.SelectTheme(i);}" &
                   GetThemeImageJS()
        End Function

        Public Function GetSharedFilesCSS() As String
            Return String.Format(".shared-file{{padding:6px 8px;border-bottom:1px solid {0};cursor:pointer;}}.shared-file:hover{{background:{1};}}.shared-file.selected{{background:{2};}}" &
                                 ".shared-file img{{vertical-align:middle;margin-right:6px;}}", Hex(Template.LINE_SEP_COLOR), Hex(Template.ACTIVE_BG_COLOR), Hex(Template.ROW_SEL_BG_COLOR))
        End Function

        Public Function GetSharedFilesThemeCss() As String
            Return String.Format("body{{background:{0};color:{1};}}", Hex(Template.BACKGROUND_COLOR), Hex(Template.FORE_COLOR))
        End Function

        Public Function GetSharedFilesJS() As String
            Return GetCommonJs() &
                   "function selectfile(e,key){if(hasClass(e,'selected')){removeClass(e,'selected');}else{addClass(e,'selected');}window.external.SelectFile(key,hasClass(e,'selected'));}" &
                   "var loadmore=false;" &
                   "function clearfiles(){var b=$id('tblfilelist').tBodies[0];while(b.rows.length>0){b.deleteRow(0);}$id('btnsharelink').disabled=true;addClass($id('btnsharelink'),'disabled');}" &
                   "function addrowfile(td1,td2,td3,td4,td5,path,folder,date,shared,creator){var r=$id('tblfilelist').tBodies[0].insertRow(-1),c=['imgtype','fname','modifed-date','file-size','modifed-by'],h=[td1,td2,td3,td4,td5];for(var i=0;i<5;i++){var d=r.insertCell(-1);d.className=c[i];d.innerHTML=h[i];}" &
                   "if(folder){r.onclick=function(){clearfiles();window.external.OpenSubFolder(folder.replace(/\\\\/g,'\\'));};}else{r.file=[path.split(/[\\\/]/).pop(),path,date,shared,creator];r.onclick=function(){selectrowfile(r);};}}" &
                   "function selectrowfile(r){var l=$id('tblfilelist').tBodies[0].rows;for(var i=0;i<l.length;i++){removeClass(l[i],'selected');}addClass(r,'selected');$id('btnsharelink').disabled=false;removeClass($id('btnsharelink'),'disabled');}" &
                   "function assignfile(){var l=$id('tblfilelist').getElementsByClassName('selected');if(l.length>0){var f=l[0].file;window.external.AssignFile(f[0],f[1],f[2],f[3],f[4]);}}" &
                   "function showloadmore(v){loadmore=v=='1';}" &
                   "function onscrolltoloadmorefiles(e){if(loadmore&&e.scrollTop+e.clientHeight>=e.scrollHeight-2){loadmore=false;window.external.LoadMoreDriveFiles();}}" &
                   "function setbreadcrumbhtml(h){$id('breadcrumb').innerHTML=h;}" &
                   "function togglesearchfile(m,p){var b=$id('file-search-box');if(m=='f'){clearfiles();window.external.OpenSubFolder(p);}else if(m=='t'){$id('file-search').style.display='inline-block';b.focus();}else{$id('file-search').style.display='none';if(b.value!=''){b.value='';clearfiles();window.external.SearchFile('');}}}" &
                   "function onsearchkeypress(e,ev){if(ev.keyCode==13){clearfiles();window.external.SearchFile(e.value);}}" &
                   "function onsearchkeyup(e,ev){if(ev.keyCode==27){togglesearchfile('c');}}" &
                   "function onsearchfocus(){addClass($id('file-search'),'focus');}function onsearchblur(){removeClass($id('file-search'),'focus');}" &
                   "function togglecontextfilemenu(id,x){var p=$id('au_'+id);p.style.display=p.style.display=='none'?'block':'none';}" &
                   "function selectmenu(e,mode,key){var l=e.parentNode.getElementsByTagName('li');for(var i=0;i<l.length;i++){removeClass(l[i],'selected');}addClass(e,'selected');$id('lismenu').getElementsByTagName('span')[0].innerHTML=e.innerHTML;clearfiles();window.external.ChangeRoom(mode,key);}" &
                   "function mouseoveroutdotimage(e,src){e.src=src;}"
        End Function

        Public Function GetVoipNotificationCSS() As String
            Return GetStyles() & GetButtonCSS() & ".voip{display:flex;align-items:center;padding:8px;}.voip img{width:40px;height:40px;border-radius:50%;margin-right:10px;}" &
                   ".voip .name{font-weight:bold;}.voip .actions{margin-left:auto;}"
        End Function

        Public Function GetVoipNotificationJS() As String
            Return GetCommonJs() & "var voipcall={};" &
                   "function voipelement(c){return $id('voip-notification').getElementsByClassName(c)[0];}" &
                   "function voiptext(c,t){var e=voipelement(c);e.innerHTML='';e.appendChild(document.createTextNode(t||''));}" &
                   "function showvoipnotification(name,imagepath,status,isvoice,key,channel,isphoto,roomtitle,photopath,isremotedesktop){" &
                   "voipcall={key:key,name:name,channel:channel,type:isremotedesktop=='1'?'remotedesktop':(isvoice=='1'?'voice':'video')};" &
                   "if(isphoto=='1'){voipelement('photo').src=imagepath;}voiptext('name',name);voiptext('call-status',status);" &
                   "voipelement('group-name').style.display=roomtitle?'block':'none';voipelement('gphoto').src=photopath;voiptext('gname',roomtitle);" &
                   "var t=voipcall.type;$id('voice-accept').style.display=t=='voice'?'':'none';$id('video-accept').style.display=t=='video'?'':'none';" &
                   "$id('remotedesktop-accept').style.display=t=='remotedesktop'?'':'none';$id('voice-decline').style.display=t=='remotedesktop'?'none':'';" &
                   "$id('remotedesktop-decline').style.display=t=='remotedesktop'?'':'none';$id('voip-notification').style.display='block';}" &
                   "function hidevoipnotification(){$id('voip-notification').style.display='none';}" &
                   "function voicevideoaccept(type){window.external.AcceptVideoVoiceRequest(voipcall.key,voipcall.name,voipcall.channel,type);}" &
                   "function voicevideodecline(){window.external.CancelVideoVoiceRequest(voipcall.key,voipcall.name,voipcall.type);}"
        End Function

#End Region

    End Module

End Namespace
