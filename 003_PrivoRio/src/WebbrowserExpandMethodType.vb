''' <summary>
''' Holds four string constants naming the expansion units character, word, sentence and textedit.
''' </summary>
Friend NotInheritable Class WebbrowserExpandMethodType
    Public Const CHARACTER As String = "character"
    Public Const WORD As String = "word"
    Public Const SENTENCE As String = "sentence"
    Public Const TEXTEDIT As String = "textedit"
End Class
