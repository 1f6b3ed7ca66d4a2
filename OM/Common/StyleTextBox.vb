Namespace Common
    ''' <summary>
    ''' A borderless text box (TBox) over an underline, with a watermark while empty. The line
    ''' turns SELECT_BLUE_COLOR while the box has the focus.
    ''' </summary>
    Public Class StyleTextBox
        Inherits UserControl

        Private ReadOnly _tbox As TextBox
        Private ReadOnly _lblWaterMark As Label

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            _tbox = New TextBox() With {.BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill}
            _lblWaterMark = New Label() With {.AutoSize = False, .Dock = DockStyle.Fill, .ForeColor = Color.Gray, .TextAlign = ContentAlignment.MiddleLeft, .Cursor = Cursors.IBeam}
            Padding = New Padding(2, 4, 2, 4)
            Controls.Add(_lblWaterMark)
            Controls.Add(_tbox)
            _lblWaterMark.BringToFront()
            AddHandler _tbox.TextChanged, Sub(s, e)
                                              _lblWaterMark.Visible = _tbox.TextLength = 0 AndAlso Not _tbox.Focused
                                              OnTextChanged(e)
                                          End Sub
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
        End Sub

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

        Public Property PasswordChar As Char
            Get
                Return _tbox.PasswordChar
            End Get
            Set(value As Char)
                _tbox.PasswordChar = value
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

        ''' <summary>Takes the theme's colours.</summary>
        Public Sub SetThemeColor()
            BackColor = Template.BACKGROUND_COLOR
            _tbox.BackColor = Template.BACKGROUND_COLOR
            _tbox.ForeColor = Template.FORE_COLOR
            _lblWaterMark.BackColor = Template.BACKGROUND_COLOR
            _lblWaterMark.ForeColor = Template.CONTROL_CAPTION_COLOR
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using pen As New Pen(If(_tbox.Focused, Template.SELECT_BLUE_COLOR, Template.EDIT_BORDER_COLOR))
                e.Graphics.DrawLine(pen, 0, Height - 1, Width, Height - 1)
            End Using
        End Sub
    End Class
End Namespace
