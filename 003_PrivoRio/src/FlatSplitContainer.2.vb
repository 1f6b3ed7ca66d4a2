' A SplitContainer whose splitter is painted as a flat strip in a colour that can be set. Dragging
' the splitter is handled by this class instead of the base class. A left-button press on the
' splitter starts a drag and captures the mouse. Mouse moves then set SplitterDistance within the
' panels' minimum sizes, and releasing the button ends the drag.
Imports System.ComponentModel

Public Class FlatSplitContainer
    Inherits SplitContainer

    Private _isDragging As Boolean
    Private _splitterColor As Color = Color.FromArgb(229, 231, 235)

    Public Sub New()
        MyBase.New()

        ' With user painting and double buffering, OnPaint draws the whole splitter without
        ' flicker.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.TabStop = False
    End Sub

    <Category("Appearance")>
    Public Property SplitterColor As Color
        Get
            Return _splitterColor
        End Get
        Set(value As Color)
            _splitterColor = value
            ' Invalidate repaints the control so a new colour shows at once.
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Using splitterBrush As New SolidBrush(_splitterColor)
            e.Graphics.FillRectangle(splitterBrush, Me.SplitterRectangle)
        End Using

    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso Me.SplitterRectangle.Contains(e.Location) Then
            _isDragging = True
            ' Capturing the mouse keeps move and up events coming to this control, even when the
            ' pointer leaves the splitter during the drag.
            Me.Capture = True
        Else
            ' The base handler is skipped while dragging, so the built-in splitter drag does not
            ' run at the same time.
            MyBase.OnMouseDown(e)
        End If

    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If _isDragging Then
            ' In a vertical layout the panels sit side by side, so the X position is used.
            ' Otherwise the Y position is used.
            Dim proposedPosition = If(Orientation = Orientation.Vertical, e.X, e.Y)
            Dim containerSize = If(Orientation = Orientation.Vertical, Me.Width, Me.Height)
            Dim minDistance = Me.Panel1MinSize
            ' With a width of 400, Panel2MinSize of 25 and SplitterWidth of 4, the splitter can
            ' move no further than 371.
            Dim maxDistance = containerSize - Me.Panel2MinSize - Me.SplitterWidth

            If proposedPosition < minDistance Then proposedPosition = minDistance
            If proposedPosition > maxDistance Then proposedPosition = maxDistance

            ' SplitterDistance is set only when the value changes, which avoids relayout and
            ' repaint on every mouse move.
            If proposedPosition <> Me.SplitterDistance Then
                Me.SplitterDistance = proposedPosition
                Me.Invalidate()
            End If
        Else
            MyBase.OnMouseMove(e)
        End If

    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If _isDragging Then
            _isDragging = False
            ' The capture is released and the control repainted, so the splitter shows its final
            ' position.
            Me.Capture = False
            Me.Invalidate()
        Else
            MyBase.OnMouseUp(e)
        End If

    End Sub

End Class
