''' <summary>The user import/export dialog opened from Tools.</summary>
Public Class frmUserImportExport
    Inherits Form

    Public Sub New()
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Sub Show_Dialog(owner As IWin32Window)
        ShowDialog(owner)
    End Sub

End Class
