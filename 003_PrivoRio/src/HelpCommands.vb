' Shows an HTML help fragment in an embedded web browser as a small popup that draws its own
' light-blue rounded outline and closes itself on Escape or when it loses activation. The
' constructor wires the Load handler, which writes an empty page and hooks keypresses in its DOM.
' LoadHelpCommands then replaces the page body with the caller's HTML. Most close paths go through
' StartTimer, which starts a 10 ms Windows Forms timer. Its first tick stops the timer and closes
' and disposes the form, so the close runs after the triggering event returns.
Imports System.Drawing.Drawing2D
Imports mshtml

Public Class HelpCommands

    ''' <summary>
    ''' Non-null only while a close is pending; StartTimer checks it, so repeated triggers such as
    ''' Deactivate plus Escape create a single timer.
    ''' </summary>
    Private _closeTimer As Timer

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf HelpCommands_Load
    End Sub

    Private Sub HelpCommands_Deactivate(sender As Object, e As System.EventArgs) Handles Me.Deactivate
        'just close the form
        StartTimer()
    End Sub
    ''' <summary>
    ''' Receives keypress events from the page DOM hooked in HelpCommands_Load, which the form's own
    ''' key handlers do not see.
    ''' </summary>
    Private Function webHelp_onkeypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
        If pEvtObj.keyCode = Keys.Escape Then
            StartTimer()
            Return False
        End If
    End Function

    Private Sub HelpCommands_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Using pen = New Pen(Color.LightBlue, 1)
            ' The corner size comes from the fixed 12-pixel values inside DrawRoundedRectangle,
            ' not from the last argument.
            DrawRoundedRectangle(e.Graphics, pen, Me.ClientRectangle, 2) 'g, myPen, box view, radius
        End Using
    End Sub

    Private Sub HelpCommands_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (e.KeyCode = Keys.Escape) Then
            ' Unlike the other Escape paths, this one closes and disposes at once instead of going
            ' through the timer.
            CloseWindow()

        End If
    End Sub
    Private Sub CloseWindow()
        Me.Close()
        Me.Dispose()
    End Sub

    Public Sub LoadHelpCommands(helps As String)
        ' Assigning InnerHtml replaces the whole body, so each call discards the previous help
        ' text.
        webHelp.Document.Body.InnerHtml = helps
    End Sub

    Private Sub webHelp_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webHelp.PreviewKeyDown
        If (e.KeyCode = Keys.Escape) Then
            StartTimer()

        End If
    End Sub
    ''' <summary>
    ''' Draws four 12x12 corner arcs and four edges inset by half the corner size so they meet the
    ''' arcs. For a 200x100 client area, the top-right arc starts at x=188, the top edge runs from
    ''' x=5 to 194, and the right edge sits at x=199 from y=6 to 93.
    ''' </summary>
    Private Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal pen As Pen, ByVal rect As Rectangle, ByVal radius As Integer)
        Dim horRadius As Integer = 12 '微調數字為12
        Dim verRadius As Integer = 12
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim startAngle As Integer = 270
        Dim sweepAngle As Integer = -90

        '開始畫, 在這一行之前也需要設置物件的顏色, 寬度
            g.DrawArc(pen, x, y, horRadius, verRadius - 1, startAngle, sweepAngle)

            ' Corners are placed from Width and Height while the edges use Right and Bottom, so
            ' both agree only for a rectangle at the origin, such as ClientRectangle.
            x = rect.Width - horRadius
            y = 0
            startAngle = 270
            sweepAngle = 90
            g.DrawArc(pen, x, y, horRadius - 1, verRadius, startAngle, sweepAngle)
            x = rect.Width - horRadius
            y = rect.Height - verRadius
            startAngle = 0
            sweepAngle = 90
            g.DrawArc(pen, x, y, horRadius - 1, verRadius - 1, startAngle, sweepAngle)
            x = 0
            y = rect.Height - verRadius
            startAngle = 90
            sweepAngle = 90
            g.DrawArc(pen, x, y, horRadius, verRadius - 1, startAngle, sweepAngle)
            g.DrawLine(pen, horRadius \ 2 - 1, 0, rect.Right - horRadius \ 2, 0)
            g.DrawLine(pen, rect.Right - 1, verRadius \ 2, rect.Right - 1, rect.Bottom - verRadius \ 2 - 1)
            g.DrawLine(pen, horRadius \ 2 - 1, rect.Bottom - 1, rect.Right - horRadius \ 2, rect.Bottom - 1)
            g.DrawLine(pen, 0, verRadius \ 2, 0, rect.Bottom - verRadius \ 2 - 1)



    End Sub
    Public Sub StartTimer()
        If _closeTimer Is Nothing Then
            ' Setting Enabled in the initializer starts the timer immediately.
            _closeTimer = New Timer() With {.Enabled = True, .Interval = 10}
            AddHandler _closeTimer.Tick, AddressOf TimerElapsed

        End If
    End Sub
    Public Sub EndTimer()
        If Not (_closeTimer Is Nothing) Then
            _closeTimer.Enabled = False
            _closeTimer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' AddHandler accepts this parameterless method for Tick through Visual Basic's relaxed
    ''' delegate conversion.
    ''' </summary>
    Private Sub TimerElapsed()
        ' The timer is stopped and released before the form is disposed, so no further tick
        ' reaches a disposed form.
        EndTimer()
        Disposeform()
    End Sub
    Private Sub Disposeform()
        Me.Close()
        Me.Dispose()

    End Sub
    ''' <summary>An empty help page (LoadHelpCommands fills its body); Escape in it closes the window.</summary>
    Private Sub HelpCommands_Load(sender As Object, e As EventArgs)
        Try
            webHelp.DocumentText = "<html><body></body></html>"
            ' If Document is null or the DOM does not cast to the mshtml event interface, no
            ' keypress hook is added, and Escape is then caught only through PreviewKeyDown.
            Dim doc = TryCast(If(webHelp.Document Is Nothing, Nothing, webHelp.Document.DomDocument), HTMLDocumentEvents2_Event)
            If doc IsNot Nothing Then AddHandler doc.onkeypress, AddressOf webHelp_onkeypress
        Catch ex As Exception
            ' Failures are passed to LogData and swallowed, so the form still opens.
            LogData(ex)
        End Try
    End Sub

End Class
