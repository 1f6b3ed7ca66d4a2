Namespace Common
    ''' <summary>
    ''' A borderless text box (TBox) in a rounded frame, with a watermark while empty, an optional
    ''' search glyph on the left and an optional clear (x) button on the right.
    ''' </summary>
    Public Class FlatRoundedTextBox
        Inherits UserControl

        Private ReadOnly _tbox As TextBox
        Private ReadOnly _lblWaterMark As Label
        Private ReadOnly _lblClose As Label
        Private ReadOnly _lblSearch As Label
        Private _showCloseIcon As Boolean
        Private _showSearchIcon As Boolean

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            _tbox = New TextBox() With {.BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill}
            _lblWaterMark = New Label() With {.AutoSize = False, .Dock = DockStyle.Fill, .ForeColor = Color.Gray, .TextAlign = ContentAlignment.MiddleLeft, .Cursor = Cursors.IBeam}
            _lblClose = New Label() With {.Text = "x", .Dock = DockStyle.Right, .Width = 16, .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand, .ForeColor = Color.Gray, .Visible = False}
            _lblSearch = New Label() With {.Dock = DockStyle.Left, .Width = 18, .Visible = False}
            Padding = New Padding(6, 4, 6, 4)
            Controls.Add(_lblWaterMark)
            Controls.Add(_tbox)
            Controls.Add(_lblClose)
            Controls.Add(_lblSearch)
            _lblWaterMark.BringToFront()
            AddHandler _tbox.TextChanged, AddressOf TBox_TextChanged
            AddHandler _tbox.KeyPress, Sub(s, e) OnKeyPress(e)
            AddHandler _lblWaterMark.Click, Sub() _tbox.Focus()
            ' The watermark steps aside while the box has the focus, so the caret shows.
            AddHandler _tbox.GotFocus, Sub()
                                           _lblWaterMark.Visible = False
                                           Invalidate()
                                       End Sub
            AddHandler _tbox.LostFocus, Sub()
                                            _lblWaterMark.Visible = _tbox.TextLength = 0
                                            Invalidate()
                                        End Sub
            AddHandler _lblClose.Click, AddressOf LblClose_Click
            AddHandler _lblSearch.Paint, AddressOf LblSearch_Paint
            ' Scales its size with its location, once, as Roundedcombobox does (see there why, under Mono).
            AutoScaleMode = AutoScaleMode.None
        End Sub

        Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
            MyBase.ScaleControl(factor, specified Or BoundsSpecified.Size)
        End Sub

        ''' <summary>The text box itself: its text, selection and events.</summary>
        Public ReadOnly Property TBox As TextBox
            Get
                Return _tbox
            End Get
        End Property

        Public Property WaterMarkText As String
            Get
                Return _lblWaterMark.Text
            End Get
            Set(value As String)
                _lblWaterMark.Text = value
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _tbox.ReadOnly
            End Get
            Set(value As Boolean)
                _tbox.ReadOnly = value
            End Set
        End Property

        Public Property FlatPasswordChar As Char
            Get
                Return _tbox.PasswordChar
            End Get
            Set(value As Char)
                _tbox.PasswordChar = value
            End Set
        End Property

        ''' <summary>Shows an x that clears the text while there is text.</summary>
        Public Property ShowCloseIcon As Boolean
            Get
                Return _showCloseIcon
            End Get
            Set(value As Boolean)
                _showCloseIcon = value
                _lblClose.Visible = value AndAlso _tbox.TextLength > 0
            End Set
        End Property

        Public Property ShowSearchIcon As Boolean
            Get
                Return _showSearchIcon
            End Get
            Set(value As Boolean)
                _showSearchIcon = value
                _lblSearch.Visible = value
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return _tbox.Text
            End Get
            Set(value As String)
                _tbox.Text = value
            End Set
        End Property

        Public Overrides Property BackColor As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(value As Color)
                MyBase.BackColor = value
                _tbox.BackColor = value
                _lblWaterMark.BackColor = value
            End Set
        End Property

        Public Overrides Property Font As Font
            Get
                Return MyBase.Font
            End Get
            Set(value As Font)
                MyBase.Font = value
                _tbox.Font = value
                _lblWaterMark.Font = value
            End Set
        End Property

        Private Sub TBox_TextChanged(sender As Object, e As EventArgs)
            _lblWaterMark.Visible = _tbox.TextLength = 0 AndAlso Not _tbox.Focused
            _lblClose.Visible = _showCloseIcon AndAlso _tbox.TextLength > 0
            OnTextChanged(e)
        End Sub

        Private Sub LblClose_Click(sender As Object, e As EventArgs)
            _tbox.Clear()
            _tbox.Focus()
        End Sub

        Private Sub LblSearch_Paint(sender As Object, e As PaintEventArgs)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim y As Integer = (_lblSearch.Height - 12) \ 2
            Using pen As New Pen(Color.Gray, 1.5F)
                e.Graphics.DrawEllipse(pen, 2, y, 9, 9)
                e.Graphics.DrawLine(pen, 10, y + 8, 14, y + 12)
            End Using
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using pen As New Pen(If(_tbox.Focused, Template.SELECT_BLUE_COLOR, Template.EDIT_BORDER_COLOR))
                GraphicsHelper.DrawRoundedRectangle(e.Graphics, pen, ClientRectangle, 5)
            End Using
        End Sub
    End Class
End Namespace
