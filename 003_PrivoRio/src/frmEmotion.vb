''' <summary>
''' EMOTIONS FORM
''' </summary>
Public Class frmEmotion

    ''' <summary>
    ''' Receives the chosen symbol in its txtSend box and supplies the popup's screen position.
    ''' </summary>
    Private fchat As ChatMaster
    Private _currentPos As Point
    ''' <summary>
    ''' Grid cell as (column, row), set by GetRectangle during each paint and read by GetEmotion, so
    ''' a click uses the cell from the most recent paint.
    ''' </summary>
    Private _selectedPos As Point
    ''' <summary>
    ''' Cell height; cell width is the literal 25 in GetRectangle.
    ''' </summary>
    Const IMG_SIZE As Integer = 26

    Private Sub frmEmotion_Load(sender As Object, ehow As EventArgs) Handles MyBase.Load

    End Sub

    Public Sub New(frm As ChatMaster)
        InitializeComponent()
        fchat = frm

        ' Position is computed from the form's own designer size, so it must run after
        ' InitializeComponent.
        Me.Location = frm.GetChatToolLocation(Me.Width, Me.Height)


    End Sub

    ''' <summary>
    ''' The Using block disposes the pen passed in, so each caller hands over a new Pen.
    ''' </summary>
    Private Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal pen As Pen, ByVal rect As Rectangle, ByVal radius As Integer)
        Dim horRadius As Integer = 12 '微調數字為12
        Dim verRadius As Integer = 12
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim startAngle As Integer = 270
        Dim sweepAngle As Integer = -90

        '開始畫, 在這一行之前也需要設置物件的顏色, 寬度
        Using pen

            '畫第一個角落
            '就是起始座標為x及y, 寬度為，高度為, startAngle表示開始之角度, sweepAngle表示循順時鐘開始多少度
            g.DrawArc(pen, x, y, horRadius, verRadius - 1, startAngle, sweepAngle)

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


        End Using
    End Sub


    Private Function turnImageToByteArray(ByVal img As Image) As Byte()
        Dim ms As New IO.MemoryStream()
        ' Encodes the image as GIF bytes in memory.
        img.Save(ms, Imaging.ImageFormat.Gif)
        Return ms.ToArray()


    End Function

    Private Sub MouseHoverLabel(sender As Object, e As EventArgs)
        Dim minimize As Label = CType(sender, Label)
        Using g As Graphics = minimize.CreateGraphics()
            ' Draws straight onto the label outside a paint pass, so the outline stays only until
            ' MouseLeaveLabel's Refresh repaints it away.
            DrawRoundedRectangle(g, New Pen(Color.LightBlue, 1), minimize.ClientRectangle, 3)
        End Using

    End Sub
    Private Sub MouseLeaveLabel(sender As Object, e As EventArgs)
        Dim minimize As Label = CType(sender, Label)
        minimize.Refresh()

    End Sub
    Private Sub frmEmotion_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        ' The instance is disposed, so a new one is needed for each use.
        Me.Hide()
        Me.Dispose()
    End Sub

    Private Sub picEmotion_Paint(sender As Object, e As PaintEventArgs) Handles picEmotion.Paint
        Try
            DrawRoundedRectangle(e.Graphics, New Pen(Color.LightBlue, 1), picEmotion.ClientRectangle, 2)
            Using selectPen As New Pen(Color.LightBlue, 1)
                ' GetRectangle also updates _selectedPos, so this paint sets the selection that
                ' the tooltip below and the Click handler use.
                GraphicsHelper.DrawRoundedRectangle(e.Graphics, selectPen, GetRectangle, 5)
            End Using

            Dim symbol As EmotionInfo = GetEmotion()
            If symbol Is Nothing Then Return
            ToolTip1.SetToolTip(picEmotion, ChangeLanguageForText(symbol.Caption))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub picEmotion_Click(sender As Object, e As EventArgs) Handles picEmotion.Click
        'initiate by user
        EMOTION_CLICK = True
        Dim emotion As EmotionInfo = GetEmotion()
        If Not fchat.txtSend.ReadOnly Then
            Dim emosi As String = emotion.Symbol
            Dim cur As Integer = fchat.txtSend.SelectionStart
            ' Inserts at the caret and moves the caret past the insertion. For text "hi" with the
            ' caret at 2 and a three-character symbol, the caret ends at 5.
            fchat.txtSend.Text = fchat.txtSend.Text.Insert(cur, emosi)
            fchat.txtSend.SelectionStart = cur + emosi.Length
        End If
        If WINDOW_VIEW = WindowViewType.Tiles Then
            EMOTION_CLICK = False
        End If
        fchat.SetSendFocus(False)
        Me.Hide()
        Me.Dispose()
    End Sub
    Private Function GetEmotion() As EmotionInfo
        ' Row-major, 1-based index with eight cells per row: cell (2,1) gives 2 + 8 + 1 = 11.
        Return Emotions.GetEmotion(_selectedPos.X + _selectedPos.Y * 8 + 1)
    End Function
    Private Sub picEmotion_MouseMove(sender As Object, e As MouseEventArgs) Handles picEmotion.MouseMove

        _currentPos = e.Location
        ' Invalidate triggers picEmotion_Paint, which recomputes the highlight and selection from
        ' this position.
        picEmotion.Invalidate()

    End Sub
    Private Function GetRectangle() As Rectangle
        Dim x As Integer = _currentPos.X
        Dim y As Integer = _currentPos.Y
        ' The mouse position maps to a 25x26 cell, and clamping gives an 8x6 grid. For mouse
        ' (60,30), the cell is (2,1) and the highlight is drawn at (55,31), shifted 5 pixels by
        ' borderShift.
        Dim unitX As Integer = x \ 25
        Dim unitY As Integer = y \ IMG_SIZE
        Dim borderShift As Integer = 5
        If unitX > 7 Then unitX = 7
        If unitY > 5 Then unitY = 5
        _selectedPos = New Point(unitX, unitY)

        x = unitX * 25
        y = unitY * IMG_SIZE
        Dim pos As New Point With {.X = x + borderShift, .Y = y + borderShift}
        Return New Rectangle(pos, New Size With {.Width = 25, .Height = IMG_SIZE})

    End Function


End Class
