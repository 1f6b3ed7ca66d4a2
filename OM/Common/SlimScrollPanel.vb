Namespace Common
    ''' <summary>
    ''' A scrolling panel that shows a SlimGridScrollBar over its right edge.
    ''' </summary>
    Public Class SlimScrollPanel
        Inherits Panel

        Private _bar As SlimGridScrollBar

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent Is Nothing OrElse _bar IsNot Nothing Then Return
            _bar = New SlimGridScrollBar() With {.AutoHide = True, .UseTheme = True}
            _bar.AttachPanel(Me)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso _bar IsNot Nothing Then
                _bar.Detach()
                _bar.Dispose()
                _bar = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
