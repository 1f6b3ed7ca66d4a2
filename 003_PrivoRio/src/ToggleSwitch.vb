Imports System.Drawing.Drawing2D

''' <summary>An on/off switch drawn as a rounded track with a knob; a click flips Checked.</summary>
Public Class ToggleSwitch
    Inherits Control

    Private _checked As Boolean

    Public Event CheckedChanged As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Size = New Size(36, 18)
        Cursor = Cursors.Hand
    End Sub

    Public Property Checked As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            If _checked = value Then Return
            _checked = value
            Invalidate()
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Protected Overrides Sub OnClick(e As EventArgs)
        If Enabled Then Checked = Not Checked
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim r = New Rectangle(0, 0, Width - 1, Height - 1)
        Dim d = r.Height
        Using path As New GraphicsPath()
            path.AddArc(r.X, r.Y, d, d, 90, 180)
            path.AddArc(r.Right - d, r.Y, d, d, 270, 180)
            path.CloseFigure()
            Dim track = If(Not Enabled, Color.LightGray, If(_checked, Color.FromArgb(26, 136, 206), Color.Silver))
            Using b As New SolidBrush(track)
                g.FillPath(b, path)
            End Using
        End Using
        Dim knob = New Rectangle(If(_checked, r.Right - d + 2, r.X + 2), r.Y + 2, d - 4, d - 4)
        g.FillEllipse(Brushes.White, knob)
    End Sub

End Class
