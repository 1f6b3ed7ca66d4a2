' Shows an emoji picker inside an embedded WebBrowser and positions it next to a chat window, a
' log viewer or a caller-given point. The constructor stores the owning forms and placement data
' and then chooses the window location. On Load, a blank page is written once, the script bridge
' is attached, and styles and script are injected before the page's emojishow and refresh
' functions are called. A highlight cell on Panel1 follows the last mouse position. The window
' closes on deactivation, focus loss or Escape, clearing the active chat key first.
Imports mshtml
Imports OM.OMDB
Imports OM.Common

Public Class Emoji
    Dim xpvista As Boolean = False

    Private _htmlDocument As IHTMLDocument2
    Private _emojiScript As EmojiScriptHelper
    ''' <summary>
    ''' Height in pixels of one picker cell; the cell width is the literal 25 used in GetRectangle.
    ''' </summary>
    Private Const IMG_SIZE As Integer = 26

    ''' <summary>
    ''' _currentPos is the last mouse point over Panel1; _selectedPos is the column and row index
    ''' that GetRectangle derives from it.
    ''' </summary>
    Private _currentPos As Point
    Private _selectedPos As Point

    Private _fChat As ChatMaster
    Private _fViewLog As frmViewLog
    Private _fSettings As frmSettings

    Public ReadOnly Property FChat As ChatMaster
        Get
            Return _fChat
        End Get
    End Property

    Public ReadOnly Property FViewLog As frmViewLog
        Get
            Return _fViewLog
        End Get
    End Property

    Public ReadOnly Property FSettings As frmSettings
        Get
            Return _fSettings
        End Get
    End Property

    ''' <summary>
    ''' Offsets added to the chat or log browser's screen origin for reactions; when a settings form
    ''' is passed, they are used directly as the location.
    ''' </summary>
    Private _posX As Integer
    Private _posY As Integer

    Private _isMyMsg As Boolean
    Public IsReactMessage As Boolean

    Public MessageID As String
    Public MessageDate As String

    ''' <summary>
    ''' Placement has three modes: reactions go through GetChatToolLocation, a settings caller gets
    ''' posX/posY as given, and otherwise ChatMaster places the window from its size. Errors are
    ''' logged, not rethrown.
    ''' </summary>
    Public Sub New(frm As ChatMaster, Optional isReact As Boolean = False, Optional mID As String = "", Optional dt As String = "", Optional posX As Integer = 0, Optional posY As Integer = 0, Optional isMyMsg As Boolean = False, Optional fViewLog As frmViewLog = Nothing, Optional fSettings As frmSettings = Nothing)
        Try
            ' This call is required by the designer.
            InitializeComponent()
            _fChat = frm
            _fViewLog = fViewLog
            _fSettings = fSettings
            IsReactMessage = isReact
            MessageID = mID
            MessageDate = dt
            _posX = posX
            _posY = posY
            _isMyMsg = isMyMsg
            'EmojiHelper
            _emojiScript = New EmojiScriptHelper(Me)

            If isReact Then
                ' IIf evaluates both branches and passes whichever form is non-null; that form is
                ' used only when neither browser control is available.
                Me.Location = GetChatToolLocation(IIf(_fChat IsNot Nothing, _fChat, _fViewLog))
            Else
                If fSettings IsNot Nothing Then
                    Me.Location = New Point(posX, posY)
                Else
                    Me.Location = frm.GetChatToolLocation(CShort(Me.Width), CShort(Me.Height))
                End If
            End If
        Catch ex As Exception
            Call Func.LogData(ex)
        End Try
    End Sub

    Private Sub Emoji_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Me.KeyPreview = True
            webEmoji.IsWebBrowserContextMenuEnabled = False

            ' The page is built only once; if a document already exists, writing, script binding
            ' and styling are all skipped.
            If webEmoji.Document Is Nothing Then
                BrowserControlDocumentWrite()

                If webEmoji.ObjectForScripting Is Nothing Then
                    webEmoji.ObjectForScripting = _emojiScript
                End If
                AssignStyleSheet(webEmoji)

            End If
        Catch ex As Exception
            Call Func.LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            If webEmoji.Document Is Nothing Then
                ' Navigating to about:blank gives a Document to open and write into; the meta tag
                ' asks for the newest IE document mode.
                webEmoji.Navigate("about:blank")
                webEmoji.Document.OpenNew(True)
                webEmoji.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body><div id='emoji-box'></div></body></html>")
            End If
        Catch ex As Exception
            Call Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignStyleSheet(wBrowser As WebBrowser)
        Try
            Dim doc As IHTMLDocument2 = CType(wBrowser.Document.DomDocument, IHTMLDocument2)
            ' The sheet is created through the mshtml interface and cssText is set late-bound
            ' through Object.
            Dim style As Object = CType(doc.createStyleSheet("", 0), IHTMLStyleSheet2)

            style.cssText = EmojiMenu.GetStyles()

            ' The script is appended to head before InvokeScript below, so its functions exist
            ' when they are called.
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim script As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = CType(script.DomElement, IHTMLScriptElement)
            element.text = EmojiMenu.GetJavascript()
            head.AppendChild(script)

            If wBrowser.Document IsNot Nothing Then
                Dim _st As String = String.Empty
                If (_fChat IsNot Nothing) Then
                    ' Without a chat form, as with the log viewer or settings, emojishow receives
                    ' an empty string.
                    _st = _fChat._sendKey.Bare
                End If
                wBrowser.Document.InvokeScript("emojishow", New String() {_st})
                wBrowser.Document.InvokeScript("refresh")

                ' Below IE 9 the picker is replaced by a notice, set both through DocumentText and
                ' a direct Write.
                If IE_VERSION < 9 Then
                    webEmoji.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body scroll='no'><div style='overflow:hidden;text-align: center;margin-top: 60px; color: #8F8F8F;font-size:14px;font-family:Segoe UI'>Internet Explorer 9 browser is required for Smiley Picker</div></body></html>"
                    webEmoji.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body scroll='no'><div style='overflow:hidden;text-align: center;margin-top: 60px; color: #8F8F8F;font-size:14px;font-family:Segoe UI'>Internet Explorer 9 browser is required for Smiley Picker</div></body></html>")
                End If
            End If

        Catch ex As Exception
            Call Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetIEVersion(st As String)
    End Sub

    Private Sub Emoji_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            If webEmoji.Document IsNot Nothing Then
                ' Lets the page re-lay itself out for the new window size.
                webEmoji.Document.InvokeScript("refresh")
            End If
        Catch ex As Exception
            Call Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the mouse point onto a 25x26 grid, caps the column at 7 and the row at 5, records the
    ''' index and returns the cell shifted by 5 px padding. For example, (130, 70) gives column 5,
    ''' row 2, and a rectangle at (130, 57) of size 25x26.
    ''' </summary>
    Private Function GetRectangle() As Rectangle
        Dim p As Point = _currentPos
        Dim x As Integer = p.X
        Dim y As Integer = p.Y

        Dim selectedX As Integer = x \ 25
        Dim selectedY As Integer = y \ IMG_SIZE '26

        Dim padding As Integer = 5

        If selectedX > 7 Then
            selectedX = 7
        End If
        If selectedY > 5 Then
            selectedY = 5
        End If

        _selectedPos = New Point(selectedX, selectedY)

        selectedX *= 25
        selectedY *= IMG_SIZE
        Return New Rectangle(New Point(selectedX + padding, selectedY + padding), New Size() With {
            .Width = 25,
            .Height = IMG_SIZE
        })
    End Function

    ''' <summary>
    ''' MouseMove only stores the point, so the highlight moves on the next repaint.
    ''' </summary>
    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        Using borderPen As New Pen(Color.LightBlue, 1)
            GraphicsHelper.DrawRoundedRectangle(e.Graphics, borderPen, Panel1.ClientRectangle, 2)
            GraphicsHelper.DrawRoundedRectangleByAddArc(e.Graphics, borderPen, GetRectangle(), 5)
        End Using
    End Sub

    Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel1.MouseMove
        _currentPos = e.Location
    End Sub

    ''' <summary>
    ''' Clears the active key before closing, and only returns focus to the chat input when not
    ''' reacting to a message. LostFocus, Deactivate and Escape all call this.
    ''' </summary>
    Public Sub CloseEmoji()
        Try
            ActiveChatHelper.ClearActiveKey()

            Me.Close()
            Me.Dispose(True)
            If _fChat IsNot Nothing AndAlso Not IsReactMessage Then
                _fChat.webChat.Focus()
                _fChat.txtSend.Focus()
            End If
        Catch ex As Exception
            Call Func.LogData(ex)
        End Try
    End Sub

    Private Sub Emoji_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        CloseEmoji()
    End Sub

    Private Sub Emoji_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        CloseEmoji()
    End Sub

    Private Sub webEmoji_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webEmoji.PreviewKeyDown
        If e.KeyCode = Keys.Escape Then
            CloseEmoji()
        End If
    End Sub

    ''' <summary>
    ''' Uses the screen origin of the chat browser, then the log browser, then cForm. For the user's
    ''' own messages the picker sits to the left: origin 100, posX 500 and width 300 give x = 298.
    ''' Other messages place it 2 px to the right.
    ''' </summary>
    Public Function GetChatToolLocation(cForm As Form) As Point
        Dim pnt As Point = New Point()
        Try
            Dim ctrl As Control = Nothing
            If _fChat IsNot Nothing Then
                ctrl = _fChat.webChat
            ElseIf _fViewLog IsNot Nothing Then
                ctrl = _fViewLog.webViewLog
            End If

            Dim cBase As Point = If(ctrl IsNot Nothing, ctrl.PointToScreen(Point.Empty), cForm.PointToScreen(Point.Empty))

            Dim tempX As Integer = cBase.X + _posX + 2
            Dim tempY As Integer = cBase.Y + _posY

            If _isMyMsg Then
                tempX = cBase.X + _posX - Me.Width - 2
            End If

            Dim scrArea As Rectangle = Screen.FromPoint(New Point(tempX, tempY)).WorkingArea

            'Fix Right Side
            If tempX + Me.Width > scrArea.Right - 6 Then tempX = scrArea.Right - Me.Width - 6
            'Fix Left Side
            If tempX < scrArea.Left + 6 Then tempX = scrArea.Left + 6
            'Fix Top Side
            If tempY < scrArea.Top + 6 Then tempY = scrArea.Top + 6

            pnt.X = tempX
            pnt.Y = tempY
        Catch ex As Exception

        End Try
        ' After an exception, whatever pnt holds is returned, which is (0, 0) if it failed before
        ' assignment.
        Return pnt
    End Function
End Class
