' Regular-expression helpers for chat message HTML. They strip tags to plain text, keep or remove
' img tags, and pull file names, URLs and poll questions out of markup. They also test a message's
' class attribute to tell emoji, drive link, poll, workflow, file and image messages apart. The
' Is... tests all go through RegexMatch, so their class names match without regard to case. They
' return False for empty input, and after a logged exception they fall through to False, the
' Boolean default.
Imports System.IO
Imports System.Text.RegularExpressions
Imports OM.Common

Public Class RegexHelper
    Public Shared Function RemoveHTMLTag(html As String, Optional removeExtraSpaces As Boolean = True) As String
        If (String.IsNullOrWhiteSpace(html)) Then
            Return String.Empty
        End If

        ' String.Replace is case-sensitive, so only these exact lowercase forms become line
        ' breaks. A tag such as <BR> is stripped later as an ordinary tag.
        html = html.Replace("<br>", vbNewLine).Replace("<br/>", vbNewLine).Replace("<br />", vbNewLine).Replace("&nbsp;", " ")
        ' Block tags become a space rather than nothing, so text from neighbouring elements does
        ' not run together. "<p>Hi</p><p>there</p>" becomes " Hi  there " here, and "Hi there"
        ' after the whitespace collapse.
        html = Regex.Replace(html, "</(div|p|span|li|tr|td|h\d)>", " ", RegexOptions.IgnoreCase)
        html = Regex.Replace(html, "<(div|p|span|li|tr|td|h\d)[^>]*>", " ", RegexOptions.IgnoreCase)
        ' The lazy match removes each remaining tag on its own. Because . does not match a
        ' newline, a tag split across lines stays in place.
        html = Regex.Replace(html, "<.*?>", String.Empty)
        If removeExtraSpaces Then
            ' Runs of two or more whitespace characters include the two-character vbNewLine. Line
            ' breaks made from <br> are therefore flattened to a single space here as well.
            html = Regex.Replace(html, "\s{2,}", " ").Trim
        End If

        Return html
    End Function

    ''' <summary>
    ''' For example, "&lt;b&gt;x&lt;/b&gt;&lt;img src=a&gt;" gives "x&lt;img src=a&gt;". Closing
    ''' tags such as &lt;/img&gt; start with / and are removed too.
    ''' </summary>
    Public Shared Function RemoveAllExceptImgTag(InputString As String) As String
        'This will work with just text and just img tags with optional whitespace. 
        'RegEx almost never does proper xml, so use a document object if you need that level of care.         
        Return Regex.Replace(InputString, "(?i)<(?!img\b)[^>]+>", String.Empty)
    End Function

    ''' <summary>
    ''' A span element is removed along with its text, and any other tag that does not start with
    ''' img is removed. A span that runs across lines does not match the first alternative.
    ''' </summary>
    Public Shared Function RemoveAllContentExceptImgTag(InputString As String) As String
        'This will work with just text and just img tags with optional whitespace. 
        'RegEx almost never does proper xml, so use a document object if you need that level of care. 
        Return Regex.Replace(InputString, "(<span[^>]*>.*?</span>)|(?i)<(?!img)[^>]*>", String.Empty)
    End Function

    Public Shared Function RemoveImgTag(InputString As String) As String
        Return Regex.Replace(InputString, "<img[^>]*>", String.Empty, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Any &lt; followed later by &gt; counts, so plain text such as "a &lt; b &gt; c" also returns
    ''' True.
    ''' </summary>
    Public Shared Function CheckForHTMLTag(inputString As String) As Boolean
        Return Regex.IsMatch(inputString, "<[^>]+>")
    End Function

    ''' <summary>
    ''' Each "height: Npt" becomes "height:N+1pt" with the spacing dropped, so "HEIGHT : 12pt" gives
    ''' "height:13pt". A line-height value matches as well. A decimal such as 12.5pt does not match
    ''' and is left unchanged.
    ''' </summary>
    Public Shared Function IncreaseStyleHeight(style As String) As String
        Dim regex As Regex = New Regex("height\s*:\s*(?<val>\d*)pt", RegexOptions.IgnoreCase)
        style = regex.Replace(style, New MatchEvaluator(AddressOf IncreaseValue))
        Return style
    End Function

    ''' <summary>
    ''' When the number is empty, as in "height:pt", CDbl throws. The function then returns Nothing,
    ''' which Regex.Replace treats as an empty replacement, so the matched text is removed.
    ''' </summary>
    Private Shared Function IncreaseValue(m As Match) As String
        Try
            If m.Success Then
                Return String.Format("height:{0}pt", CDbl(m.Groups("val").Value) + 1)
            End If
        Catch ex As Exception
        End Try

    End Function

    Public Shared Function FileName(content As String) As String
        Dim fileNameResult As String = content
        ' The greedy name runs up to the last hyphen before the closing bracket, so "[File:a-b.txt
        ' - 3 KB]" gives "a-b.txt". Without a match, the whole input is returned.
        Dim result = Regex.Match(content, "\[File:(?<filename>.*)-\s*.*\]", RegexOptions.IgnoreCase)
        If (result.Success) Then
            fileNameResult = result.Groups("filename").Value.Trim
        End If

        Return fileNameResult
    End Function

    Public Shared Function CountFileName(filename As String) As String
        Dim fileNameResult As String = filename
        ' The lazy name stops at the first "(digits)" that is directly followed by an extension.
        ' "report(2).pdf" gives "report.pdf", and "a(1)(2).txt" gives "a(1).txt". The extension is
        ' taken from the full input.
        Dim result = Regex.Match(filename, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)
        If (result.Success) Then
            fileNameResult = result.Groups("filename").Value.Trim & Path.GetExtension(filename)
        End If

        Return fileNameResult
    End Function

    ''' <summary>
    ''' The pattern comes first, then the input, and matching ignores case.
    ''' </summary>
    Public Shared Function RegexMatch(pattern As String, input As String) As Boolean
        Return Regex.Match(input, pattern, RegexOptions.IgnoreCase).Success
    End Function

    Public Shared Function GetBackgroundImageUrl(html As String) As String
        ' Takes the first url(...) up to its first closing parenthesis and strips both kinds of
        ' quote, so "url('a.png')" gives "a.png".
        Dim result = Regex.Match(html, "url\(\s*(?<url>.*?)\)", RegexOptions.IgnoreCase)
        Dim url As String
        If (result.Success) Then
            url = result.Groups("url").Value.Trim.Replace("""", "").Replace("'", "")
        End If

        Return url
    End Function

    Public Shared Function GetConferenceUrl(url As String) As String
        ' The greedy capture keeps everything before the last display-name fragment, so
        ' "room1#userInfo.displayName=Guest" gives "room1". Input without the fragment is returned
        ' unchanged.
        Dim result = Regex.Match(url, "(?<url>.*)#userInfo.displayName=", RegexOptions.IgnoreCase)
        If (result.Success) Then
            url = result.Groups("url").Value.Trim
        End If

        Return url
    End Function

    ' To check whether this is icons emoji
    Public Shared Function IsEmojiIcon(html As String) As Boolean
        Try
            If (String.IsNullOrEmpty(html)) Then
                Return False
            End If

            Return RegexMatch("class=""[^""]*icon-emoji[^""]*""", html)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsDriveFileLink(html As String) As Boolean
        Try
            If (String.IsNullOrEmpty(html)) Then
                Return False
            End If

            ' The greedy .* lets df_reply appear anywhere after a class=" on the same line, not
            ' only inside that attribute.
            Return RegexMatch("class\s*=\s*"".*\s*df_reply", html)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsPollMessage(html As String) As Boolean
        Try
            If (String.IsNullOrEmpty(html)) Then
                Return False
            End If

            ' poll-container has to open the class value; it is not found later in the value.
            Return RegexMatch("class\s*=\s*""poll-container", html)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsWorkflowMessage(html As String) As Boolean
        Try
            If (String.IsNullOrEmpty(html)) Then
                Return False
            End If

            ' This is a prefix match, so a class value beginning with something like
            ' "workflow-step" also counts.
            Return RegexMatch("class\s*=\s*""workflow", html)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsLargerFileSize(html As String) As Boolean
        Try
            If (String.IsNullOrEmpty(html)) Then
                Return False
            End If

            ' status-alert has to be the last name in the class value, directly before its closing
            ' quote.
            Return RegexMatch("class\s*=\s*"".*\s*status-alert""", html)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ' Check whether the message is a file message or not
    Public Shared Function IsFileMessage(html As String) As Boolean
        Try
            If (String.IsNullOrEmpty(html)) Then
                Return False
            End If

            Return RegexMatch("class\s*=\s*""file_container\s*.*?""", html)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ' To check whether the message is big file or not (image file)
    Public Shared Function IsImageFileMessage(html As String) As Boolean
        Try
            If (String.IsNullOrEmpty(html)) Then
                Return False
            End If

            ' Accepts single or double quotes, with big_file anywhere in the value.
            Return RegexMatch("class\s*=\s*[""']\s*.*?big_file\s*.*?[""']", html)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetPollQuestion(content As String) As String
        ' The opening quote and the final n of poll-question are optional. The body runs lazily to
        ' the first </div>, across line breaks, so a nested div cuts the question short. No match
        ' gives an empty string.
        Dim r As Regex = New Regex("<div\s*class=""?poll-question?[^>]*>(?<Question>(.|[\n|\r|\r\n|\t])*?)</div>", RegexOptions.IgnoreCase)
        Dim m = r.Match(content)
        Dim pollQuestion As String
        If m.Success Then
            pollQuestion = m.Groups("Question").Value.Trim
        Else
            pollQuestion = String.Empty
        End If

        Return pollQuestion
    End Function
End Class
