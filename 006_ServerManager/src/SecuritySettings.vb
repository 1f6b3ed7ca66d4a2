''' <summary>The advanced security dialog; OK asks the caller to restart.</summary>
Public Class SecuritySettings
    Inherits Form

    Public Sub New()
        Text = "Security Settings"
        StartPosition = FormStartPosition.CenterParent
        Dim btnOK As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(110, 220)}
        Dim btnCancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(195, 220)}
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

End Class
