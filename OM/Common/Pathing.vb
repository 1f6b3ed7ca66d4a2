Imports System.Text
Imports System.Text.RegularExpressions

Namespace Common

    ''' <summary>
    ''' Turns the web addresses, local and network paths and @names in a chat message into links the chat page
    ''' opens through window.external (OpenInNewTab, OpenPath), and back.
    ''' </summary>
    Public Module Pathing

        ' Text outside tags and outside existing links; a match inside <a>..</a> or a tag is left alone.
        Private ReadOnly _skip As New Regex("<a\b[^>]*>.*?</a>|<[^>]+>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private ReadOnly _url As New Regex("\b(?:(?:https?|ftp)://|www\.)[^\s<>""']+[^\s<>""'.,;:!?)\]]", RegexOptions.IgnoreCase)
        Private ReadOnly _localPath As New Regex("(?:\b[a-zA-Z]:\\|\\\\[\w.$-]+\\|file:///)[^\s<>""'|?*]*[^\s<>""'|?*.,;:!)]", RegexOptions.IgnoreCase)

        ''' <summary>Applies the replacement to the text outside tags and existing links.</summary>
        Private Function ReplaceOutsideTags(html As String, pattern As Regex, replace As MatchEvaluator) As String
            If String.IsNullOrEmpty(html) Then Return html
            Dim sb As New StringBuilder()
            Dim last As Integer = 0
            For Each m As Match In _skip.Matches(html)
                sb.Append(pattern.Replace(html.Substring(last, m.Index - last), replace))
                sb.Append(m.Value)
                last = m.Index + m.Length
            Next
            sb.Append(pattern.Replace(html.Substring(last), replace))
            Return sb.ToString()
        End Function

        Private Function JsArg(value As String) As String
            Return HttpHtmlEncode(EscapeSingleQuotes(value))
        End Function

        ''' <summary>Web addresses (http, https, ftp, www.) become links that open in the browser.</summary>
        Public Function ConvertUrl(text As String) As String
            Return ReplaceOutsideTags(text, _url,
                Function(m)
                    Dim url As String = HttpHtmlDecode(m.Value)
                    If url.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then url = "http://" & url
                    Return String.Format("<a href=""{0}"" onclick=""window.external.OpenInNewTab('{1}');return false;"">{2}</a>", HttpHtmlEncode(url), JsArg(url), m.Value)
                End Function)
        End Function

        Public Function ConvertUrlsToLinks(text As String) As String
            Return ConvertUrl(text)
        End Function

        ''' <summary>Local and network paths (C:\..., \\server\..., file:///) become links that open the folder or file.</summary>
        Public Function ConvertLocalPath(text As String) As String
            Return ReplaceOutsideTags(text, _localPath,
                Function(m)
                    Dim path As String = ConvertFileUriToLocalPath(HttpHtmlDecode(m.Value))
                    Return String.Format("<a href=""#"" class=""localpath"" onclick=""window.external.OpenPath('{0}');return false;"">{1}</a>", JsArg(path), m.Value)
                End Function)
        End Function

        ''' <summary>@names of known users become marked mentions.</summary>
        Public Function ConvertNameToLink(text As String) As String
            If String.IsNullOrEmpty(text) OrElse Not text.Contains("@") Then Return text
            Dim result As String = text
            For Each u As User.UserInfo In User.UserCollection.GetAllUsers().Where(Function(x) Not String.IsNullOrEmpty(x.Name)).OrderByDescending(Function(x) x.Name.Length)
                Dim pattern As New Regex("(?<![\w>])@" & Regex.Escape(HttpHtmlEncode(u.Name)) & "(?!\w)", RegexOptions.IgnoreCase)
                result = ReplaceOutsideTags(result, pattern, Function(m) String.Format("<span class=""atname"" uid=""{0}"">{1}</span>", u.UserId, m.Value))
            Next
            Return result
        End Function

        ''' <summary>The ids (comma separated) of the known users the text mentions as @name; empty when none.</summary>
        Public Function GetUserIdsFromAtName(text As String) As String
            If String.IsNullOrEmpty(text) OrElse Not text.Contains("@") Then Return String.Empty
            Dim ids As New List(Of String)
            For Each u As User.UserInfo In User.UserCollection.GetAllUsers()
                If String.IsNullOrEmpty(u.Name) Then Continue For
                If Regex.IsMatch(text, "(?<!\w)@" & Regex.Escape(u.Name) & "(?!\w)", RegexOptions.IgnoreCase) Then ids.Add(CStr(u.UserId))
            Next
            Return String.Join(",", ids.Distinct())
        End Function

        ''' <summary>The links of an HTML fragment replaced by their text.</summary>
        Public Function RemoveAnchorTag(html As String) As String
            If String.IsNullOrEmpty(html) Then Return html
            Return Regex.Replace(html, "</?a\b[^>]*>", "", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>True when the text is a local or network path (not a web address).</summary>
        Public Function IsLocalPath(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            Return Regex.IsMatch(text.Trim(), "^(?:[a-zA-Z]:\\|\\\\[\w.$-]+\\|file:///)", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>A path as it is copied to others: a mapped network drive is written as its \\server\share path.</summary>
        Public Function CopyLocalPath(path As String) As String
            If String.IsNullOrEmpty(path) Then Return path
            Return UNCHelper.GetUNCPath(path.Trim())
        End Function

        ''' <summary>Paths on mapped network drives in the text written as \\server\share paths (when CONVERT_TO_NETWORK_PATH).</summary>
        Public Function ConvertUNCPath(text As String) As String
            If String.IsNullOrEmpty(text) OrElse Not CONVERT_TO_NETWORK_PATH Then Return text
            Return Regex.Replace(text, "\b[a-zA-Z]:\\[^\s<>""'|?*]*", Function(m) UNCHelper.GetUNCPath(m.Value))
        End Function

        ''' <summary>A file path as a file:/// URI the pages can load.</summary>
        Public Function ToAbsPath(path As String) As String
            Return ToAbsolutePath(path)
        End Function

    End Module

End Namespace
