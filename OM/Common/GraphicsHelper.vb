Imports System.Drawing.Drawing2D

Namespace Common
    ''' <summary>
    ''' Rounded-rectangle drawing shared by the controls and forms.
    ''' </summary>
    Public NotInheritable Class GraphicsHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The outline of bounds with corners of the given radius; a radius of 0 gives the plain
        ''' rectangle.
        ''' </summary>
        Public Shared Function RoundedRectangle(bounds As Rectangle, radius As Integer) As GraphicsPath
            Dim path As New GraphicsPath()
            Dim d As Integer = Math.Min(radius * 2, Math.Min(bounds.Width, bounds.Height))
            If d <= 0 Then
                path.AddRectangle(bounds)
                Return path
            End If
            path.AddArc(bounds.X, bounds.Y, d, d, 180, 90)
            path.AddArc(bounds.Right - d, bounds.Y, d, d, 270, 90)
            path.AddArc(bounds.Right - d, bounds.Bottom - d, d, d, 0, 90)
            path.AddArc(bounds.X, bounds.Bottom - d, d, d, 90, 90)
            path.CloseFigure()
            Return path
        End Function

        Public Shared Sub FillRoundedRectangle(g As Graphics, bounds As Rectangle, brush As Brush, radius As Integer)
            Dim mode As SmoothingMode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using path As GraphicsPath = RoundedRectangle(bounds, radius)
                g.FillPath(brush, path)
            End Using
            g.SmoothingMode = mode
        End Sub

        ''' <summary>
        ''' Draws the outline inside bounds (the pen's right and bottom edges stay visible).
        ''' </summary>
        Public Shared Sub DrawRoundedRectangle(g As Graphics, pen As Pen, bounds As Rectangle, radius As Integer)
            Dim mode As SmoothingMode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using path As GraphicsPath = RoundedRectangle(New Rectangle(bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1), radius)
                g.DrawPath(pen, path)
            End Using
            g.SmoothingMode = mode
        End Sub

        ''' <summary>
        ''' Draws the outline as four arcs joined by lines, without anti-aliasing.
        ''' </summary>
        Public Shared Sub DrawRoundedRectangleByAddArc(g As Graphics, pen As Pen, bounds As Rectangle, radius As Integer)
            Using path As GraphicsPath = RoundedRectangle(New Rectangle(bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1), radius)
                g.DrawPath(pen, path)
            End Using
        End Sub
    End Class
End Namespace
