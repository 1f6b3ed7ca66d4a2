Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Drawing.Imaging
Imports Microsoft.Win32
Imports OM.Common.Modcommon
Imports OM.Common.Func
Imports OM.Runtimes.Plugin
Imports OM.OMDB


''' <summary>
''' Talks to the Wall: swaps the server plugin's token for the Wall's own API
''' token and carries out requests, post saves and downloads with it.
''' </summary>
Public NotInheritable Class WallApi

    Public Const API_PATH As String = "/api/v1/wall/"
    Private Const REQUEST_TIMEOUT As Integer = 30000
    ' A big picture can take a while to send, so it gets a longer leash.
    Private Const UPLOAD_TIMEOUT As Integer = 120000
    Private Const TOKEN_WAIT_MS As Integer = 15000
    Private Const PHOTO_MAX_SIDE As Integer = 1920
    Private Const PHOTO_JPEG_QUALITY As Long = 85

    Private Shared ReadOnly _authLock As New Object
    Private Shared _authToken As String = String.Empty
    Private Shared _authFor As String = String.Empty
    Private Shared _userRole As String = String.Empty
    Private Shared _entityId As String = String.Empty

    Private Shared ReadOnly PHOTO_TYPES As String() = {"jpg", "jpeg", "png", "bmp"}
    Private Shared ReadOnly _random As New Random

    ''' <summary>
    ''' The role the Wall gave the signed-in user, e.g. "admin".
    ''' </summary>
    Public Shared ReadOnly Property UserRole As String
        Get
            Return _userRole
        End Get
    End Property

    ''' <summary>
    ''' The user's entity id; it falls back to "1" before it is known.
    ''' </summary>
    Public Shared ReadOnly Property EntityId As String
        Get
            ' Callers get "1" before the first swap, and also when the Wall sent no entity_id.
            Return If(String.IsNullOrEmpty(_entityId), "1", _entityId)
        End Get
    End Property

    ''' <summary>
    ''' Root of the Wall's v2 API, taken from the Output Wall plugin's API URL
    ''' without its query. Empty when the plugin has none.
    ''' </summary>
    Public Shared Function GetV2Base() As String
        Dim plugin As ServerPluginDetails = ServerPluginServices.GetServerPlugin("Output Wall")
        If plugin Is Nothing Then Return String.Empty

        Dim url As String = StripQuery(plugin.ApiURL)
        If String.IsNullOrEmpty(url) Then Return String.Empty

        ' The trailing slash lets call paths such as "token" be appended straight on.
        If Not url.EndsWith("/") Then url &= "/"
        Return url
    End Function

    ''' <summary>
    ''' Whether the Wall is running on v2 right now.
    ''' </summary>
    Public Shared ReadOnly Property IsV2 As Boolean
        Get
            Return Not String.IsNullOrEmpty(GetV2Base())
        End Get
    End Property

    Private Shared Function GetCallUrl(path As String) As String
        Dim v2Base As String = GetV2Base()
        If Not String.IsNullOrEmpty(v2Base) Then Return v2Base & path
        ' In v1 this gives, for example, ".../index.php/api/v1/wall/post_save".
        Return GetApiBase() & API_PATH & path
    End Function

    ''' <summary>
    ''' The address the unread count is fetched from.
    ''' </summary>
    Public Shared Function GetNotificationCountUrl(wallPlugin As ServerPluginDetails) As String
        Dim v2Base As String = GetV2Base()
        If Not String.IsNullOrEmpty(v2Base) Then Return v2Base & "get_count"
        Return wallPlugin.NotificationCountURL
    End Function

    ''' <summary>
    ''' The v1 API base, ending in "/index.php", worked out from the plugin's
    ''' notification count URL or else from its Wall URL.
    ''' </summary>
    Public Shared Function GetApiBase() As String
        Dim plugin As ServerPluginDetails = ServerPluginServices.GetServerPlugin("Output Wall")
        If plugin Is Nothing Then Return String.Empty

        Dim countUrl As String = StripQuery(plugin.NotificationCountURL)
        Dim i As Integer = countUrl.IndexOf("/index.php/api/", StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then Return countUrl.Substring(0, i + "/index.php".Length)

        Dim wallUrl As String = StripQuery(plugin.URL)
        If String.IsNullOrEmpty(wallUrl) Then Return String.Empty

        i = wallUrl.IndexOf("/wall/index.php", StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then Return wallUrl.Substring(0, i) & "/index.php"

        i = wallUrl.IndexOf("/index.php", StringComparison.OrdinalIgnoreCase)
        If i >= 0 Then Return wallUrl.Substring(0, i + "/index.php".Length)

        wallUrl = wallUrl.TrimEnd("/"c)
        If wallUrl.EndsWith("/wall", StringComparison.OrdinalIgnoreCase) Then
            wallUrl = wallUrl.Substring(0, wallUrl.Length - "/wall".Length)
        End If
        Return wallUrl & "/index.php"
    End Function

    ''' <summary>
    ''' The plugin URL minus any query it runs with.
    ''' </summary>
    Private Shared Function StripQuery(url As String) As String
        If String.IsNullOrEmpty(url) Then Return String.Empty
        Dim i As Integer = url.IndexOf("?"c)
        If i >= 0 Then url = url.Substring(0, i)
        Return url.Trim()
    End Function

    ''' <summary>
    ''' The Wall's own root: the v2 base without its trailing slash, or the
    ''' v1 API base without "/index.php".
    ''' </summary>
    Public Shared Function GetWallRoot() As String
        Dim v2Base As String = GetV2Base()
        If Not String.IsNullOrEmpty(v2Base) Then Return v2Base.TrimEnd("/"c)

        Dim apiBase As String = GetApiBase()
        If String.IsNullOrEmpty(apiBase) Then Return String.Empty
        ' Every non-empty GetApiBase result ends in "/index.php" (10 characters), so this cut
        ' never runs past the start.
        Return apiBase.Substring(0, apiBase.Length - "/index.php".Length)
    End Function

    ''' <summary>
    ''' The address of the site itself (scheme and host), derived from the
    ''' Wall's base URL. Every page the Wall hands back is expected to live
    ''' under it, so anything that does not is treated as a bad redirect.
    ''' </summary>
    Public Shared Function GetSiteRoot() As String
        Try
            Dim baseUrl As String = GetV2Base()
            If String.IsNullOrEmpty(baseUrl) Then baseUrl = GetApiBase()
            If String.IsNullOrEmpty(baseUrl) Then Return String.Empty
            Return New Uri(baseUrl).GetLeftPart(UriPartial.Authority)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' True when the address sits under the site itself. Pages and files are
    ''' only ever fetched and shown from the site.
    ''' </summary>
    Public Shared Function IsWallUrl(url As String) As Boolean
        Dim root As String = GetSiteRoot()
        If String.IsNullOrEmpty(root) OrElse String.IsNullOrEmpty(url) Then Return False
        Return url.StartsWith(root & "/", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Takes the pending token from the server plugin. It may not have
    ''' arrived yet, so this polls for a while before giving up.
    ''' </summary>
    Private Shared Function GetPluginToken() As String
        Dim token As String = ReadPluginToken()

        Dim waited As Integer = 0
        ' Polls every 250 ms, so with TOKEN_WAIT_MS = 15000 there are at most 60 further reads,
        ' about 15 s in all.
        While String.IsNullOrEmpty(token) AndAlso waited < TOKEN_WAIT_MS
            Threading.Thread.Sleep(250)
            waited += 250
            token = ReadPluginToken()
        End While

        Return token
    End Function

    ''' <summary>
    ''' Reads the token off the client. A failure here only parks the poll
    ''' loop, it isn't an error worth surfacing.
    ''' </summary>
    Private Shared Function ReadPluginToken() As String
        Try
            Return ServerPluginServices.GetPluginToken()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Makes sure there is a usable Wall token. The one held on the plugin
    ''' is swapped for the Wall's own, once per token. Calls can come in
    ''' parallel, so the exchange is serialised; the loser of the race finds
    ''' the token already set.
    ''' </summary>
    Private Shared Function EnsureAuth(ByRef errorText As String) As Boolean
        SyncLock _authLock
            ' Polling runs inside the lock, so a parallel caller can wait up to TOKEN_WAIT_MS (15
            ' s) plus the swap itself before it gets in.
            Dim pluginToken As String = GetPluginToken()
            If String.IsNullOrEmpty(pluginToken) Then
                errorText = "The server did not send the Wall token."
                Return False
            End If

            ' A held Wall token is reused only while the plugin token it was swapped for is
            ' unchanged. A new plugin token forces a fresh swap even when a Wall token is held.
            If Not String.IsNullOrEmpty(_authToken) AndAlso _authFor = pluginToken Then
                Return True
            End If

            Dim r As WallApiResult = ExchangeToken(pluginToken)

            ' A newer server may hold a stale plugin token, so it is cleared
            ' and the swap is tried once more with a fresh one.
            If r.Status = 401 AndAlso Is_Above_3_0_2_Server() Then
                ServerPluginServices.ClearServerWallToken()
                pluginToken = GetPluginToken()
                ' If no fresh token arrives, r stays the 401 answer and its text is what gets
                ' reported.
                If Not String.IsNullOrEmpty(pluginToken) Then r = ExchangeToken(pluginToken)
            End If

            ' GetData yields Nothing for a non-2xx or unreadable answer, so every such failure
            ' ends at the empty-token check below and is reported through GetErrorText.
            Dim data As Dictionary(Of String, Object) = GetData(r)
            Dim token As String = GetString(data, "auth_token")

            If String.IsNullOrEmpty(token) Then
                errorText = GetErrorText(r)
                Return False
            End If

            ' _authFor pairs the Wall token with the plugin token it came from. The two must be
            ' set together or the reuse test above never matches.
            _authToken = token
            _authFor = pluginToken
            _userRole = GetString(data, "user_role")
            _entityId = GetString(data, "entity_id")

            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' The raw token swap. "type" tells the Wall which client is asking.
    ''' </summary>
    Private Shared Function ExchangeToken(pluginToken As String) As WallApiResult
        Dim p As New Dictionary(Of String, Object)
        p.Add("auth_token", pluginToken)
        p.Add("type", "OM")

        ' The swap itself goes without a Wall token and without the wall_type header.
        Return Send("POST", GetCallUrl("token"), ToJson(p), String.Empty, False)
    End Function

    ''' <summary>
    ''' Drops a token the Wall turned away so it is swapped again. Checked
    ''' against the rejected one so a token another call has already
    ''' replaced isn't thrown away.
    ''' </summary>
    Private Shared Sub DropAuth(rejected As String)
        SyncLock _authLock
            If _authToken = rejected Then
                _authToken = String.Empty
                _authFor = String.Empty

                ' On these servers the plugin's copy is cleared too, so the next EnsureAuth waits
                ' for a fresh plugin token instead of swapping the stale one again.
                If Is_Above_3_0_2_Server() Then ServerPluginServices.ClearServerWallToken()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forgets the swapped token and the principal the Wall returned with it.
    ''' </summary>
    Public Shared Sub Reset()
        ' Only the local state is cleared. The next call swaps the current plugin token again.
        SyncLock _authLock
            _authToken = String.Empty
            _authFor = String.Empty
            _userRole = String.Empty
            _entityId = String.Empty
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calls anything but "token", which need the Wall token. The token is
    ''' fetched on demand.
    ''' </summary>
    Public Shared Function Request(method As String, path As String, jsonBody As String) As WallApiResult
        Try
            Return DoRequest(method, path, jsonBody)
        Catch ex As Exception
            LogData("WallApi.Request " & path, ex)
            Return WallApiResult.Failed(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' A call the Wall turns away with 401 drops the token and is tried once
    ''' more with a fresh one.
    ''' </summary>
    Private Shared Function DoRequest(method As String, path As String, jsonBody As String) As WallApiResult
        Dim errorText As String = String.Empty

        ' This is checked before EnsureAuth, so a server without the Wall fails at once instead of
        ' polling up to 15 s for a token.
        If Not IsV2 AndAlso String.IsNullOrEmpty(GetApiBase()) Then
            Return WallApiResult.Failed("The Wall is not enabled on the server.")
        End If

        If Not EnsureAuth(errorText) Then Return WallApiResult.Failed(errorText)

        Dim url As String = GetCallUrl(path)
        ' v1 calls carry the wall_type header and v2 calls do not.
        Return SendWithTokenRetry(Function(token) Send(method, url, jsonBody, token, Not IsV2))
    End Function

    ''' <summary>
    ''' Sends with the current token. On a 401 that token is dropped, a new one is fetched and the
    ''' call is made once more.
    ''' </summary>
    Private Shared Function SendWithTokenRetry(request As System.Func(Of String, WallApiResult)) As WallApiResult
        ' The token is copied before sending so that the 401 path drops exactly the token the Wall
        ' rejected, not one a parallel call may have set in the meantime.
        Dim token As String = _authToken
        Dim r As WallApiResult = request(token)

        ' Only one retry is made. A second 401, or a failed second swap, goes back to the caller
        ' as it stands.
        If (r.Status = 401) Then
            DropAuth(token)
            Dim errorText As String = String.Empty
            If EnsureAuth(errorText) Then r = request(_authToken)
        End If

        Return r
    End Function

    ''' <summary>
    ''' The live user list behind the share list.
    ''' </summary>
    Public Shared Function GetUsers() As WallApiResult
        Try
            If IsV2 Then
                Return DoRequest("GET", "users", String.Empty)
            End If

            Dim errorText As String = String.Empty
            If Not EnsureAuth(errorText) Then Return WallApiResult.Failed(errorText)

            ' The v1 user list comes from the web API root, not the Wall path, but still carries
            ' the Wall token.
            Return SendWithTokenRetry(Function(token) Send("GET", GetWebApiUrl() & "/wapi/wall/get_details", String.Empty, token, False))
        Catch ex As Exception
            LogData("WallApi.GetUsers", ex)
            Return WallApiResult.Failed(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves a post: the files go up first as attachments, then the post
    ''' follows as one JSON document.
    ''' </summary>
    Public Shared Function SavePost(postJson As String, filePaths As List(Of String)) As WallApiResult
        Try
            Return DoSavePost(postJson, filePaths)
        Catch ex As Exception
            LogData("WallApi.SavePost", ex)
            Return WallApiResult.Failed(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Files go up first as attachments, then the post rides up as one JSON
    ''' document.
    ''' </summary>
    Private Shared Function DoSavePost(postJson As String, filePaths As List(Of String)) As WallApiResult
        Dim errorText As String = String.Empty
        If Not EnsureAuth(errorText) Then Return WallApiResult.Failed(errorText)

        ' The serializer's default length limit is lifted so a long post is not refused.
        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
        ' A JSON array or a bare value is not a post and is turned away here.
        Dim post As Dictionary(Of String, Object) = TryCast(serializer.DeserializeObject(postJson), Dictionary(Of String, Object))
        If post Is Nothing Then Return WallApiResult.Failed("The post could not be read.")

        If filePaths IsNot Nothing AndAlso filePaths.Count > 0 Then
            Dim attachments As New List(Of Object)

            For Each filePath As String In filePaths
                ' The extension is compared lower-case and without its dot.
                Dim ext As String = Path.GetExtension(filePath).TrimStart("."c).ToLowerInvariant
                ' A picture is trimmed to Wall size and goes up as a JPEG.
                Dim isPhoto As Boolean = PHOTO_TYPES.Contains(ext)
                Dim uploadPath As String = filePath
                If isPhoto Then
                    ' Pictures go up as a temp copy. The user's original file is never sent or
                    ' deleted.
                    uploadPath = MakeUploadJpeg(filePath)
                    If String.IsNullOrEmpty(uploadPath) Then
                        Return WallApiResult.Failed(
                            String.Format("{0} could not be read as a picture.", Path.GetFileName(filePath)))
                    End If
                    ' After re-encoding, the type is "jpg" whatever the source was, png and bmp
                    ' included.
                    ext = "jpg"
                End If

                Try
                    Dim r As WallApiResult = UploadFile(uploadPath, GetMimeType(ext), post)

                    Dim fileName As String = GetUploadKey(r)
                    If String.IsNullOrEmpty(fileName) Then
                        ' A network failure never reached the Wall, so the post
                        ' must not be saved on its own.
                        If r.Status = 0 Then Return r
                        ' Any failed file ends the whole save, so no post is saved for the files
                        ' already sent.
                        Return WallApiResult.Failed(
                            String.Format("{0}: {1}", Path.GetFileName(filePath), GetErrorText(r)))
                    End If

                    attachments.Add(New Dictionary(Of String, Object) From
                    {
                        {"file_type", ext},
                        {"file_size", New FileInfo(uploadPath).Length.ToString(Globalization.CultureInfo.InvariantCulture)},
                        {"file_name", Path.GetFileNameWithoutExtension(filePath)},
                        {"tmp_key", fileName}
                    })
                Finally
                    ' The temp JPEG is removed whether the upload worked, failed or threw. Only
                    ' converted pictures are deleted here.
                    If isPhoto Then DeleteFile(uploadPath)
                End Try
            Next

            ' This replaces any "attachments" the caller put in postJson. With no files, the
            ' post's own value is left alone.
            post("attachments") = attachments
        End If

        Return DoRequest("POST", "post_save", serializer.Serialize(post))
    End Function

    ''' <summary>
    ''' A file upload is a multipart form with the file in "posts_attachment".
    ''' </summary>
    Private Shared Function UploadFile(filePath As String, mimeType As String,
                                       post As Dictionary(Of String, Object)) As WallApiResult
        ' The boundary only has to stay clear of the field text and file bytes. Clock ticks in hex
        ' make it differ per upload.
        Dim boundary As String = "----OMWall" & DateTime.Now.Ticks.ToString("x")

        Using ms As New MemoryStream()
            ' Each file's form carries the post's type, subject and message. Missing ones go as
            ' empty fields.
            WriteFormField(ms, boundary, "post_type", GetString(post, "post_type"))
            WriteFormField(ms, boundary, "post_subject", GetString(post, "post_subject"))
            WriteFormField(ms, boundary, "post_message", GetString(post, "post_message"))
            WriteFormField(ms, boundary, "post_to", "all")

            WriteBytes(ms, String.Format(
                "--{0}" & vbCrLf & "Content-Disposition: form-data; name=""posts_attachment""; filename=""{1}""" & vbCrLf & "Content-Type: {2}" & vbCrLf & vbCrLf,
                boundary,
                Path.GetFileName(filePath).Replace(""""c, "'"c),
                mimeType))

            Dim data As Byte() = File.ReadAllBytes(filePath)
            ms.Write(data, 0, data.Length)
            ' The boundary with a trailing "--" closes the form. The CRLF before it ends the file
            ' part.
            WriteBytes(ms, vbCrLf & String.Format("--{0}--", boundary) & vbCrLf)

            Return SendWithTokenRetry(Function(token) Send("POST", GetCallUrl("attachment"), ms.ToArray(),
                        "multipart/form-data; boundary=" & boundary, token, Not IsV2, UPLOAD_TIMEOUT))
        End Using
    End Function

    Private Shared Function GetMimeType(ext As String) As String
        Select Case ext
            Case "jpg", "jpeg" : Return "image/jpeg"
            Case "png" : Return "image/png"
            Case "gif" : Return "image/gif"
            Case "bmp" : Return "image/bmp"
            Case "pdf" : Return "application/pdf"
            Case "txt", "ini", "conf" : Return "text/plain"
            Case "csv" : Return "text/csv"
            Case "xml" : Return "application/xml"
            Case "rtf" : Return "application/rtf"
            Case "doc" : Return "application/msword"
            Case "docx" : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case "xls" : Return "application/vnd.ms-excel"
            Case "xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case "ppt", "pps" : Return "application/vnd.ms-powerpoint"
            Case "pptx" : Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case "odt" : Return "application/vnd.oasis.opendocument.text"
            Case "ods" : Return "application/vnd.oasis.opendocument.spreadsheet"
            Case "zip" : Return "application/zip"
            Case "mp4" : Return "video/mp4"
            Case "mov" : Return "video/quicktime"
            Case "avi" : Return "video/x-msvideo"
            Case "wmv" : Return "video/x-ms-wmv"
            Case "webm" : Return "video/webm"
        End Select

        ' Otherwise the Windows registry is asked.
        Try
            Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey("." & ext)
                Dim contentType As Object = If(key Is Nothing, Nothing, key.GetValue("Content Type"))
                If contentType IsNot Nothing AndAlso Not String.IsNullOrEmpty(contentType.ToString()) Then
                    Return contentType.ToString()
                End If
            End Using
        Catch ex As Exception
        End Try

        Return "application/octet-stream"
    End Function

    Private Shared Sub WriteFormField(ms As MemoryStream, boundary As String, name As String, value As String)
        WriteBytes(ms, String.Format(
            "--{0}" & vbCrLf & "Content-Disposition: form-data; name=""{1}""" & vbCrLf & vbCrLf & "{2}" & vbCrLf,
            boundary, name, If(value, String.Empty)))
    End Sub

    Private Shared Sub WriteBytes(ms As MemoryStream, text As String)
        Dim b As Byte() = Encoding.UTF8.GetBytes(text)
        ms.Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' The name the file is kept under in the post's attachments.
    ''' </summary>
    Private Shared Function GetUploadKey(r As WallApiResult) As String
        Try
            ' Only a 2xx answer with a body can hold a key. Anything else counts as a failed
            ' upload.
            If r.Status < 200 OrElse r.Status > 299 OrElse String.IsNullOrEmpty(r.Body) Then Return String.Empty

            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
            Dim data As Object() = TryCast(serializer.DeserializeObject(r.Body), Object())
            If data Is Nothing Then Return String.Empty

            ' The third item is looked at first, then every item in turn.
            If data.Length > 2 Then
                Dim v2 As String = GetString(TryCast(data(2), Dictionary(Of String, Object)), "file_name")
                If Not String.IsNullOrEmpty(v2) Then Return v2
            End If
            For Each item As Object In data
                Dim v1 As String = GetString(TryCast(item, Dictionary(Of String, Object)), "file_name")
                If Not String.IsNullOrEmpty(v1) Then Return v1
            Next
        Catch ex As Exception
            LogData("WallApi.GetUploadKey", ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' A picture is trimmed to Wall size and flattened to a JPEG before it
    ''' goes up.
    ''' </summary>
    Private Shared Function MakeUploadJpeg(sourcePath As String) As String
        Try
            ' Five characters from 36 give 36^5, about 60 million, temp names.
            Dim outPath As String = Path.Combine(Path.GetTempPath(), RandomName(5) & ".jpg")

            Using src As Image = ImageFromFile(sourcePath, False, False)
                If src Is Nothing Then Return String.Empty

                ' For example, 4000x3000 gives ratio 0.48 and comes out 1920x1440. An 800x600
                ' picture keeps ratio 1, so pictures are never enlarged.
                Dim ratio As Double = Math.Min(1, PHOTO_MAX_SIDE / Math.Max(src.Width, src.Height))
                ' The floor of 1 keeps a very thin picture drawable: 10000x2 scales to 1920x0.384,
                ' which would round to 0.
                Dim w As Integer = Math.Max(1, CInt(Math.Round(src.Width * ratio)))
                Dim h As Integer = Math.Max(1, CInt(Math.Round(src.Height * ratio)))

                Using bmp As New Bitmap(w, h)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        ' JPEG has no transparency, so the white fill is what transparent parts of
                        ' a PNG end up as.
                        g.Clear(Color.White)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(src, 0, 0, w, h)
                    End Using

                    Dim jpeg As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().FirstOrDefault(Function(c) c.MimeType = "image/jpeg")

                    Using ep As New EncoderParameters(1)
                        ' PHOTO_JPEG_QUALITY is declared Long so the single-value Long overload of
                        ' EncoderParameter is the one used.
                        ep.Param(0) = New EncoderParameter(Imaging.Encoder.Quality, PHOTO_JPEG_QUALITY)
                        bmp.Save(outPath, jpeg, ep)
                    End Using
                End Using
            End Using

            Return outPath
        Catch ex As Exception
            LogData("WallApi.MakeUploadJpeg", ex)
            Return String.Empty
        End Try
    End Function

    Private Shared Function RandomName(length As Integer) As String
        Dim sb As New StringBuilder
        ' Random is not safe for parallel use, so every draw happens under its lock.
        SyncLock _random
            For i As Integer = 1 To length
                sb.Append("abcdefghijklmnopqrstuvwxyz0123456789"(_random.Next("abcdefghijklmnopqrstuvwxyz0123456789".Length)))
            Next
        End SyncLock
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Pulls a Wall file down to disk, carrying the Wall token along.
    ''' Returns the error text, empty when it worked.
    ''' </summary>
    Public Shared Function DownloadFile(url As String, destPath As String) As String
        Try
            SetSecurityProtocol()
            Using wc As New WebClient
                ' No swap happens here. Before the first Wall call, the file is fetched with no
                ' token headers.
                Dim token As String = _authToken
                If Not String.IsNullOrEmpty(token) Then
                    wc.Headers.Add("Authorization-ot", token)
                    If Not IsV2 Then wc.Headers.Add("wall_type", "OM")
                End If
                wc.DownloadFile(url, destPath)
            End Using
            Return String.Empty
        Catch ex As Exception
            ' The destination is removed so a half-written file is not taken for a finished one.
            DeleteFile(destPath)
            Return ex.Message
        End Try
    End Function

    Private Shared Function Send(method As String, url As String, jsonBody As String, token As String, sendWallType As Boolean) As WallApiResult
        Dim bytes As Byte() = Nothing
        If Not String.IsNullOrEmpty(jsonBody) Then bytes = Encoding.UTF8.GetBytes(jsonBody)
        Return Send(method, url, bytes, "application/json; charset=utf-8", token, sendWallType, REQUEST_TIMEOUT)
    End Function

    Private Shared Function Send(method As String, url As String, body As Byte(), contentType As String,
                                 token As String, sendWallType As Boolean, Optional timeout As Integer = REQUEST_TIMEOUT) As WallApiResult
        Dim r As New WallApiResult
        Try
            SetSecurityProtocol()
            Dim httpRequest As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            httpRequest.Method = method
            httpRequest.Timeout = timeout
            ' ReadWriteTimeout also covers the body streams, so a stalled upload or read ends
            ' after the same time.
            httpRequest.ReadWriteTimeout = timeout
            httpRequest.Accept = "application/json"
            ' With this off, the body goes straight after the headers instead of waiting for a 100
            ' reply.
            httpRequest.ServicePoint.Expect100Continue = False
            If Not String.IsNullOrEmpty(token) Then
                httpRequest.Headers.Add("Authorization-ot", token)
            End If
            If sendWallType Then
                httpRequest.Headers.Add("wall_type", "OM")
            End If
            If body IsNot Nothing Then
                httpRequest.ContentType = contentType
                httpRequest.ContentLength = body.Length
                Using content As Stream = httpRequest.GetRequestStream()
                    content.Write(body, 0, body.Length)
                End Using
            End If
            Using response As HttpWebResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                r.Status = CInt(response.StatusCode)
                r.Body = ReadBody(response)
            End Using
        Catch ex As WebException
            ' An HTTP error answer still fills Status and Body, so callers can see the Wall's
            ' message and tell a 401 apart. With no response, Status stays 0.
            Dim resp As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If resp IsNot Nothing Then
                Using resp
                    r.Status = CInt(resp.StatusCode)
                    r.Body = ReadBody(resp)
                End Using
            End If
            r.ErrorText = ex.Message
        Catch ex As Exception
            r.ErrorText = ex.Message
        End Try
        Return r
    End Function

    Private Shared Function ReadBody(resp As HttpWebResponse) As String
        Try
            Using s As Stream = resp.GetResponseStream(),
                  sr As New StreamReader(s, Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Private Shared Function ToJson(value As Object) As String
        Return New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(value)
    End Function

    Private Shared Function GetData(r As WallApiResult) As Dictionary(Of String, Object)
        Try
            ' Only 2xx bodies are read, and only their "data" object is returned.
            If r.Status < 200 OrElse r.Status > 299 OrElse String.IsNullOrEmpty(r.Body) Then Return Nothing
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
            Dim root As Dictionary(Of String, Object) = TryCast(serializer.DeserializeObject(r.Body), Dictionary(Of String, Object))
            If root Is Nothing OrElse Not root.ContainsKey("data") Then Return Nothing
            Return TryCast(root("data"), Dictionary(Of String, Object))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function GetString(dict As Dictionary(Of String, Object), key As String) As String
        If dict Is Nothing OrElse Not dict.ContainsKey(key) OrElse dict(key) Is Nothing Then Return String.Empty
        ' The invariant culture keeps numbers such as ids free of local formatting like a decimal
        ' comma.
        Return Convert.ToString(dict(key), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The most useful words are the Wall's own answer; otherwise the HTTP
    ''' code and the transport error are better than nothing.
    ''' </summary>
    Private Shared Function GetErrorText(r As WallApiResult) As String
        Try
            If Not String.IsNullOrEmpty(r.Body) Then
                Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
                Dim root As Dictionary(Of String, Object) = TryCast(serializer.DeserializeObject(r.Body), Dictionary(Of String, Object))
                Dim message As String = GetString(root, "message")
                If Not String.IsNullOrEmpty(message) Then Return message
            End If
        Catch ex As Exception
        End Try

        ' This gives, for example, "Code 500, " followed by the transport message.
        If r.Status > 0 Then Return String.Format("Code {0}, {1}", r.Status, r.ErrorText)
        If Not String.IsNullOrEmpty(r.ErrorText) Then Return r.ErrorText
        Return "The Wall did not answer."
    End Function

End Class
