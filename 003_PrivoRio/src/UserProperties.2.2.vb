Imports OM.Common, OM.User
Partial Public Class UserProperties
    Inherits OM.Plugin.frmBorder

#Region "Language"
    ''' <summary>
    ''' Sets the window title in every language, then translates the status-history heading and the
    ''' grid column headers only when the interface language is not English.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try

            ' This runs before the English check, so the title is set in every language, English
            ' included.
            CType(lblTitle, Label).Text = ChangeLanguageForText("User Profile") & " - " & PRODUCT_NAME


            ' String.Equals here is an ordinal, case-sensitive match, so only the exact value
            ' "English" skips the translations below.
            If OM_LANGUAGE.Equals("English") = True Then Exit Sub

            lblStatusHistory.Text = ChangeLanguageForText("Status History:")

            ' Each header's current text is the lookup key and is then overwritten with the
            ' result, so calling this again would look up already translated text.
            For Each c As DataGridViewColumn In dgvStatusHistory.Columns
                c.HeaderText = ChangeLanguageForText(c.HeaderText)
            Next
        Catch ex As Exception
            ' An exception ends the loop partway, so headers not yet reached keep their existing
            ' text; the error is only logged and never rethrown to the caller.
            LogData(ex)
        End Try
    End Sub


#End Region
End Class
