' Shows one or more web photos in a viewer page that the form builds as a string and loads into
' its WebBrowser, and copies or saves a shown photo on request. The page and the photo list can
' arrive in either order: Load starts the page, AssignImage stores the cleaned list, and
' ShowImages hands both to the page's iv_open only after DocumentCompleted has set the ready flag
' and a list exists. Calls from the page reach the form through the object set as
' ObjectForScripting, and HostAction queues work onto the form's UI thread. Copy and save accept
' only URLs in the current list, download them to a timestamped file under TEMP_PATH, and read the
' picture back from that file.
Imports System.IO
Imports System.Globalization
Imports System.Net
Imports System.Drawing.Imaging
Imports OM.Common
Imports System.Text

Public Class WallImagePopup
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so the Length check in ShowImages and the
    ''' IndexOf in IsShownImage work before AssignImage runs. After AssignImage it holds trimmed,
    ''' non-empty URLs, and it is the list that menu, copy and save check a URL against before
    ''' downloading it.
    ''' </summary>
    Private _images As String() = New String(-1) {}
    ''' <summary>
    ''' Always within 0 to the last index of _images (or 0 when the list is empty), because
    ''' AssignImage clamps it before storing it.
    ''' </summary>
    Private _imageIndex As Integer
    ''' <summary>
    ''' Set once, on the first fully completed document; until then ShowImages does nothing, so
    ''' iv_open is never invoked before the page script that defines it has loaded.
    ''' </summary>
    Private _isReady As Boolean
    ''' <summary>
    ''' URL that was right-clicked, kept until a menu item is chosen; the handlers check it against
    ''' the list again because AssignImage may have replaced the list in between.
    ''' </summary>
    Private _menuSrc As String = String.Empty

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The order matters: the scripting object must be in place before the document text is set, so
    ''' window.external already answers when the page's script runs.
    ''' </summary>
    Private Sub WallImagePopup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            'set border color 
            SetFrameColor()

            ' Assigned before DocumentText, so the page's calls to window.external reach this form
            ' from the first load.
            webImage.ObjectForScripting = New WallImagePopupScript(Me)

            ' Setting DocumentText loads the page asynchronously; the photos are passed in later
            ' from DocumentCompleted, not here.
            webImage.DocumentText = GetDocument()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetFrameColor()
        'set window border color in dark theme
        If Template.IS_DARK_THEME Then
            ' Only the dark theme changes the window frame colors; in the light theme the default
            ' frame is left as it is.
            SetBGColor(True, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
        End If
    End Sub


    Private Sub webImage_DocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs) Handles webImage.DocumentCompleted
        Try
            ' DocumentCompleted can be raised more than once for one page, so the flag plus the
            ' ReadyState and Document checks make the body run only once, when the whole document
            ' is complete.
            If _isReady OrElse webImage.ReadyState <> WebBrowserReadyState.Complete OrElse webImage.Document Is Nothing Then Return

            _isReady = True
            ' Covers the case where AssignImage ran before the page finished loading and its own
            ' ShowImages call returned early.
            ShowImages()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AssignImage(ByVal images As String, ByVal imgIndx As Short)
        Try
            ' Splits on commas, trims each part and drops empty ones; for example " a.jpg ,
            ' ,b.png" gives {"a.jpg", "b.png"}, and Nothing gives an empty array.
            _images = If(images, String.Empty).Split(","c) _
                .Select(Function(u) u.Trim()) _
                .Where(Function(u) u.Length > 0) _
                .ToArray()
            ' Clamps the requested index into the list: with 2 URLs, 5 becomes 1 and -3 becomes 0;
            ' with an empty list Min gives -1 and Max lifts it to 0.
            _imageIndex = Math.Max(0, Math.Min(imgIndx, _images.Length - 1))
            ' Returns early if the page is not ready yet; DocumentCompleted repeats this call once
            ' it is.
            ShowImages()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowImages()
        ' Needs the page loaded, at least one URL and a live document; any missing part makes this
        ' a no-op, and a later call sends the list.
        If Not _isReady OrElse _images.Length = 0 OrElse webImage.Document Is Nothing Then Return

        ' The list is joined back with commas and the index is sent as text; the script splits on
        ' commas again and parses the index with parseInt.
        webImage.Document.InvokeScript("iv_open", New Object() {String.Join(",", _images), _imageIndex.ToString()})
        ' Moves input focus into the browser so the page's key handling (arrows, zoom keys, Esc)
        ' receives keystrokes right away.
        webImage.Focus()
    End Sub

    Private Function IsShownImage(ByVal src As String) As Boolean
        ' Exact, case-sensitive match against the current list; empty or Nothing is rejected
        ' before the search.
        Return Not String.IsNullOrEmpty(src) AndAlso Array.IndexOf(_images, src) >= 0
    End Function

    Private Sub WallImagePopup_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Handles Esc when the form itself gets the key; while the page has focus, Esc is handled
        ' by the page script, which asks the host to close.
        If e.KeyCode <> Keys.Escape Then Return

        e.Handled = True
        Close()
    End Sub

    Private Sub WallImagePopup_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' The browser is disposed before the form, so the page and its scripting object are
            ' torn down before the form's own resources.
            webImage.Dispose()
            Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Friend Sub HostAction(ByVal action As Action)
        Try
            ' BeginInvoke on a disposed form throws, so queued work is dropped once the form is
            ' closing.
            If IsDisposed OrElse Disposing Then Return

            ' BeginInvoke queues the action on the form's UI thread and returns at once, so the
            ' caller does not wait for it.
            BeginInvoke(New MethodInvoker(Sub()
                                              ' Checked again when the queued call runs, because
                                              ' the form can close between queueing and running.
                                              If Not IsDisposed Then action.Invoke()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Friend Sub ShowImageMenu(ByVal src As String)
        ' Only a URL in the current list opens the menu.
        If Not IsShownImage(src) Then Return

        _menuSrc = src
        ' MousePosition is in screen coordinates, which is what ContextMenuStrip.Show expects, so
        ' the menu opens at the cursor.
        mnuImage.Show(MousePosition)
    End Sub

    Private Sub mnuCopyImage_Click(sender As Object, e As EventArgs) Handles mnuCopyImage.Click
        Try
            ' Rechecked because the list may have changed since the menu opened.
            If Not IsShownImage(_menuSrc) Then Return
            ' Downloads the photo to a temp file and loads it from there before putting it on the
            ' clipboard; any failure along the way is logged by the handler below.
            Clipboard.SetImage(ImageFromFile(DownloadImage(_menuSrc), False, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSaveImage_Click(sender As Object, e As EventArgs) Handles mnuSaveImage.Click
        ' Uses the same checked download and save path as the other callers of SaveImage.
        SaveImage(_menuSrc)
    End Sub

    Friend Sub SaveImage(ByVal src As String)
        ' Declared outside the Try so the Finally block can see the downloaded path and delete it.
        Dim file As String = String.Empty

        Try
            If Not IsShownImage(src) Then Return

            file = DownloadImage(src)
            ' An empty path means the download failed; DownloadImage has already logged the cause.
            If String.IsNullOrEmpty(file) Then Return

            saveImageDialog.Filter = "PNG Files|*.png"
            saveImageDialog.FilterIndex = 2
            saveImageDialog.DefaultExt = "png"
            saveImageDialog.RestoreDirectory = True
            ' Cleared so a name chosen in an earlier save is not offered again.
            saveImageDialog.FileName = String.Empty
            If saveImageDialog.ShowDialog() = DialogResult.OK Then
                ' The file is always written as PNG, whatever the downloaded format was; Using
                ' releases the bitmap, and with it the temp file, before Finally deletes that
                ' file.
                Using img As Image = ImageFromFile(file, False, False)
                    img.Save(saveImageDialog.FileName, ImageFormat.Png)
                End Using
            End If
        Catch ex As Exception
            LogData(ex)
        Finally
            ' Runs whether the user saved, cancelled or an error occurred, so the temp download
            ' never outlives this call.
            If Not String.IsNullOrEmpty(file) Then DeleteFile(file)
        End Try
    End Sub

    Private Function DownloadImage(ByVal srcPath As String) As String
        Try
            SetSecurityProtocol()
            ' The name is the URL's file name (its query left out) plus a second-resolution
            ' timestamp, with the extension kept. For example, ".../photo.jpg?v=2" becomes
            ' "photo_yyyyMMddHHmmss.jpg" in "Received Files" under TEMP_PATH.
            Dim fileName As String = Path.Combine(Path.Combine(TEMP_PATH, "Received Files"),
                                                  String.Format("{0}_{1}{2}",
                                                                Path.GetFileNameWithoutExtension(srcPath.Split("?"c)(0)),
                                                                [Now].ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture),
                                                                Path.GetExtension(srcPath.Split("?"c)(0))))
            ' Removes any file left with the same name (the same photo downloaded within the same
            ' second), so the download starts from a fresh file.
            DeleteFile(fileName)

            Using client As New WebClient
                ' DownloadFile is synchronous, so the UI thread waits here until the whole file
                ' has arrived or an error is raised.
                client.DownloadFile(srcPath, fileName)
            End Using

            Return fileName
        Catch ex As Exception
            LogData(ex)
        End Try

        ' An empty string tells callers the download failed.
        Return String.Empty
    End Function

#Region "Image Preview Browser Tool"

    '*****************************************************************************
    ' The photo viewer page. Layout, style and script are all written by the
    ' program; in a dark theme the bars take the theme's background color.
    '
    ' The host calls one script function:
    '             iv_open(list, index) -> the photos (comma separated) and the one
    '                                     to show first
    '
    ' The script calls the host through window.external: menu(url) on a right
    ' click, save(url) for the save button, close() for Esc.
    '*****************************************************************************

    ' Builds the viewer page.
    Private Shared Function GetDocument() As String
        ' Style and script go in the head; the script only defines functions and attaches its
        ' handlers to document and window, so it runs before the body elements exist.
        Dim str As New StringBuilder
        str.Append("<!DOCTYPE html>")
        str.Append("<html><head>")
        ' Without this the WebBrowser control renders in an old IE compatibility mode; IE=edge
        ' selects the newest document mode that is installed, which the CSS transforms and
        ' animation rely on.
        str.Append("<meta http-equiv=""X-UA-Compatible"" content=""IE=edge"">")
        str.Append("<meta charset=""utf-8"">")
        str.Append("<title>Image</title>")
        str.Append("<style>").Append(GetStyle()).Append("</style>")
        str.Append("<script>").Append(GetJS()).Append("</script>")
        str.Append("</head>")
        ' The dark-theme class switches on the dark overrides at the end of the style sheet.
        str.Append("<body class=""").Append(If(Template.IS_DARK_THEME, "dark-theme", "")).Append(""" ")
        ' Carries the localized "{0} of {1}" text for the counter; the script fills in the
        ' placeholders, for example "3 of 5".
        str.Append("data-of=""").Append(H("{0} of {1}")).Append(""">")
        str.Append(GetBodyHtml())
        str.Append("</body>")
        str.Append("</html>")
        Return str.ToString()
    End Function

    ' HTML-encoded locale text, for attributes the script reads at run time
    Private Shared Function H(ByVal key As String) As String
        ' Encoding keeps translated text that holds quotes, < or & from breaking the attribute or
        ' element it is placed in.
        Return WebUtility.HtmlEncode(ModCommon.ChangeLanguageForText(key))
    End Function

    ' <summary>Builds an inline icon that has the color of its parent.</summary>
    Private Shared Function Svg(ByVal size As Integer, ByVal strokeWidth As String, ByVal body As String) As String
        ' Sizes above 18 use a 24-unit view box and smaller ones a 16-unit box: the toolbar (16)
        ' and arrow (18) icons are drawn on the 16 grid, the error icon (24) on the 24 grid. The
        ' stroke uses currentColor, so CSS hover colors recolor the icon.
        Dim box As Integer = If(size > 18, 24, 16)
        Return String.Format("<svg width=""{0}"" height=""{0}"" viewBox=""0 0 {1} {1}"" " &
                             "focusable=""false"" fill=""none"" stroke=""currentColor"" " &
                             "stroke-width=""{2}"" stroke-linecap=""round"" stroke-linejoin=""round"">{3}</svg>",
                             size, box, strokeWidth, body)
    End Function

    ''' <summary>
    ''' Each clickable element carries a data-a action name that the script's click handler reads;
    ''' titles are localized tooltips.
    ''' </summary>
    Private Shared Function GetBodyHtml() As String
        ' toolbar icons
        Const ZOOM_OUT As String = "<circle cx=""7"" cy=""7"" r=""4.6""/><path d=""M10.4 10.4 14 14M5 7h4""/>"
        Const ZOOM_IN As String = "<circle cx=""7"" cy=""7"" r=""4.6""/><path d=""M10.4 10.4 14 14M5 7h4M7 5v4""/>"
        Const FIT As String = "<path d=""M2.5 6V2.5H6M10 2.5h3.5V6M13.5 10v3.5H10M6 13.5H2.5V10""/>"
        Const ROTATE As String = "<path d=""M13.3 8.2A5.3 5.3 0 1 1 11.7 4.2""/><path d=""M12.4 1.6v2.9H9.5""/>"
        Const SAVE As String = "<path d=""M8 2.5v8M4.8 7.4 8 10.6l3.2-3.2M3 13.5h10""/>"
        Const NAV_PREV_ICO As String = "<path d=""M10 3 5 8l5 5""/>"
        Const NAV_NEXT_ICO As String = "<path d=""M6 3l5 5-5 5""/>"
        ' error page photo icon
        Const ERR_IMAGE_ICO As String = "<rect x=""3.5"" y=""4.5"" width=""17"" height=""15"" rx=""2.5""/>" &
                                        "<circle cx=""9"" cy=""9.5"" r=""1.6""/>" &
                                        "<path d=""M20.5 15.5l-4.5-4.5-6 6.5M3 3l18 18""/>"

        ' ---- toolbar ----
        Dim fb As New StringBuilder
        fb.Append("<div id=""iv-top"">")
        fb.Append("<span id=""iv-cnt""></span>")
        fb.Append("<div id=""iv-tools"">")
        fb.Append("<span class=""bt"" data-a=""zout"" title=""").Append(H("Zoom out")).Append(""">").Append(Svg(16, "1.6", ZOOM_OUT)).Append("</span>")
        ' Clicking the percentage (action "one") jumps to actual size; the script replaces the
        ' 100% text with the current scale after each layout.
        fb.Append("<span class=""pct"" id=""iv-pct"" data-a=""one"" title=""").Append(H("Actual size")).Append(""">100%</span>")
        fb.Append("<span class=""bt"" data-a=""zin"" title=""").Append(H("Zoom in")).Append(""">").Append(Svg(16, "1.6", ZOOM_IN)).Append("</span>")
        fb.Append("<span class=""bt"" data-a=""fit"" title=""").Append(H("Fit to window")).Append(""">").Append(Svg(16, "1.6", FIT)).Append("</span>")
        fb.Append("<span class=""bt"" data-a=""rot"" title=""").Append(H("Rotate")).Append(""">").Append(Svg(16, "1.6", ROTATE)).Append("</span>")
        fb.Append("<span class=""vsep""></span>")
        fb.Append("<span class=""save"" data-a=""save"" title=""").Append(H("Save")).Append(""">").Append(Svg(16, "1.6", SAVE)).Append("<span>").Append(H("Save")).Append("</span></span>")
        fb.Append("</div></div>")

        ' ---- stage (photo, arrows, page thumbnails) ----
        fb.Append("<div id=""iv-stage"">")
        ' Hidden until the script has preloaded the photo and knows its size.
        fb.Append("<img id=""iv-pic"" alt="""" unselectable=""on"">")
        fb.Append("<div id=""iv-spin""></div>")
        ' Shown only while the body has the failed class; "Try again" reloads the same photo.
        fb.Append("<div id=""iv-err"">")
        fb.Append("<div class=""eic"">").Append(Svg(24, "1.6", ERR_IMAGE_ICO)).Append("</div>")
        fb.Append("<div>").Append(H("This picture could not be loaded.")).Append("</div>")
        fb.Append("<span class=""ret"" data-a=""retry"">").Append(H("Try again")).Append("</span>")
        fb.Append("</div>")
        ' The arrows are displayed only when the body has the multi class, that is with more than
        ' one photo.
        fb.Append("<span class=""nav prev"" data-a=""prev"" title=""").Append(H("Previous")).Append(""">").Append(Svg(18, "1.9", NAV_PREV_ICO)).Append("</span>")
        fb.Append("<span class=""nav next"" data-a=""next"" title=""").Append(H("Next")).Append(""">").Append(Svg(18, "1.9", NAV_NEXT_ICO)).Append("</span>")
        fb.Append("</div>")
        ' Filled by iv_open with one thumbnail per photo when there is more than one.
        fb.Append("<div id=""iv-thumbs""></div>")
        Return fb.ToString()
    End Function

    Private Shared Function GetStyle() As String
        ' This value is used only inside the body.dark-theme rules, so in the light theme it has
        ' no visible effect.
        Dim pageBgColor As String = "#1E1E1E" 'gray 30
        If Template.IS_DARK_THEME Then
            Dim bg As Color = Template.BACKGROUND_COLOR
            ' Formats the theme color as CSS hex, dropping alpha; for example R=30, G=30, B=30
            ' gives "#1E1E1E".
            pageBgColor = String.Format("#{0:X2}{1:X2}{2:X2}", bg.R, bg.G, bg.B)
        End If

        ' The XCData content comes back unchanged through Value, so the CSS text is returned
        ' exactly as written.
        Dim fb As New XElement("style")
        ' Body classes drive the states: loading dims the tools, hides the percentage and shows
        ' the spinner; failed shows the error block; multi shows the counter, arrows and the 66px
        ' thumbnail bar and shortens the stage by that height; grab gives the move cursor. The
        ' stage starts at 49px, the toolbar's height.
        fb.Add(New XCData("
*{box-sizing:border-box;-ms-user-select:none;user-select:none}
html,body{margin:0;padding:0;width:100%;height:100%;overflow:hidden}
body{background-color:#f3f5f8;color:#1f2329;font-family:""Segoe UI"",Tahoma,Arial,sans-serif;font-size:12px;cursor:default}
svg{display:inline-block;overflow:hidden}
#iv-top{position:absolute;left:0;top:0;right:0;height:49px;background-color:#fff;border-bottom:1px solid #e6e8ec;z-index:5}
#iv-cnt{display:none;position:absolute;left:14px;top:12px;height:24px;line-height:24px;padding:0 11px;border-radius:12px;background-color:#eef1f5;color:#4a505a;font-weight:600;white-space:nowrap}
body.multi #iv-cnt{display:block}
#iv-tools{position:absolute;right:10px;top:8px;height:32px;line-height:32px;white-space:nowrap}
.bt{display:inline-block;vertical-align:top;width:32px;height:32px;margin:0 1px;border-radius:16px;background-color:transparent;color:#5c6169;cursor:pointer;line-height:0}
.bt svg{display:block;margin:8px auto 0}
.bt:hover{background-color:#eef1f5;color:#1A88CE}
.pct{display:inline-block;vertical-align:top;min-width:46px;height:24px;line-height:24px;margin-top:4px;padding:0 4px;border-radius:12px;text-align:center;color:#4a505a;cursor:pointer}
.pct:hover{background-color:#eef1f5}
.vsep{display:inline-block;vertical-align:top;width:1px;height:18px;margin:7px 6px 0;background-color:#e1e4e9}
.save{display:inline-block;vertical-align:top;height:30px;line-height:30px;margin:1px 0 0 2px;padding:0 14px 0 11px;border-radius:15px;background-color:#1A88CE;color:#fff;font-weight:600;cursor:pointer}
.save svg{vertical-align:top;margin:7px 6px 0 0}
.save span{vertical-align:top}
.save:hover{background-color:#1578b8}
body.loading #iv-tools .bt, body.failed #iv-tools .bt{opacity:.35;cursor:default;background-color:transparent;color:#5c6169}
body.loading #iv-pct, body.failed #iv-pct{visibility:hidden}
body.loading #iv-tools .save, body.failed #iv-tools .save{background-color:#9cc9e8;cursor:default}
#iv-stage{position:absolute;left:0;right:0;top:49px;bottom:0;overflow:hidden}
body.multi #iv-stage{bottom:66px}
body.grab #iv-stage{cursor:move}
#iv-pic{display:none;position:absolute;left:0;top:0;max-width:none;max-height:none;border:0;border-radius:8px;box-shadow:0 6px 24px rgba(16,24,40,.18);-ms-interpolation-mode:bicubic;transition:transform .15s}
#iv-pic.still{transition:none}
.nav{display:none;position:absolute;top:50%;width:40px;height:40px;margin-top:-20px;border-radius:20px;background-color:#fff;color:#5c6169;box-shadow:0 2px 10px rgba(16,24,40,.18);cursor:pointer;z-index:3;line-height:0}
.nav svg{display:block;margin:11px auto 0}
.nav:hover{color:#1A88CE}
.nav.prev{left:14px}
.nav.next{right:14px}
body.multi .nav{display:block}
#iv-thumbs{display:none;position:absolute;left:0;right:0;bottom:0;height:66px;padding:10px 12px 0;background-color:#fff;border-top:1px solid #e6e8ec;white-space:nowrap;overflow:hidden;text-align:center;font-size:0}
body.multi #iv-thumbs{display:block}
.th{display:inline-block;width:46px;height:46px;margin:0 4px;border:2px solid transparent;border-radius:7px;background-color:#e8ebf0;background-repeat:no-repeat;background-position:center center;background-size:cover;cursor:pointer;opacity:.75}
.th:hover{opacity:.95}
.th.on{border-color:#1A88CE;opacity:1}
#iv-spin{display:none;position:absolute;left:50%;top:50%;width:34px;height:34px;margin:-17px 0 0 -17px;border-radius:50%;border:3px solid rgba(127,127,127,.25);border-top-color:#1A88CE;animation:ivspin .8s linear infinite}
@keyframes ivspin{from{transform:rotate(0deg)}to{transform:rotate(360deg)}}
body.loading #iv-spin{display:block}
#iv-err{display:none;position:absolute;left:0;right:0;top:50%;margin-top:-58px;text-align:center;font-size:13px;color:#5c6169}
body.failed #iv-err{display:block}
#iv-err .eic{display:inline-block;width:52px;height:52px;margin-bottom:10px;border-radius:26px;background-color:#e8ebf0;color:#8a8f99;line-height:0}
#iv-err .eic svg{display:block;margin:14px auto 0}
#iv-err .ret{display:inline-block;margin-top:10px;font-size:12px;font-weight:600;color:#1A88CE;cursor:pointer}
#iv-err .ret:hover{text-decoration:underline}
body.dark-theme{background-color:#161617;color:#d4d4d4}
body.dark-theme #iv-top{background-color:" & pageBgColor & ";border-bottom-color:#2c2c2f}
body.dark-theme #iv-cnt{background-color:rgba(255,255,255,.08);color:#c9ced8}
body.dark-theme .bt{color:#b4bac4}
body.dark-theme .bt:hover{background-color:rgba(255,255,255,.08);color:#4BA5FF}
body.dark-theme .pct{color:#c9ced8}
body.dark-theme .pct:hover{background-color:rgba(255,255,255,.08)}
body.dark-theme .vsep{background-color:#3a3a3e}
body.dark-theme.loading #iv-tools .bt, body.dark-theme.failed #iv-tools .bt{background-color:transparent;color:#b4bac4}
body.dark-theme.loading #iv-tools .save, body.dark-theme.failed #iv-tools .save{background-color:#2c4a60;color:rgba(255,255,255,.5)}
body.dark-theme #iv-pic{box-shadow:0 6px 24px rgba(0,0,0,.6)}
body.dark-theme .nav{background-color:#2b2b2e;color:#c9ced8;border:1px solid rgba(255,255,255,.12);box-shadow:0 2px 10px rgba(0,0,0,.5)}
body.dark-theme .nav svg{margin-top:10px}
body.dark-theme .nav:hover{color:#4BA5FF}
body.dark-theme #iv-thumbs{background-color:" & pageBgColor & ";border-top-color:#2c2c2f}
body.dark-theme .th{background-color:#2b2b2e}
body.dark-theme .th.on{border-color:#4BA5FF}
body.dark-theme #iv-err{color:#b4bac4}
body.dark-theme #iv-err .eic{background-color:rgba(255,255,255,.07);color:#8d929b}
body.dark-theme #iv-err .ret{color:#4BA5FF}
"))
        Return fb.Value
    End Function

    ''' <summary>
    ''' State lives in IV: zoom null means fit mode, rot is the total rotation in degrees, px/py is
    ''' the pan offset from the stage centre, and token counts loads. ivGo wraps the index as ((i %
    ''' n) + n) % n, so with 3 photos -1 gives 2 and 3 gives 0, and it resets zoom, rotation and
    ''' pan. ivLoad preloads into a separate Image object; its handlers return if the token changed,
    ''' so a slow earlier photo cannot replace the current one.
    ''' </summary>
    Private Shared Function GetJS() As String
        ' ivFit leaves 66px per side with arrows (26 without) and 52px vertically, never exceeds 1
        ' and never drops below 0.01; for example an 800x500 stage with one 2000x1000 photo gives
        ' min(748/2000, 448/1000, 1) = 0.374. ivLayout sizes the img unrotated and rotates it with
        ' a CSS transform, so its bounds use swapped dimensions at 90 or 270 degrees; pan is
        ' clamped to half the overflow plus 12px, and grab is set only when the photo overflows.
        Dim fb As New XElement("script")
        ' ivZoomTo keeps the stage point m fixed with px = m - (m - px) * z / s, limits z to
        ' between min(fit, 0.1) and 4, and returns to fit mode within 0.001 of the fit scale.
        ' ivZoomStep adds the fit scale to the fixed steps and takes the next larger or smaller
        ' one, so from 0.374 zoom in gives 0.5 and zoom out gives 0.25. Navigation and retry work
        ' while a photo is loading or failed; zoom, rotate and save wait until one is loaded.
        fb.Add(New XCData("
var IV = { urls: [], idx: 0, zoom: null, rot: 0, px: 0, py: 0, w: 0, h: 0, ok: false, token: 0, drag: null };
var IV_STEPS = [0.1, 0.25, 0.5, 0.75, 1, 1.5, 2, 3, 4];
function $id(id) { return document.getElementById(id); }
function on(el, ev, fn) { if (el.addEventListener) el.addEventListener(ev, fn, false); else el.attachEvent('on' + ev, fn); }
function hasC(el, c) { return (' ' + el.className + ' ').indexOf(' ' + c + ' ') >= 0; }
function setC(el, c, add) {
  var has = hasC(el, c);
  if (add && !has) el.className = el.className ? el.className + ' ' + c : c;
  else if (!add && has) el.className = (' ' + el.className + ' ').replace(' ' + c + ' ', ' ').replace(/^\s+|\s+$/g, '');
}
function setText(el, s) { if ('textContent' in el) el.textContent = s; else el.innerText = s; }
function ivhost(name, a) {
  try { var h = window.external; if (arguments.length > 1) h[name](a); else h[name](); } catch (e) { }
}
function noDefault(e) { if (e.preventDefault) e.preventDefault(); e.returnValue = false; return false; }

/* host: the post's photos (comma separated) and the one to show first */
function iv_open(list, index) {
  var parts = String(list || '').split(','), i, u, d, box = $id('iv-thumbs');
  IV.urls = [];
  for (i = 0; i < parts.length; i++) { u = parts[i].replace(/^\s+|\s+$/g, ''); if (u) IV.urls.push(u); }
  if (!IV.urls.length) return;
  setC(document.body, 'multi', IV.urls.length > 1);
  box.innerHTML = '';
  if (IV.urls.length > 1) {
    for (i = 0; i < IV.urls.length; i++) {
      d = document.createElement('div');
      d.className = 'th';
      d.setAttribute('data-a', 'go');
      d.setAttribute('data-i', String(i));
      d.style.backgroundImage = 'url(""' + IV.urls[i].replace(/""/g, '%22') + '"")';
      box.appendChild(d);
    }
  }
  ivGo(parseInt(index, 10) || 0);
  try { window.focus(); } catch (e) { }
}
function ivGo(i) {
  var n = IV.urls.length, k, ths = $id('iv-thumbs').children;
  if (!n) return;
  IV.idx = ((i % n) + n) % n;
  IV.zoom = null; IV.rot = 0; IV.px = 0; IV.py = 0;
  setText($id('iv-cnt'), (document.body.getAttribute('data-of') || '{0} of {1}').replace('{0}', IV.idx + 1).replace('{1}', n));
  for (k = 0; k < ths.length; k++) setC(ths[k], 'on', k === IV.idx);
  ivThumbInView();
  ivLoad();
}
function ivThumbInView() {
  var box = $id('iv-thumbs'), el = box.children[IV.idx], l, r;
  if (!el) return;
  l = el.offsetLeft; r = l + el.offsetWidth;
  if (l - 12 < box.scrollLeft) box.scrollLeft = l - 12;
  else if (r + 12 > box.scrollLeft + box.clientWidth) box.scrollLeft = r + 12 - box.clientWidth;
}
/* preload, so the size is known before the photo is shown, and a failure shows the message */
function ivLoad() {
  var t = ++IV.token, url = IV.urls[IV.idx], pic = $id('iv-pic'), b = document.body, im = new Image();
  IV.ok = false;
  pic.style.display = 'none';
  setC(b, 'failed', false);
  setC(b, 'grab', false);
  setC(b, 'loading', true);
  im.onload = function () {
    if (t !== IV.token) return;
    IV.w = im.naturalWidth || im.width; IV.h = im.naturalHeight || im.height;
    if (!IV.w || !IV.h) { im.onerror(); return; }
    IV.ok = true;
    setC(b, 'loading', false);
    pic.src = url;
    pic.style.display = 'block';
    ivLayout(true);
  };
  im.onerror = function () {
    if (t !== IV.token) return;
    setC(b, 'loading', false);
    setC(b, 'failed', true);
  };
  im.src = url;
}
function ivDims() { return IV.rot % 180 ? { w: IV.h, h: IV.w } : { w: IV.w, h: IV.h }; }
/* fitted to the stage, never above 100%; with arrows the photo keeps clear of them */
function ivFit() {
  var st = $id('iv-stage'), d = ivDims(), padX = IV.urls.length > 1 ? 66 : 26;
  var f = Math.min((st.clientWidth - 2 * padX) / d.w, (st.clientHeight - 52) / d.h, 1);
  return f > 0.01 ? f : 0.01;
}
function ivScale() { return IV.zoom === null ? ivFit() : IV.zoom; }
function ivLayout(still) {
  if (!IV.ok) return;
  var st = $id('iv-stage'), pic = $id('iv-pic'), sw = st.clientWidth, sh = st.clientHeight, sc = ivScale(), d = ivDims();
  var vw = d.w * sc, vh = d.h * sc, mx = vw > sw ? (vw - sw) / 2 + 12 : 0, my = vh > sh ? (vh - sh) / 2 + 12 : 0;
  var w = IV.w * sc, h = IV.h * sc, tf = 'rotate(' + IV.rot + 'deg)';
  IV.px = Math.max(-mx, Math.min(mx, IV.px)); IV.py = Math.max(-my, Math.min(my, IV.py));
  setC(pic, 'still', !!still);
  pic.style.width = Math.round(w) + 'px'; pic.style.height = Math.round(h) + 'px';
  pic.style.left = Math.round(sw / 2 - w / 2 + IV.px) + 'px';
  pic.style.top = Math.round(sh / 2 - h / 2 + IV.py) + 'px';
  pic.style.msTransform = tf; pic.style.transform = tf;
  setText($id('iv-pct'), Math.round(sc * 100) + '%');
  setC(document.body, 'grab', vw > sw + 1 || vh > sh + 1);
}
/* m = the stage point that stays put (the mouse), else the centre */
function ivZoomTo(z, m) {
  if (!IV.ok) return;
  var f = ivFit(), s = ivScale(), mx = m ? m.x : 0, my = m ? m.y : 0;
  z = Math.max(Math.min(f, 0.1), Math.min(4, z));
  if (Math.abs(z - f) < 0.001) { IV.zoom = null; IV.px = 0; IV.py = 0; }
  else { IV.px = mx - (mx - IV.px) * z / s; IV.py = my - (my - IV.py) * z / s; IV.zoom = z; }
  ivLayout(true);
}
function ivZoomStep(dir, m) {
  var s = ivScale(), steps = IV_STEPS.concat([ivFit()]).sort(function (a, b) { return a - b; }), i, z = null;
  if (dir > 0) { for (i = 0; i < steps.length; i++) if (steps[i] > s + 0.001) { z = steps[i]; break; } if (z === null) z = 4; }
  else { for (i = steps.length - 1; i >= 0; i--) if (steps[i] < s - 0.001) { z = steps[i]; break; } if (z === null) z = steps[0]; }
  ivZoomTo(z, m);
}
function ivAct(a, el) {
  var i;
  switch (a) {
    case 'prev': ivGo(IV.idx - 1); return;
    case 'next': ivGo(IV.idx + 1); return;
    case 'go': i = parseInt(el.getAttribute('data-i'), 10) || 0; if (i !== IV.idx) ivGo(i); return;
    case 'retry': ivLoad(); return;
  }
  if (!IV.ok) return;
  switch (a) {
    case 'zin': ivZoomStep(1); break;
    case 'zout': ivZoomStep(-1); break;
    case 'fit': IV.zoom = null; IV.px = 0; IV.py = 0; ivLayout(true); break;
    case 'one': ivZoomTo(1); break;
    case 'rot': IV.rot += 90; IV.zoom = null; IV.px = 0; IV.py = 0; ivLayout(false); break;
    case 'save': ivhost('save', IV.urls[IV.idx]); break;
  }
}

/* ---------- events ---------- */
function ivFind(el) {
  while (el && el.nodeType === 1) { if (el.getAttribute('data-a')) return el; el = el.parentNode; }
  return null;
}
function ivInStage(el) {
  while (el && el.nodeType === 1) { if (el.id === 'iv-stage') return true; el = el.parentNode; }
  return false;
}
function ivMouse(e) {
  var r = $id('iv-stage').getBoundingClientRect();
  return { x: e.clientX - r.left - (r.right - r.left) / 2, y: e.clientY - r.top - (r.bottom - r.top) / 2 };
}
function ivEndDrag() {
  if (!IV.drag) return;
  IV.drag = null;
  setC(document.body, 'grabbing', false);
  var st = $id('iv-stage');
  if (st.releaseCapture) st.releaseCapture();
}
on(document, 'click', function (e) {
  var el = ivFind(e.target || e.srcElement);
  if (el) ivAct(el.getAttribute('data-a'), el);
});
on(document, 'dblclick', function (e) {
  var t = e.target || e.srcElement;
  if (!IV.ok || ivFind(t) || !ivInStage(t)) return;
  if (IV.zoom === null) ivZoomTo(1, ivMouse(e));
  else { IV.zoom = null; IV.px = 0; IV.py = 0; ivLayout(true); }
});
on(document, 'mousewheel', function (e) {
  if (!IV.ok || !ivInStage(e.target || e.srcElement)) return;
  ivZoomStep(e.wheelDelta > 0 ? 1 : -1, ivMouse(e));
  return noDefault(e);
});
on(document, 'mousedown', function (e) {
  var t = e.target || e.srcElement, st = $id('iv-stage');
  if (!IV.ok || e.button !== 0 || !hasC(document.body, 'grab') || ivFind(t) || !ivInStage(t)) return;
  IV.drag = { x: e.clientX, y: e.clientY, px: IV.px, py: IV.py };
  setC(document.body, 'grabbing', true);
  if (st.setCapture) st.setCapture();
  return noDefault(e);
});
on(document, 'mousemove', function (e) {
  if (!IV.drag) return;
  IV.px = IV.drag.px + e.clientX - IV.drag.x;
  IV.py = IV.drag.py + e.clientY - IV.drag.y;
  ivLayout(true);
});
on(document, 'mouseup', ivEndDrag);
on(document, 'losecapture', ivEndDrag);
on(document, 'dragstart', noDefault);
on(document, 'selectstart', noDefault);
/* right-click on the photo or a thumbnail: the host's Save Image menu */
on(document, 'contextmenu', function (e) {
  var t = e.target || e.srcElement, el = ivFind(t), url = '';
  if (t && t.id === 'iv-pic' && IV.ok) url = IV.urls[IV.idx];
  else if (el && el.getAttribute('data-a') === 'go') url = IV.urls[parseInt(el.getAttribute('data-i'), 10)] || '';
  if (url) ivhost('menu', url);
  return noDefault(e);
});
on(document, 'keydown', function (e) {
  var k = e.keyCode, multi = IV.urls.length > 1;
  if (e.ctrlKey || e.altKey) return;
  if (k === 37 && multi) ivGo(IV.idx - 1);
  else if (k === 39 && multi) ivGo(IV.idx + 1);
  else if (k === 107 || k === 187) ivAct('zin');
  else if (k === 109 || k === 189) ivAct('zout');
  else if (k === 48 || k === 96) ivAct('fit');
  else if (k === 27) ivhost('close');
  else return;
  return noDefault(e);
});
on(window, 'resize', function () { ivLayout(true); });
"))
        ' Returns the script text itself, which GetDocument places inside the script element
        ' without any escaping.
        Return fb.Value
    End Function

#End Region

End Class
