Imports System.Text.RegularExpressions

Namespace Common

    ''' <summary>
    ''' The chat emoticons: the typed symbols (as in the client's emoticon picker) and the image each
    ''' stands for. The images are missing from the repository, so an emoticon is shown by its
    ''' element with the symbol as its alternative text.
    ''' </summary>
    Public Module Emotions

        ''' <summary>Symbol and image name, in the picker's order.</summary>
        Private ReadOnly _symbols As String(,) = {
            {":)", "smile"},
            {"(VH)", "very_happy"},
            {"(BT)", "Baring_teeth"},
            {"(WK)", "winking"},
            {"(SH)", "shocked"},
            {"-t)", "omg"},
            {":p", "tonque_out"},
            {":w)", "nerd"},
            {"(AN)", "Angry"},
            {"(AH)", "Ashamed"},
            {":^)", "I_dont_know"},
            {":-s", "confused"},
            {":')", "Crying"},
            {":(", "sad"},
            {":-#", "Dont_tell_anyone"},
            {"(B)", "Bye"},
            {"*-)", "Thinking"},
            {":s)", "sorry"},
            {"|-)", "Sleepy"},
            {"+o(", "sick"},
            {"(C)", "cool"},
            {"-c)", "Angel"},
            {"(D)", "Devil"},
            {":o)", "party"},
            {";w)", "whistle"},
            {"(BRB)", "brb"},
            {":-*", "secret"},
            {"-h)", "headache"},
            {"(GF)", "Gift"},
            {"(^)", "Birthday_cake"},
            {"(L)", "Heart"},
            {"(U)", "Broken_heart"},
            {"(*)", "Star"},
            {"(O)", "clock"},
            {"(CF)", "Coffee"},
            {"PL)", "food"},
            {"($)", "Money"},
            {"(H5)", "Clapping_hands"},
            {"(YN)", "Fingers_crossed"},
            {"(SN)", "Snail"},
            {"(F)", "Rose"},
            {"(W)", "Wilted_rose"},
            {"(SO)", "play"},
            {"-i)", "Idea"},
            {"(BR)", "Beer"},
            {"(P)", "phone"},
            {"(Y)", "Thumbs_up"},
            {"(N)", "Thumbs_down"}}

        Private _pattern As Regex

        ''' <summary>Turns each emoticon symbol in the HTML text into its image element.</summary>
        Public Function ReplaceEmotionSymbolToImage(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            If _pattern Is Nothing Then
                Dim symbols As New List(Of String)
                For i As Integer = 0 To _symbols.GetLength(0) - 1
                    symbols.Add(_symbols(i, 0))
                Next
                ' Longest first, so ":-*" is not read as ":-" and "*".
                _pattern = New Regex(String.Join("|", symbols.OrderByDescending(Function(s) s.Length).Select(Function(s) Regex.Escape(s))))
            End If
            Return _pattern.Replace(text, Function(m) ImageOf(m.Value))
        End Function

        Private Function ImageOf(symbol As String) As String
            For i As Integer = 0 To _symbols.GetLength(0) - 1
                If _symbols(i, 0) = symbol Then
                    Dim name As String = _symbols(i, 1)
                    Return String.Format("<div class='emotion e_{0}'><img class='{0}' alt='{1}' title='{2}' /></div>", name, Net.WebUtility.HtmlEncode(symbol), name.Replace("_", " "))
                End If
            Next
            Return symbol
        End Function

        ''' <summary>The emoticon at a place of the picker (1 = the first), or Nothing past the last.</summary>
        Public Function GetEmotion(index As Integer) As EmotionInfo
            If index < 1 OrElse index > _symbols.GetLength(0) Then Return Nothing
            Return New EmotionInfo With {.Symbol = _symbols(index - 1, 0), .Caption = _symbols(index - 1, 1).Replace("_", " ")}
        End Function

    End Module

End Namespace
