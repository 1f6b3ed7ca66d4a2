Imports System.Web.Script.Serialization
Imports OM.Common

Public Class OfficeWallApi
    Implements IWallPlugin

    ReadOnly _script As WallApiScriptHelper
    Private _isLoaded As Boolean
    Private _isReady As Boolean
    ReadOnly _cover As New Panel With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Each write restarts this check.
    ''' </summary>
    ReadOnly _startTimer As New Timer With {.Interval = START_CHECK_MS}
    Private _writes As Integer
    Private _blankChecks As Integer

    'How soon, after a write, is a page that still holds no content treated as
    'a lost write, and how many writes do we try before we give up?
    Private Const START_CHECK_MS As Integer = 1500
    ''' <summary>
    ''' A completed page must stay empty for two ticks in a row before it is written again. With
    ''' 1500 ms ticks, that is at least 3000 ms of loaded time. After the third write it stops
    ''' trying.
    ''' </summary>
    Private Const MAX_WRITES As Integer = 3

    Public Sub New()
        'Required for Windows Form Designer support
        InitializeComponent()
        Me.Name = "OutputWall"
        Me.PluginName = Me.Name
        'Set form padding
        Me.WindowPadding = Me.Padding
        SetFrameColor()
        'The page calls the host code through this helper class,
        'registered as the page's external object
        _script = New WallApiScriptHelper(Me)
        AddHandler webOutputPlugin.DocumentCompleted, AddressOf webOutputPlugin_DocumentCompleted
        AddHandler webOutputPlugin.Navigating, AddressOf webOutputPlugin_Navigating
        AddHandler webOutputPlugin.NewWindow, AddressOf webOutputPlugin_NewWindow
        ' The cover hides the browser from the first write until the page has been started, so a
        ' half-written page is never shown.
        Controls.Add(_cover)
        _cover.BringToFront()
        AddHandler _startTimer.Tick, AddressOf StartTimer_Tick
    End Sub

    Private Sub OfficeWallApi_Load(sender As Object, e As EventArgs) Handles Me.Load
        'This enables capture all key combinations for this Form
        Me.KeyPreview = True
        If Not TopLevel Then ShowBorder(False)
        webOutputPlugin.ObjectForScripting = _script
        SetFrameColor()
        AddHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
    End Sub

    Private Sub SetFrameColor()
        Try
            If IsDisposed Then Exit Sub
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(AddressOf SetFrameColor))
            Else
                'The page draws with its own body color, so the cover hiding a
                'blank page must match that same color
                _cover.BackColor = WallApiHtml.GetPageBackColor()
                If OM.Common.Template.IS_DARK_THEME Then
                    SetBGColor(True, OM.Common.Template.ACTIVE_BG_COLOR, OM.Common.Template.INACTIVE_BG_COLOR, "")
                Else
                    SetBGColor(False, Color.FromArgb(49, 140, 231), ColorTranslator.FromHtml("#609ED5"), "")
                    pnlTitlebar.BackColor = Color.Transparent
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OfficeWallApi_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' This is a shared event. Leaving the handler attached would keep calling into a closed
        ' form.
        RemoveHandler OM.Common.Template.OnThemeChange, AddressOf OnThemeChange
        _startTimer.Stop()
    End Sub

    Sub LoadWall(Optional isClearCache As Boolean = True, Optional argument As String = "") Implements IWallPlugin.LoadWall
        Try
            ' Later calls do nothing once the wall is loaded. RefreshUrl clears _isLoaded to force
            ' a fresh write.
            If ServerPluginServices.GetServerPlugin("Output Wall") Is Nothing OrElse _isLoaded Then Exit Sub
            'In case the IE crashed, it won't catch up with all events and onload not get triggered. Thus we need to set the scripting object here again.
            If webOutputPlugin.ObjectForScripting Is Nothing Then
                webOutputPlugin.ObjectForScripting = _script
            End If
            _isLoaded = True
            ' Each load gets its own MAX_WRITES attempts.
            _writes = 0
            WritePage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub WritePage()
        'Every write starts the page from the top. Even a write of the same data.
        _isReady = False
        ' This counts every write, including rewrites from the start check, toward MAX_WRITES.
        _writes += 1
        _blankChecks = 0
        _cover.Visible = True
        _cover.BringToFront()
        'Watch for a write that simply held no content when it stopped
        _startTimer.Stop()
        _startTimer.Start()
        webOutputPlugin.DocumentText = WallApiHtml.GetDocument()
    End Sub

    Friend Sub StartPage()
        'Once a fresh page is written, hand it its init data. From then on
        'it is safe to call the page.
        Try
            ' Both DocumentCompleted and the start check call this, and each write can complete
            ' more than once. The _isReady test makes sure the page is initialised once per write.
            If _isReady OrElse Not _isLoaded OrElse IsDisposed Then Exit Sub
            If Not IsPageWritten() Then Exit Sub 'Page not ready, probably because of an IE crash.
            ' The data is built before _isReady is set. If building it throws, the page stays not
            ' ready and the cover stays up.
            Dim init As String = GetInitJson()
            ' This is set before wl_init runs, so a nested DocumentCompleted cannot start the page
            ' a second time.
            _isReady = True
            _startTimer.Stop()
            CallScript("wl_init", init)
            If IsHandleCreated Then
                ' The cover is hidden on a later message, after the init call has run.
                BeginInvoke(New MethodInvoker(AddressOf HideCover))
            Else
                HideCover()
            End If
        Catch ex As Exception
            _startTimer.Stop()
            LogData("OfficeWallApi.StartPage", ex)
        End Try
    End Sub

    Private Sub HideCover()
        ' This is checked again because a rewrite may have happened before this queued call ran.
        If _isReady AndAlso Not IsDisposed Then
            _cover.Visible = False
        End If
    End Sub

    Private Function IsPageWritten() As Boolean
        'Yes if the element holder is there and the document is past being set up.
        Dim doc As HtmlDocument = webOutputPlugin.Document
        ' The document must both contain this element and be at least interactive. An empty or
        ' half-written document fails either test.
        If doc Is Nothing OrElse doc.GetElementById("wl-scroll") Is Nothing Then Return False
        Dim state As String = DirectCast(doc.DomDocument, mshtml.IHTMLDocument2).readyState
        Return state = "interactive" OrElse state = "complete"
    End Function

    Private Sub StartTimer_Tick(sender As Object, e As EventArgs)
        'Writing the page fails from time to time. If the page still did not start
        'and holds no content on checking, the write was lost, and the page has
        'to be written again
        Try
            If _isReady OrElse Not _isLoaded OrElse IsDisposed Then
                _startTimer.Stop()
                Exit Sub
            End If
            If IsPageWritten() Then
                'DocumentCompleted did not start the page
                LogData("OfficeWallApi: page started by the start check")
                StartPage()
                Exit Sub
            End If
            Dim doc As HtmlDocument = webOutputPlugin.Document
            If webOutputPlugin.IsBusy OrElse webOutputPlugin.ReadyState <> WebBrowserReadyState.Complete OrElse doc Is Nothing Then
                ' Only consecutive ticks that find a completed, empty page count as blank checks.
                _blankChecks = 0 'The page is still loading, reset the checks
                Exit Sub
            End If
            'Completed but still empty. Could be a lost write or a slow start. Two checks.
            _blankChecks += 1
            If _blankChecks < 2 Then Exit Sub
            If _writes >= MAX_WRITES Then
                'Gave up, free the check
                _startTimer.Stop()
                ' The cover stays visible from here on, because _isReady is still false.
                LogData(String.Format("OfficeWallApi: page not written after {0} writes ({1})", _writes, webOutputPlugin.Url))
                Exit Sub
            End If
            LogData(String.Format("OfficeWallApi: page not written ({0}), writing it again", webOutputPlugin.Url))
            WritePage()
        Catch ex As Exception
            LogData("OfficeWallApi.StartTimer_Tick", ex)
        End Try
    End Sub

    Public Overrides Sub RefreshUrl()
        Try
            _isLoaded = False
            LoadWall(True, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub webOutputPlugin_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs)
        StartPage()
    End Sub

    Private Function GetInitJson() As String
        'Do not build this with string concatenation. We create JSON object to allow any future data insertion.
        Dim data As New Dictionary(Of String, Object)
        data("me") = ExClient.Client().UserId.ToString()
        data("name") = ExClient.Client().Username
        data("role") = WallApi.UserRole
        data("api") = WallApi.GetApiBase()
        data("wall") = WallApi.GetWallRoot()
        data("site") = WallApi.GetSiteRoot()
        data("entity") = WallApi.EntityId
        data("standalone") = Me.TopLevel
        Return New JavaScriptSerializer().Serialize(data)
    End Function

    Private Sub webOutputPlugin_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs)
        'Prevent link clicks from navigating, instead open them through the script helper
        Try
            If e.Url Is Nothing Then Exit Sub
            Dim url As String = e.Url.ToString()
            ' Setting DocumentText navigates to about:blank. Cancelling that would stop the page
            ' from being written.
            If url.StartsWith("about:", StringComparison.OrdinalIgnoreCase) Then Exit Sub
            e.Cancel = True
            _script.openlink(url)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub webOutputPlugin_NewWindow(sender As Object, e As System.ComponentModel.CancelEventArgs)
        e.Cancel = True 'A page containing a link without target= (or _blank) tries opening a window.
    End Sub

    Private Sub OnThemeChange()
        Try
            SetFrameColor()
            ' The frame follows the theme at once. The page is only told once it has been started.
            If IsDisposed OrElse Not _isReady Then Exit Sub
            ' Booleans reach the page as the strings "true" or "false", not "True" or "False".
            CallScript("wl_settheme", OM.Common.Template.IS_DARK_THEME.ToString().ToLower(), WallApiHtml.GetThemeCSS())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OfficeWallApi_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        'Tell a ready page that it is shown
        If Me.Visible AndAlso _isReady Then
            CallScript("wl_shown")
        End If
    End Sub

    Friend Sub CallScript(name As String, ParamArray args As Object())
        'Runs the given JavaScript function in the page. Skipped when there
        'is no document
        Try
            ' DOM calls must run on the UI thread, so calls from other threads are queued there
            ' with their arguments.
            If IsDisposed OrElse Disposing Then Exit Sub
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(Sub() CallScript(name, args)))
                Exit Sub
            End If
            If webOutputPlugin.IsDisposed OrElse webOutputPlugin.Document Is Nothing Then Exit Sub
            webOutputPlugin.Document.InvokeScript(name, args)
        Catch ex As Exception
            LogData("OfficeWallApi.CallScript " & name, ex)
        End Try
    End Sub

    Friend Sub ToggleStandAlone()
        ToggleWindow()
        'Tell a ready page whether it is now standalone
        If _isReady Then
            CallScript("wl_setstandalone", Me.TopLevel.ToString().ToLower())
        End If
    End Sub

    Sub RaiseMessage(message As String) Implements IWallPlugin.RaiseMessage
        If _isReady Then
            ' The second argument is true when the wall is not the active plugin. The third is
            ' true only when this window is the foreground form and is not minimized.
            CallScript("wl_message", message, (frmMain.ActivePluginName <> "OutputWall").ToString().ToLower(), IsInFrontOfUser().ToString().ToLower())
        End If
    End Sub

    Private Function IsInFrontOfUser() As Boolean
        Try
            If IsDisposed OrElse Not Visible Then Return False
            Dim frm As Form = TryCast(TopLevelControl, Form)
            Return frm IsNot Nothing AndAlso frm.WindowState <> FormWindowState.Minimized AndAlso Form.ActiveForm Is frm
        Catch ex As Exception
            Return False
        End Try
    End Function

    Sub RaiseOnActive() Implements IWallPlugin.RaiseOnActive
        If _isReady Then
            CallScript("wl_active")
        End If
    End Sub

    Private Sub OfficeWallApi_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            ' AltGr arrives as Ctrl+Alt, so the check for no Alt leaves AltGr characters alone.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    ' These keys are matched with no action and are not suppressed, so they still
                    ' reach the page.
                    Case Keys.O, Keys.Q, Keys.U, Keys.V, Keys.S
                    Case Keys.M
                        frmMain.ChangeMailListTab() : e.SuppressKeyPress = True
                    Case Keys.P
                        frmMain.ChangeReportListTab() : e.SuppressKeyPress = True
                    Case Keys.R
                        frmMain.ChangeReminderListTab() : e.SuppressKeyPress = True
                    Case Keys.D
                        frmMain.ChangeDeskListTab() : e.SuppressKeyPress = True
                    Case Keys.E
                        frmMain.ChangeDriveListTab() : e.SuppressKeyPress = True
                    Case Keys.W
                        frmMain.ChangeWallListTab() : e.SuppressKeyPress = True
                    Case Keys.T
                        frmMain.ChangeTaskListTab() : e.SuppressKeyPress = True
                    Case Keys.N
                        frmMain.ChangeNotesListTab() : e.SuppressKeyPress = True
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
