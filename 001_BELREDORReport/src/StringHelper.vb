' Converts chat text into HTML for display and supplies small text helpers. FormatWhatsAppMarkdown
' splits content at HTML tags and leaves the tags alone. It turns *, _, ~ and backtick markers in
' the text between tags into styled elements, unless LooksLikeQuery matches the text as a SQL
' statement. ConvertUrl rewrites anchors into onclick calls whose argument ToScriptString escapes.
' ConvertNameToLink wraps @mentions of known users, checked against a name set that is loaded once
' from UserServices and kept until ClearMentionUserCache resets it. The remaining functions swap
' line breaks and BR tags, format dates, extract file names, decode note escapes and detect
' right-to-left script.
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports OM.Common
Public Class StringHelper
    ''' <summary>
    ''' A lazily built, case-insensitive set of trimmed user names; Nothing means it has not been
    ''' loaded yet.
    ''' </summary>
    Private Shared _mentionUserNames As HashSet(Of String)

    ''' <summary>
    ''' The pattern is anchored per line (Multiline), so a statement starting on any line counts.
    ''' Leading whitespace or &gt; marks and an optional prefix of up to 40 characters ending in a
    ''' colon may come before the keyword. For example "Bob: select id from t" matches, but a bare
    ''' "select" does not, because the select branch needs a later "from".
    ''' </summary>
    Private Shared ReadOnly QueryStartRegex As New Regex(
        "^[\s>]*(?:[^\r\n:]{0,40}:[ \t]*)?" &
        "(?:" &
        "select\s[\s\S]{1,300}?\sfrom\s|" &
        "insert\s+into\s|" &
        "update\s+\S+\s+set\s|" &
        "delete\s+from\s|" &
        "(?:create|alter|drop|truncate)\s+(?:table|view|index|database|schema|procedure|function|trigger)\s|" &
        "with\s+\S+\s+as\s*\(|" &
        "(?:exec|execute)\s+\w|" &
        "show\s+(?:tables|databases|columns|create)\b|" &
        "(?:desc|describe)\s+[\w.`\[\]]+[ \t;\r]*$|" &
        "explain\s+(?:select|analyze|extended|plan)\b" &
        ")",
        RegexOptions.IgnoreCase Or RegexOptions.Multiline)

    Public Shared Function FormatWhatsAppMarkdown(ByVal content As String) As String
        Try
            If String.IsNullOrEmpty(content) Then Return content
            ' Without any marker character there is nothing to convert.
            If content.IndexOfAny(New Char() {"*"c, "_"c, "~"c, "`"c}) < 0 Then Return content
            ' Text that reads as a SQL statement is returned untouched, so asterisks and
            ' underscores in it are not turned into bold or italics.
            If LooksLikeQuery(content) Then
                Return content
            End If

            ' The capturing group keeps the tags in the split result, so the pieces alternate
            ' between text and tags. Empty pieces come from adjacent tags or from a tag at either
            ' end.
            Dim parts() As String = Regex.Split(content, "(<[^>]+>)")
            Dim sb As New System.Text.StringBuilder()
            For Each part In parts
                If part.Length = 0 Then Continue For
                If part(0) = "<"c Then
                    sb.Append(part)
                Else
                    sb.Append(ApplyWhatsAppMarkers(part))
                End If
            Next
            Return sb.ToString()
        Catch ex As Exception
            Func.LogData(ex)
            ' On any error the original content is returned, so the message still displays.
            Return content
        End Try
    End Function

    Public Shared Function LooksLikeQuery(ByVal content As String) As Boolean
        Try
            If String.IsNullOrEmpty(content) Then Return False
            ' BR tags become newlines so the Multiline ^ anchor sees each visual line. Other tags,
            ' &nbsp; and tabs become spaces before matching.
            Dim s As String = Regex.Replace(content, "<br\s*/?>", vbLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]+>", " ")
            s = s.Replace("&nbsp;", " ").Replace(vbTab, " ")
            Return QueryStartRegex.IsMatch(s)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    Private Shared Function ApplyWhatsAppMarkers(ByVal text As String) As String
        Dim stash As New List(Of String)
        ' Code spans are moved into the stash and replaced by ChrW(2) & index & ChrW(3). This
        ' keeps the bold, italic and strike passes from touching text inside code; the first span
        ' becomes ChrW(2) & "0" & ChrW(3).
        Dim stashBlock As MatchEvaluator = Function(m)
                                               stash.Add("<code class='md-code md-block'>" & m.Groups(1).Value & "</code>")
                                               Return ChrW(2) & CStr(stash.Count - 1) & ChrW(3)
                                           End Function
        Dim stashInline As MatchEvaluator = Function(m)
                                                stash.Add("<code class='md-code'>" & m.Groups(1).Value & "</code>")
                                                Return ChrW(2) & CStr(stash.Count - 1) & ChrW(3)
                                            End Function
        ' Triple backticks are handled first so their content is not taken as inline code. A block
        ' may span lines, but inline code may not.
        text = Regex.Replace(text, "```([\s\S]+?)```", stashBlock)
        text = Regex.Replace(text, "`([^`\r\n]+?)`", stashInline)
        ' A marker counts only when it is not inside a word and not next to whitespace on its
        ' inner side. So "*bold*" becomes strong text, while "a*b*c" and "* x *" stay as they are.
        ' The italic and strike passes use the same rule.
        text = Regex.Replace(text, "(?<![\w*])\*(?![\s*])(.+?)(?<![\s*])\*(?![\w*])", "<strong class='md-bold'>$1</strong>")
        text = Regex.Replace(text, "(?<![\w_])_(?![\s_])(.+?)(?<![\s_])_(?![\w_])", "<em class='md-italic'>$1</em>")
        text = Regex.Replace(text, "(?<![\w~])~(?![\s~])(.+?)(?<![\s~])~(?![\w~])", "<s class='md-strike'>$1</s>")
        ' Stashed code spans are restored last. The placeholder for index 1 cannot match inside
        ' the one for index 10, because ChrW(3) closes each placeholder.
        For i As Integer = 0 To stash.Count - 1
            text = text.Replace(ChrW(2) & CStr(i) & ChrW(3), stash(i))
        Next
        Return text
    End Function
    Public Shared Function ConvertUrl(ByVal msg As String) As String
        ' The href value must be quoted and the quote must be followed directly by >, so href has
        ' to be the tag's last attribute. The link text is captured lazily up to the first </a>.
        Dim pattern As String = "<a\b[^>]*href=['|""](?<href>(.*?))['|""]>(?<url>(.*?))</a>"
        Dim urlRegex As New Regex(pattern, RegexOptions.IgnoreCase)
        Try
            Dim toLink As MatchEvaluator = Function(m)
                                               ' The href is HTML-decoded and then escaped by
                                               ' ToScriptString before it is placed inside the
                                               ' double-quoted openinnewtab argument. The visible
                                               ' link text is kept as matched.
                                               Dim href As String = System.Net.WebUtility.HtmlDecode(m.Groups("href").Value)
                                               Return "<u><a onclick='openinnewtab(""" & ToScriptString(href) & """)' style='color:blue;cursor:hand;'>" & m.Groups("url").Value & "</a></u>"
                                           End Function
            msg = urlRegex.Replace(msg, toLink)
        Catch ex As Exception

        End Try

        ' If Replace threw, msg still holds the input, so the original text is returned.
        Return msg
    End Function
    Friend Shared Function ToScriptString(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In value
            If Char.IsLetterOrDigit(ch) OrElse ":/.?=#%-_~+,;@!*()[]$".IndexOf(ch) >= 0 Then
                sb.Append(ch)
            Else
                sb.Append("\u").Append(AscW(ch).ToString("x4", CultureInfo.InvariantCulture))
            End If
        Next
        Return sb.ToString()
    End Function
    Public Shared Function ConvertNameToLink(ByVal msg As String) As String
        Try
            ' Skips the regex work when the text contains no @ at all.
            If String.IsNullOrEmpty(msg) OrElse msg.IndexOf("@"c) < 0 Then Return msg
            ' The first branch takes a quoted name up to the closing quote. The second takes an
            ' unquoted name up to whitespace or <, cut back to a word boundary. \B requires that
            ' the @ does not follow a word character, so text like a@b is not matched.
            Dim pattern As String = "(\B@""(?<name>.[^""<]*)"")|(\B@(?<name>.[^\s<]*\b))"
            Dim nameRegex As New Regex(pattern, RegexOptions.IgnoreCase)
            msg = nameRegex.Replace(msg, AddressOf ReplaceConvertNameToLink)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return msg
    End Function

    Private Shared Function ReplaceConvertNameToLink(ByVal m As Match) As String
        Try
            Dim name As String = m.Groups("name").Value
            ' An unknown name keeps its original match text, quotes included.
            If Not IsKnownUserName(name) Then Return m.Value
            ' A quoted name loses its quotes in the link text.
            Return String.Format("<a class='mention-user'>@{0}</a>", name)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return m.Value
    End Function

    Private Shared Function IsKnownUserName(ByVal name As String) As Boolean
        Try
            If String.IsNullOrEmpty(name) Then Return False
            ' The first lookup loads every user name once. Users added later are not seen until
            ' ClearMentionUserCache sets the field back to Nothing.
            If _mentionUserNames Is Nothing Then
                Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim users = User.UserServices.GetAllUsers()
                If users IsNot Nothing Then
                    For Each u In users
                        ' Names are trimmed and compared without case, so "Admin " and "admin"
                        ' count as one entry.
                        If Not String.IsNullOrEmpty(u.Name) Then [set].Add(u.Name.Trim())
                    Next
                End If
                _mentionUserNames = [set]
            End If
            Return _mentionUserNames.Contains(name.Trim())
        Catch ex As Exception
            ' If loading throws, the field stays Nothing and the next call tries again.
            Func.LogData(ex)
        End Try
        Return False
    End Function

    Public Shared Sub ClearMentionUserCache()
        _mentionUserNames = Nothing
    End Sub
    Public Shared Function ReplaceNewlineToBR(ByVal content As String)
        ' Only CRLF pairs are converted, so a lone LF is left as it is. Then each non-overlapping
        ' pair of whitespace characters becomes two &nbsp;; for example "a   b" with three spaces
        ' becomes "a&nbsp;&nbsp; b".
        content = content.Replace(vbCrLf, "<BR>").Replace(vbTab, "&emsp;")
        Return System.Text.RegularExpressions.Regex.Replace(content, "\s{2}", "&nbsp;&nbsp;")
    End Function

    Public Shared Function ReplaceNewlineToBROnly(ByVal content As String)
        Return content.Replace(vbCrLf, "<BR>")
    End Function

    Public Shared Function ReplaceBRToNewline(ByVal content As String)
        ' Handles only the two exact spellings <br> and <BR>, and also turns &nbsp; back into
        ' spaces.
        Return content.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ")
    End Function

    Public Shared Function FormatDate(ByVal dt As Date) As String
        ' The invariant culture keeps slash separators whatever the current locale's date
        ' separator is.
        Return dt.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
    End Function
    Public Shared Function FileName(ByVal content As String) As String
        Dim result As String = content
        ' The capture is greedy, so it runs to the last "-" before the closing bracket;
        ' "[File:report-v2.pdf - 12KB]" yields "report-v2.pdf". Without a match the whole content
        ' is returned.
        Dim m As Match = Regex.Match(content, "\[File:(?<filename>.*)-\s*.*\]", RegexOptions.IgnoreCase)
        If m.Success Then
            result = m.Groups("filename").Value.Trim()
        End If
        Return result
    End Function

    Public Shared Function NotesReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        ' Order matters: real double quotes are removed before >DOQS> is turned into one, so only
        ' encoded quotes remain.
        Return msg.Replace(">C>", ",").Replace(">CRLF>", vbCrLf).Replace("""", "").Replace(">DOQS>", """")
    End Function

    Public Shared Function IsRTL(ByVal content As String) As Boolean
        Dim RtlRgx As Regex
        Dim rtl As Boolean = False

        If Not String.IsNullOrEmpty(content) Then
            ' Covers the Arabic and Arabic Supplement blocks, parts of the Arabic presentation
            ' forms, and Hebrew letters. A single such character anywhere makes the text count as
            ' right-to-left.
            RtlRgx = New Regex("[\u0600-\u06ff]|[\u0750-\u077f]|[\ufb50-\ufc3f]|[\ufe70-\ufefc]|[א-ת]")
            rtl = RtlRgx.IsMatch(content)
        End If
        Return rtl

    End Function

End Class
