Namespace Common

    ''' <summary>An emoticon of the picker: the symbol typed into the message and its caption.</summary>
    Public Class EmotionInfo
        Public Property Symbol As String
        Public Property Caption As String
    End Class

End Namespace
