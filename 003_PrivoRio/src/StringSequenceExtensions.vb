Imports System.Runtime.CompilerServices

''' <summary>Name matching for the user pickers of the send box.</summary>
Public Module StringSequenceExtensions

    ''' <summary>
    ''' True when the letters of this text appear in the other, in the same order (gaps allowed,
    ''' case ignored), or the two are equal: "jsmith" is a subsequence of "John Smith".
    ''' </summary>
    <Extension()>
    Public Function IsSubSequenceOrEqualOf(text As String, other As String) As Boolean
        If text Is Nothing OrElse other Is Nothing Then Return False
        Dim j As Integer = 0
        For Each c As Char In other
            If j < text.Length AndAlso Char.ToLowerInvariant(c) = Char.ToLowerInvariant(text(j)) Then j += 1
        Next
        Return j = text.Length
    End Function

End Module
