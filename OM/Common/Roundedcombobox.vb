Namespace Common
    ''' <summary>
    ''' A flat combo box (CBox) inside a rounded frame of FlatBackColor. The frame's bottom line
    ''' can be left open with HideBottomBorder.
    ''' </summary>
    Public Class Roundedcombobox
        Inherits UserControl

        Private ReadOnly _cbox As ComboBox
        Private _flatBackColor As Color = Color.White
        Private _hideBottomBorder As Boolean

        Protected CornerRadius As Integer = 5

        Public Sub New()
            _cbox = New ComboBox() With {.FlatStyle = FlatStyle.Flat, .Dock = DockStyle.Fill}
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            Padding = New Padding(4, 3, 4, 3)
            Controls.Add(_cbox)
            FlatBackColor = _flatBackColor
            ' Under Mono a form's scaling moves a UserControl only and leaves its size to its own AutoScaleMode:
            ' Inherit takes the nearest container's factor, 1 inside a SplitContainer, so the box kept its width
            ' over the controls beside it. ScaleControl below scales the size with the location, once.
            AutoScaleMode = AutoScaleMode.None
        End Sub

        Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
            MyBase.ScaleControl(factor, specified Or BoundsSpecified.Size)
        End Sub

        ''' <summary>The combo box itself: items, selection and its events.</summary>
        Public ReadOnly Property CBox As ComboBox
            Get
                Return _cbox
            End Get
        End Property

        Public Property DropDownStyle As ComboBoxStyle
            Get
                Return _cbox.DropDownStyle
            End Get
            Set(value As ComboBoxStyle)
                _cbox.DropDownStyle = value
            End Set
        End Property

        Public Property ComboBoxEnabled As Boolean
            Get
                Return _cbox.Enabled
            End Get
            Set(value As Boolean)
                _cbox.Enabled = value
            End Set
        End Property

        ''' <summary>Colour of the box and of the combo box in it.</summary>
        Public Property FlatBackColor As Color
            Get
                Return _flatBackColor
            End Get
            Set(value As Color)
                _flatBackColor = value
                ' A combo box takes no transparent colour; it then keeps its own and the frame shows through around it.
                If value.A = 255 Then _cbox.BackColor = value
                Invalidate()
            End Set
        End Property

        Public Property HideBottomBorder As Boolean
            Get
                Return _hideBottomBorder
            End Get
            Set(value As Boolean)
                _hideBottomBorder = value
                Invalidate()
            End Set
        End Property

        Public Overrides Property Font As Font
            Get
                Return MyBase.Font
            End Get
            Set(value As Font)
                MyBase.Font = value
                _cbox.Font = value
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Try
                Using br As New SolidBrush(_flatBackColor)
                    GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(0, 0, Width - 1, Height - 1), br, CornerRadius)
                End Using
                Using pen As New Pen(Template.EDIT_BORDER_COLOR)
                    GraphicsHelper.DrawRoundedRectangle(e.Graphics, pen, ClientRectangle, CornerRadius)
                End Using
                If _hideBottomBorder Then
                    Using pen As New Pen(_flatBackColor, 2)
                        e.Graphics.DrawLine(pen, CornerRadius, Height - 1, Width - 1 - CornerRadius, Height - 1)
                    End Using
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
