Namespace Common
    ''' <summary>
    ''' A title label: dragging it moves ContainerForm, and a double-click copies its text when
    ''' CopyTextOnDoubleClick is set.
    ''' </summary>
    Public Class DragLabel
        Inherits Label

        Private _dragStart As Point
        Private _dragging As Boolean

        Public Property ContainerForm As Form
        Public Property CopyTextOnDoubleClick As Boolean = True

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left AndAlso ContainerForm IsNot Nothing AndAlso ContainerForm.TopLevel AndAlso ContainerForm.WindowState = FormWindowState.Normal Then
                _dragging = True
                _dragStart = e.Location
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Try
                If _dragging AndAlso ContainerForm IsNot Nothing Then
                    ContainerForm.Location = New Point(ContainerForm.Left + e.X - _dragStart.X, ContainerForm.Top + e.Y - _dragStart.Y)
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            _dragging = False
        End Sub

        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            MyBase.OnDoubleClick(e)
            Try
                If CopyTextOnDoubleClick AndAlso Not String.IsNullOrEmpty(Text) Then Clipboard.SetText(Text)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Sub
    End Class
End Namespace
