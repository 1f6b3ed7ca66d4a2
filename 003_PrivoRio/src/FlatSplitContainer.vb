' A SplitContainer that paints its splitter bar in a flat colour and handles dragging itself. A
' left press on the splitter sets _isDragging and captures the mouse. Moves during a drag set
' SplitterDistance straight from the pointer position, clamped by the panel minimum sizes, and
' release ends the capture. Mouse events outside a drag go to the base class.
Imports System.ComponentModel

Public Class FlatSplitContainer
    Inherits SplitContainer

    Private _isDragging As Boolean
    Private _splitterColor As Color = Color.FromArgb(229, 231, 235)

    Public Sub New()
        Me.SetStyle(
            ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        Me.TabStop = False
    End Sub

    <Category("Appearance")>
    Public Property SplitterColor As Color
        Get
            Return _splitterColor
        End Get

        Set(value As Color)
            _splitterColor = value
            ' Repaints at once so a new colour shows without waiting for another invalidation.
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Using backBrush As New SolidBrush(_splitterColor)
            e.Graphics.FillRectangle(backBrush, Me.SplitterRectangle)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso Me.SplitterRectangle.Contains(e.Location) Then
            _isDragging = True
            ' Capture keeps move and up events coming here even when the pointer leaves the
            ' splitter.
            Me.Capture = True
        Else
            MyBase.OnMouseDown(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If _isDragging Then
            Dim newDistance As Integer = If(Me.Orientation = Orientation.Vertical, e.X, e.Y)
            Dim availableSize As Integer = If(Me.Orientation = Orientation.Vertical, Me.Width, Me.Height)
            Dim minDistance As Integer = Me.Panel1MinSize
            ' For a vertical split with width 500, Panel2MinSize 25 and SplitterWidth 4, the limit
            ' is 471, so a pointer at 490 gives 471 and one at 10 gives Panel1MinSize, e.g. 25.
            Dim maxDistance As Integer = availableSize - Me.Panel2MinSize - Me.SplitterWidth
            If newDistance < minDistance Then newDistance = minDistance
            If newDistance > maxDistance Then newDistance = maxDistance

            ' Unchanged distances are skipped so a still pointer does not cause repeated repaints.
            If newDistance <> Me.SplitterDistance Then
                Me.SplitterDistance = newDistance
                Me.Invalidate()
            End If
        Else
            MyBase.OnMouseMove(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        If _isDragging Then
            _isDragging = False
            Me.Capture = False
            Me.Invalidate()
        Else
            MyBase.OnMouseUp(e)
        End If
    End Sub
End Class
