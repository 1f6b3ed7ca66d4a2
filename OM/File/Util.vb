Namespace File

    ''' <summary>The client's shared collections: the language table (English text to translated text) and the open forms.</summary>
    Public Module Util

        Public LanguageText As New Hashtable

    End Module

End Namespace
