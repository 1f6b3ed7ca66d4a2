Imports System.IO
Imports System.Text.RegularExpressions
Imports OM.Common

Public Class RegexHelper

    Public Shared Function RemoveHTMLTag(ByVal html As String, Optional ByVal removeExtraSpaces As Boolean = True) As String
        If String.IsNullOrWhiteSpace(html) Then
            Return String.Empty
        End If

        ' Line breaks and spaces are converted before the tag strip below, which would otherwise
        ' delete them. Replace is case-sensitive, so "<BR>" is stripped without leaving a line
        ' break.
        html = html.Replace("<br>", vbCrLf).Replace("<br/>", vbCrLf).Replace("<br />", vbCrLf).Replace("&nbsp;", " ")

        ' Block tags become a space so that text from neighbouring elements is not joined, e.g.
        ' "<p>a</p><p>b</p>" gives "a b" rather than "ab".
        html = Regex.Replace(html, "</(div|p|span|li|tr|td|h\d)>", " ", RegexOptions.IgnoreCase)

        html = Regex.Replace(html, "<(div|p|span|li|tr|td|h\d)[^>]*>", " ", RegexOptions.IgnoreCase)

        'remove html tags
        html = Regex.Replace(html, "<.*?>", String.Empty)

        ' \s{2,} also matches each vbCrLf added above, so when this is True the line breaks end up
        ' as single spaces.
        If removeExtraSpaces Then
            'remove extra spaces
            html = Regex.Replace(html, "\s{2,}", " ").Trim()
        End If

        Return html
    End Function

    Public Shared Function RemoveAllExceptImgTag(InputString As String) As String
        ' \b keeps only real img tags, so "<imgx>" is removed. Closing tags such as "</img>" start
        ' with "/" and are removed as well.
        Dim RemovePattern As String = "(?i)<(?!img\b)[^>]+>"
        Return Regex.Replace(InputString, RemovePattern, String.Empty)
    End Function

    Public Shared Function RemoveAllContentExceptImgTag(InputString As String) As String
        ' A span is removed together with its text, not just its tags. (?i) sits after the span
        ' alternative, so only the second alternative ignores case. Because "." stops at a
        ' newline, a span that spans lines is not removed whole.
        Dim RemovePattern As String = "(<span[^>]*>.*?</span>)|(?i)<(?!img)[^>]*>"
        Return Regex.Replace(InputString, RemovePattern, String.Empty)
    End Function

    Public Shared Function RemoveImgTag(InputString As String) As String
        Dim RemovePattern As String = "<img[^>]*>"
        Return Regex.Replace(InputString, RemovePattern, String.Empty, RegexOptions.IgnoreCase)
    End Function

    Public Shared Function CheckForHTMLTag(ByVal inputString As String) As Boolean
        ' Regex.IsMatch throws ArgumentNullException on a null input.
        Return Regex.IsMatch(inputString, "<[^>]+>")
    End Function

    Public Shared Function IncreaseStyleHeight(ByVal style As String) As String
        ' Only whole-number heights match, e.g. "height: 12pt" becomes "height:13pt". "12.5pt"
        ' does not match and is left unchanged.
        Dim heightRegex As New Regex("height\s*:\s*(?<val>\d*)pt", RegexOptions.IgnoreCase)
        style = heightRegex.Replace(style, AddressOf IncreaseValue)
        Return style
    End Function

    ''' <summary>
    ''' If the digits cannot be converted, the exception is swallowed and the function returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function IncreaseValue(ByVal m As Match) As String
        Try
            If m.Success Then
                Return String.Format("height:{0}pt", CDbl(m.Groups("val").Value) + 1)
            End If
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function FileName(ByVal content As String) As String
        Dim outputString = content
        ' The greedy group runs to the last "-" before "]", e.g. "[File:report-v2.pdf - 12 KB]"
        ' gives "report-v2.pdf". Without a match the input is returned unchanged.
        Dim regexText = "\[File:(?<filename>.*)-\s*.*\]"
        Dim fileMatch As Match = Regex.Match(content, regexText, RegexOptions.IgnoreCase)
        If fileMatch.Success Then
            outputString = fileMatch.Groups("filename").Value.Trim
        End If
        Return outputString
    End Function

    Public Shared Function CountFileName(ByVal filename As String) As String
        Dim outputString = filename
        ' Removes a copy counter, e.g. "report (2).pdf" gives "report.pdf". The extension is taken
        ' again from the whole name.
        Dim regexText = "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*"
        Dim countMatch As Match = Regex.Match(filename, regexText, RegexOptions.IgnoreCase)
        If countMatch.Success Then
            outputString = countMatch.Groups("filename").Value.Trim + IO.Path.GetExtension(filename)
        End If
        Return outputString
    End Function

    Public Shared Function RegexMatch(ByVal pattern As String, ByVal input As String) As Boolean
        ' The pattern comes first here, which is the reverse of Regex.Match, and matching always
        ' ignores case.
        Return Regex.Match(input, pattern, RegexOptions.IgnoreCase).Success
    End Function

    Public Shared Function GetBackgroundImageUrl(ByVal html As String) As String
        ' Only the first url(...) is used, and all quote characters are stripped. Without a match
        ' the function returns Nothing.
        Dim urlMatch As Match = Regex.Match(html, "url\(\s*(?<url>.*?)\)", RegexOptions.IgnoreCase)
        If urlMatch.Success Then
            Return urlMatch.Groups("url").Value.Trim.Replace("""", "").Replace("'", "")
        End If
    End Function

    Public Shared Function GetConferenceUrl(ByVal url As String) As String
        ' Greedy, so everything before the last "#userInfo.displayName=" is kept.
        Dim urlMatch As Match = Regex.Match(url, "(?<url>.*)#userInfo.displayName=", RegexOptions.IgnoreCase)
        If urlMatch.Success Then
            Return urlMatch.Groups("url").Value.Trim
        End If
        Return url
    End Function

    ''' <summary>
    ''' Each Is* check returns False for null or empty input. On an exception it logs and returns
    ''' False.
    ''' </summary>
    Public Shared Function IsEmojiIcon(html As String) As Boolean
        Try
            If String.IsNullOrEmpty(html) Then
                Return False
            End If

            Return RegexMatch("class=""[^""]*icon-emoji[^""]*""", html)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function IsDriveFileLink(html As String) As Boolean
        Try
            If String.IsNullOrEmpty(html) Then
                Return False
            End If

            ' ".*" lets df_reply match anywhere later on the same line after class=".
            Return RegexMatch("class\s*=\s*"".*\s*df_reply", html)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function IsPollMessage(html As String) As Boolean
        Try
            If String.IsNullOrEmpty(html) Then
                Return False
            End If

            ' This is a prefix match, so a class value that only starts with "poll-container" also
            ' counts.
            Return RegexMatch("class\s*=\s*""poll-container", html)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function IsWorkflowMessage(html As String) As Boolean
        Try
            If String.IsNullOrEmpty(html) Then
                Return False
            End If

            Return RegexMatch("class\s*=\s*""workflow", html)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function IsLargerFileSize(html As String) As Boolean
        Try
            If String.IsNullOrEmpty(html) Then
                Return False
            End If

            Return RegexMatch("class\s*=\s*"".*\s*status-alert""", html)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function IsFileMessage(html As String) As Boolean
        Try
            If String.IsNullOrEmpty(html) Then
                Return False
            End If

            Return RegexMatch("class\s*=\s*""file_container\s*.*?""", html)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function IsImageFileMessage(html As String) As Boolean
        Try
            If String.IsNullOrEmpty(html) Then
                Return False
            End If

            ' Both quote styles are accepted, and big_file may appear anywhere in the class value.
            Return RegexMatch("class\s*=\s*[""']\s*.*?big_file\s*.*?[""']", html)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function GetPollQuestion(content As String) As String
        ' The trailing "n" of poll-question is optional. The lazy group stops at the first
        ' "</div>", so a div nested in the question cuts it short. The character class lets the
        ' group cross newlines, which "." cannot.
        Dim regexTextControl As New Regex("<div\s*class=""?poll-question?[^>]*>(?<Question>(.|[\n|\r|\r\n|\t])*?)</div>", RegexOptions.IgnoreCase)
        Dim questionMatch As Match = regexTextControl.Match(content)
        If questionMatch.Success Then
            Return questionMatch.Groups("Question").Value.Trim
        Else
            Return String.Empty
        End If
    End Function

End Class
