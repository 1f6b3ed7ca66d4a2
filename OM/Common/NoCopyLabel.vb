Namespace Common
    ''' <summary>
    ''' A label whose text is not copied to the clipboard on a double-click (a plain label copies
    ''' it).
    ''' </summary>
    Public Class NoCopyLabel
        Inherits Label

        Private Const WM_LBUTTONDBLCLK As Integer = &H203

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' The double-click still reaches handlers as DoubleClick; only the copy is skipped.
            If m.Msg = WM_LBUTTONDBLCLK Then
                OnDoubleClick(EventArgs.Empty)
                Return
            End If
            MyBase.WndProc(m)
        End Sub
    End Class
End Namespace
