Namespace Common
    ''' <summary>
    ''' A rounded chip showing one chosen user or group, with an x that raises RemoveUser with the
    ''' shown name (when CanDelete).
    ''' </summary>
    Public Class CurveUser
        Inherits UserControl

        Public Event RemoveUser(displayName As String)

        Public WithEvents lblDisplayname As Label
        Private WithEvents _lblRemove As Label

        Public Property UserKey As String

        Public Sub New(displayName As String)
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            lblDisplayname = New Label() With {.AutoSize = True, .Text = displayName, .Location = New Point(8, 4), .BackColor = Color.Transparent}
            _lblRemove = New Label() With {.Text = "x", .AutoSize = False, .Size = New Size(14, 16), .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand, .BackColor = Color.Transparent}
            Controls.Add(lblDisplayname)
            Controls.Add(_lblRemove)
            Margin = New Padding(2, 2, 2, 4)
            Name = displayName
            LayoutChip()
        End Sub

        Public Overrides Property Text As String
            Get
                Return lblDisplayname.Text
            End Get
            Set(value As String)
                lblDisplayname.Text = value
                LayoutChip()
            End Set
        End Property

        Public Property CanDelete As Boolean
            Get
                Return _lblRemove.Visible
            End Get
            Set(value As Boolean)
                _lblRemove.Visible = value
                LayoutChip()
            End Set
        End Property

        ''' <summary>Fixes the width of the name (longer names are cut with an ellipsis).</summary>
        Public Property UserNameWidth As Integer
            Get
                Return lblDisplayname.Width
            End Get
            Set(value As Integer)
                lblDisplayname.AutoSize = False
                lblDisplayname.AutoEllipsis = True
                lblDisplayname.Width = value
                LayoutChip()
            End Set
        End Property

        Public Property BottomMargin As Integer
            Get
                Return Margin.Bottom
            End Get
            Set(value As Integer)
                Margin = New Padding(Margin.Left, Margin.Top, Margin.Right, value)
            End Set
        End Property

        Public Sub SetFontSize(size As Single)
            lblDisplayname.Font = New Font(lblDisplayname.Font.FontFamily, size)
            LayoutChip()
        End Sub

        Private Sub LayoutChip()
            Dim h As Integer = lblDisplayname.PreferredHeight + 8
            lblDisplayname.Top = (h - lblDisplayname.Height) \ 2
            _lblRemove.Location = New Point(lblDisplayname.Right + 2, (h - _lblRemove.Height) \ 2)
            Size = New Size(If(_lblRemove.Visible, _lblRemove.Right, lblDisplayname.Right) + 6, h)
            Invalidate()
        End Sub

        Private Sub LblRemove_Click(sender As Object, e As EventArgs) Handles _lblRemove.Click
            RaiseEvent RemoveUser(lblDisplayname.Text)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using br As New SolidBrush(Template.USER_NAME_BG_COLOR)
                GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(0, 0, Width - 1, Height - 1), br, Height \ 2)
            End Using
        End Sub
    End Class
End Namespace
