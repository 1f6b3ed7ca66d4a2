' A dialog that tells the user a feature needs the paid version. Its labels are translated unless
' the language is English, and clicking the Ok label closes and disposes it.
Imports OM.Common
Public Class FreeVersion
    Inherits OM.Plugin.frmBorder
    Private Sub ChangeLanguage()
        Try
            ' In English the labels keep the text already set on them.
            If OM_LANGUAGE.Equals("English") Then Return
            lblOk.Text = ChangeLanguageForText("Ok")
                       
            lblFreeVersion.Text = ChangeLanguageForText("Please upgrade to Paid version to avail this feature")
           
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CloseForm()
        Me.Close()
        Me.Dispose(True)
    End Sub

  
    Private Sub lblOk_Click(sender As Object, e As EventArgs) Handles lblOk.Click
        CloseForm()
    End Sub
End Class
