Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web.Script.Serialization
Imports OM.Common

''' <summary>
''' COM-visible bridge exposed to the Wall web page.
''' Slow work runs on the thread pool and answers the page through script callbacks.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class WallApiScriptHelper
    Private ReadOnly _wall As OfficeWallApi

    Public Sub New(ByVal wall As OfficeWallApi)
        _wall = wall
    End Sub

    ''' <summary>
    ''' Generic API bridge: the page sends every API call through here and the
    ''' response arrives via the wl_done callback keyed by id.
    ''' </summary>
    Public Sub api(ByVal id As String, ByVal method As String, ByVal path As String, ByVal body As String)
        Try
            method = If(method, "GET").ToUpperInvariant()
            If (method <> "GET" AndAlso method <> "POST") OrElse Not IsSafePath(path) Then
                Reply(id, WallApiResult.Failed("Invalid request."))
                Return
            End If

            ThreadPool.QueueUserWorkItem(Sub() Reply(id, WallApi.Request(method, path, body)))
        Catch ex As Exception
            LogData("WallApiScriptHelper.api", ex)
        End Try
    End Sub

    ''' <summary>Loads the users off the script thread.</summary>
    Public Sub users(ByVal id As String)
        ThreadPool.QueueUserWorkItem(Sub() Reply(id, WallApi.GetUsers()))
    End Sub

    ''' <summary>Creates a post off the script thread so the UI never freezes.</summary>
    Public Sub savepost(ByVal id As String, ByVal postJson As String, ByVal attachIds As String)
        Try
            Dim paths As New List(Of String)
            Dim usedIds As New List(Of String)
            For Each attachId In (If(attachIds, String.Empty)).Split(","c)
                If _attachments.ContainsKey(attachId) Then
                    paths.Add(_attachments(attachId))
                    usedIds.Add(attachId)
                End If
            Next

            ThreadPool.QueueUserWorkItem(Sub()
                                             Dim result As WallApiResult = WallApi.SavePost(postJson, paths)
                                             If result.Status >= 200 AndAlso result.Status <= 299 Then
                                                 _wall.BeginInvoke(DirectCast(Sub()
                                                                                  ' The post was saved; the staged attachments it used are consumed.
                                                                                  For Each usedId In usedIds
                                                                                      _attachments.Remove(usedId)
                                                                                  Next
                                                                              End Sub, MethodInvoker))
                                             End If
                                             Reply(id, result)
                                         End Sub)
        Catch ex As Exception
            LogData("WallApiScriptHelper.savepost", ex)
        End Try
    End Sub

    ''' <summary>Sends a result back to the page.</summary>
    Private Sub Reply(ByVal id As String, ByVal r As WallApiResult)
        _wall.CallScript("wl_done", id, r.Status.ToString(), If(r.Body, String.Empty), If(r.ErrorText, String.Empty))
    End Sub

    Private Shared Function IsSafePath(ByVal path As String) As Boolean
        Return Not String.IsNullOrEmpty(path) AndAlso Not path.Contains("..") AndAlso Not path.StartsWith("/") AndAlso
               Regex.IsMatch(path, "^[A-Za-z0-9_\-=/.%]+$")
    End Function

    ' Files staged for attachment, keyed by the ids handed to the page.
    Private ReadOnly _attachments As New Dictionary(Of String, String)
    Private _attachSeq As Integer

    Private Const MAX_ATTACH_BYTES As Long = 52428800 ' 50 MB

    ' File types accepted as posting attachments;
    ' only image types get a thumbnail.
    Private Shared ReadOnly ALLOWED_TYPES() As String = {"bmp", "gif", "jpg", "jpeg", "png", "pdf", "rtf", "txt", "xml", "ini", "conf", "doc", "docm", "docx", "odt", "ods", "xla", "xls", "xlsx", "xlw", "csv", "ppt", "pptx", "pps", "zip", "gzip", "tar", "mpg", "mp4", "3gp", "mov", "avi", "wmv", "flv", "webm"}
    Private Shared ReadOnly IMAGE_TYPES() As String = {"bmp", "gif", "jpg", "jpeg", "png"}

    ''' <summary>Shows the standard office file dialog and stages the chosen files as attachments.</summary>
    Public Sub pickfiles()
        ' ShowDialog must run on the UI thread; this may be called from the page.
        _wall.BeginInvoke(DirectCast(AddressOf ShowFileDialog, MethodInvoker))
    End Sub

    ''' <summary>Staged attach: file bytes go to the server when the post is saved (savepost).</summary>
    Private Sub ShowFileDialog()
        Try
            Dim imageFilter As String = String.Join(";", IMAGE_TYPES.Select(Function(x) "*." & x).ToArray())
            Dim allFilter As String = String.Join(";", ALLOWED_TYPES.Select(Function(x) "*." & x).ToArray())

            Using ofd As New OpenFileDialog()
                ofd.Multiselect = True
                ofd.Title = ChangeLanguageForText("Add photos or files")
                ofd.Filter = String.Format("{0}|{1}|{2}|{3}",
                                           ChangeLanguageForText("Photos and files"), allFilter,
                                           ChangeLanguageForText("Photos"), imageFilter)
                If ofd.ShowDialog(_wall) <> DialogResult.OK Then Return

                Dim staged As New List(Of Object)()
                Dim rejectedNames As New List(Of String)()

                For Each filePath In ofd.FileNames
                    Dim ext As String = System.IO.Path.GetExtension(filePath).TrimStart("."c).ToLowerInvariant()
                    Dim info As New System.IO.FileInfo(filePath)

                    If Not ALLOWED_TYPES.Contains(ext) OrElse info.Length = 0 OrElse info.Length > MAX_ATTACH_BYTES Then
                        rejectedNames.Add(info.Name)
                        Continue For
                    End If

                    _attachSeq += 1
                    Dim fileId As String = "f" & _attachSeq
                    _attachments(fileId) = filePath

                    Dim item As New Dictionary(Of String, Object)()
                    item("id") = fileId
                    item("name") = info.Name
                    item("size") = info.Length
                    item("thumb") = If(IMAGE_TYPES.Contains(ext), GetThumbDataUri(filePath), String.Empty)
                    staged.Add(item)
                Next

                If staged.Count > 0 Then
                    Dim serializer As New JavaScriptSerializer With {.MaxJsonLength = Int32.MaxValue}
                    _wall.CallScript("wl_attached", serializer.Serialize(staged))
                End If

                If rejectedNames.Count > 0 Then
                    _wall.CallScript("wl_toast", String.Format(ChangeLanguageForText("Not added (type or size not allowed): {0}"), String.Join(", ", rejectedNames)), "true")
                End If
            End Using
        Catch ex As Exception
            LogData("WallApiScriptHelper.ShowFileDialog", ex)
        End Try
    End Sub

    Private Shared Function GetThumbDataUri(ByVal filePath As String) As String
        Try
            Using original As Image = OM.Common.Modcommon.ImageFromFile(filePath, False, False)
                If original Is Nothing Then Return String.Empty
                Dim ratio As Double = Math.Max(144.0R / original.Width, 144.0R / original.Height)
                Using thumb As New Bitmap(144, 144)
                    Using g As Graphics = Graphics.FromImage(thumb)
                        g.Clear(Color.White)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        Dim w As Integer = CInt(original.Width * ratio)
                        Dim h As Integer = CInt(original.Height * ratio)
                        g.DrawImage(original, (144 - w) \ 2, (144 - h) \ 2, w, h)
                    End Using
                    Using ms As New MemoryStream()
                        thumb.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                        Return "data:image/jpeg;base64," & Convert.ToBase64String(ms.ToArray())
                    End Using
                End Using
            End Using
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>Downloads a Wall file to a location the user chooses.</summary>
    Public Sub download(ByVal url As String, ByVal fileName As String)
        ' Only Wall files.
        If WallApi.IsWallUrl(url) Then
            ' SaveFileDialog needs the UI thread.
            _wall.BeginInvoke(DirectCast(Sub() SaveDownload(url, fileName), MethodInvoker))
        End If
    End Sub

    Private Sub SaveDownload(ByVal url As String, ByVal fileName As String)
        Try
            Using sfd As New SaveFileDialog()
                sfd.FileName = String.Join("_", If(fileName, "file").Split(Path.GetInvalidFileNameChars()))
                Dim ext As String = Path.GetExtension(sfd.FileName)
                If Not String.IsNullOrEmpty(ext) Then sfd.Filter = String.Format("*{0}|*{0}|*.*|*.*", ext)
                If sfd.ShowDialog(_wall) <> DialogResult.OK Then Return

                Dim destination As String = sfd.FileName
                _wall.CallScript("wl_toast", ChangeLanguageForText("Downloading..."), "false")
                ThreadPool.QueueUserWorkItem(Sub()
                                                 Dim err As String = WallApi.DownloadFile(url, destination)
                                                 If String.IsNullOrEmpty(err) Then
                                                     _wall.CallScript("wl_toast", String.Format(ChangeLanguageForText("Saved {0}"), Path.GetFileName(destination)), "false")
                                                 Else
                                                     _wall.CallScript("wl_toast", err, "true")
                                                 End If
                                             End Sub)
            End Using
        Catch ex As Exception
            LogData("WallApiScriptHelper.SaveDownload", ex)
        End Try
    End Sub

    ''' <summary>Opens the Wall photo viewer popup for the given image urls.</summary>
    Public Sub openimages(ByVal urls As String, ByVal index As String)
        Try
            If String.IsNullOrEmpty(urls) Then Return
            ' Only Wall files may be displayed.
            Dim safe As String() = urls.Split(","c).Where(Function(u) WallApi.IsWallUrl(u)).ToArray()
            If safe.Length = 0 Then Return
            Dim idx As Short
            Short.TryParse(index, idx)

            _wall.BeginInvoke(DirectCast(Sub()
                                             Dim popup As New WallImagePopup()
                                             popup.Show()
                                             popup.AssignImage(String.Join(",", safe), Math.Max(0S, Math.Min(idx, CShort(safe.Length - 1))))
                                             popup.BringToFront()
                                         End Sub, MethodInvoker))
        Catch ex As Exception
            LogData("WallApiScriptHelper.openimages", ex)
        End Try
    End Sub

    ''' <summary>Opens an external link in the default browser/mailer (http(s), mailto, ftp only).</summary>
    Public Sub openlink(ByVal url As String)
        Try
            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(url, UriKind.Absolute, uri) Then Return
            Select Case uri.Scheme.ToLowerInvariant()
                Case "http", "https", "mailto", "ftp"
                    Process.Start(uri.AbsoluteUri)
            End Select
        Catch ex As Exception
            LogData("WallApiScriptHelper.openlink", ex)
        End Try
    End Sub

    ''' <summary>Called by the page when it finished loading its bundle.</summary>
    Public Sub pageready()
        _wall.BeginInvoke(DirectCast(AddressOf _wall.StartPage, MethodInvoker))
    End Sub

    ''' <summary>Reports the unseen-post count of one wall to the main window's top notify.</summary>
    Public Sub notify(ByVal cnt As Integer)
        Try
            frmMain.AddServerPluginTopNotify("OutputWall", CShort(Math.Max(0, Math.Min(cnt, 32767))))
        Catch
        End Try
    End Sub

    ''' <summary>Reports the number of posts newer than the last walls notification.</summary>
    Public Sub postnotify(ByVal cnt As Integer)
        Try
            frmMain.AddWallPostNotify(CShort(Math.Max(0, Math.Min(cnt, 32767))))
        Catch
        End Try
    End Sub

    ''' <summary>Switches between the docked and the stand-alone window (ctrl W).</summary>
    Public Sub togglewindow()
        _wall.BeginInvoke(DirectCast(AddressOf _wall.ToggleStandAlone, MethodInvoker))
    End Sub

    ''' <summary>The current entity id, so the page knows when it changed.</summary>
    Public Function entity() As String
        Return WallApi.EntityId
    End Function

    ''' <summary>The current user role.</summary>
    Public Function role() As String
        Return WallApi.UserRole
    End Function

    ''' <summary>Resolves a translation key live from the current language.</summary>
    Public Function text(ByVal key As String) As String
        Return Modcommon.ChangeLanguageForText(key)
    End Function

    Private Shared Function EmojiRecentPath() As String
        Return Path.Combine(Modcommon.TEMP_PATH, "wall-emoji-recent.txt")
    End Function

    ''' <summary>The remembered recent emojis (newline separated names).</summary>
    Public Function emojirecent() As String
        Try
            Dim recentPath = EmojiRecentPath()
            If File.Exists(recentPath) Then Return File.ReadAllText(recentPath)
        Catch ex As Exception
            LogData("WallApiScriptHelper.emojirecent", ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>Persists the recent emojis (newline separated names).</summary>
    Public Sub setemojirecent(ByVal names As String)
        Try
            File.WriteAllText(EmojiRecentPath(), If(names, String.Empty))
        Catch ex As Exception
            LogData("WallApiScriptHelper.setemojirecent", ex)
        End Try
    End Sub

    ''' <summary>Logs a page-side diagnostic to the console.</summary>
    Public Sub log(ByVal message As String)
        Console.WriteLine("Wall: " & message)
    End Sub

End Class
