Namespace Common
    ''' <summary>
    ''' Texts of the themed calendar drop-down; a plug-in sets TextTranslator to show them in the
    ''' user's language.
    ''' </summary>
    Public NotInheritable Class ThemedCalendarDropDown

        Private Sub New()
        End Sub

        Public Shared Property TextTranslator As Func(Of String, String)
    End Class
End Namespace
