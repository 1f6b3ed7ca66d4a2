''' <summary>
''' Form load sets the window caption to the localized "MsgBox" text plus the product name, and
''' copies it to the title label.
''' </summary>
Public Class MsgBox

    Private Sub MsgBox_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        SetName()
    End Sub

    Private Sub SetName()
        Me.Text = String.Format("{0} - {1}", ChangeLanguageForText("MsgBox"), PRODUCT_NAME)
        lblTitle.Text = Me.Text
    End Sub

End Class
