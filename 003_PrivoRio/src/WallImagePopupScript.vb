Imports System.Runtime.InteropServices

''' <summary>
''' The photo viewer page's window.external: a right click (menu), the save button (save) and Esc
''' (close) reach the popup, each run on the popup's own thread.
''' </summary>
<ComVisible(True)>
Public Class WallImagePopupScript

    Private ReadOnly _popup As WallImagePopup

    Public Sub New(popup As WallImagePopup)
        _popup = popup
    End Sub

    Public Sub menu(url As String)
        _popup.HostAction(Sub() _popup.ShowImageMenu(url))
    End Sub

    Public Sub save(url As String)
        _popup.HostAction(Sub() _popup.SaveImage(url))
    End Sub

    Public Sub close()
        _popup.HostAction(Sub() _popup.Close())
    End Sub

End Class
