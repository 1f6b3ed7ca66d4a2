Imports System.Drawing.Drawing2D

''' <summary>A picture box whose image is clipped to rounded corners, with an optional border.</summary>
Public Class RoundedCornerPictureBox
    Inherits PictureBox

    Public Property CornerRadius As Integer = 8
    Public Property BorderWidth As Integer
    Public Property BorderColor As Color = Color.Silver

    Private Function RoundedPath(r As Rectangle) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d = Math.Max(1, Math.Min(CornerRadius * 2, Math.Min(r.Width, r.Height)))
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Protected Overrides Sub OnPaint(pe As PaintEventArgs)
        pe.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using path = RoundedPath(New Rectangle(0, 0, Width - 1, Height - 1))
            pe.Graphics.SetClip(path)
            MyBase.OnPaint(pe)
            pe.Graphics.ResetClip()
            If BorderWidth > 0 Then
                Using p As New Pen(BorderColor, BorderWidth)
                    pe.Graphics.DrawPath(p, path)
                End Using
            End If
        End Using
    End Sub

End Class
