Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>Text-to-HTML helpers of the log view (the same rules as the other parts' StringHelper).</summary>
Public Class StringHelper

    ''' <summary>Turns each link into one that opens through the page script's openinnewtab.</summary>
    Public Shared Function ConvertUrl(ByVal msg As String) As String
        Dim urlRegex As New Regex("<a\b[^>]*href=['|""](?<href>(.*?))['|""]>(?<url>(.*?))</a>", RegexOptions.IgnoreCase)
        Try
            msg = urlRegex.Replace(msg, Function(m) "<u><a onclick='openinnewtab(""" & ToScriptString(System.Net.WebUtility.HtmlDecode(m.Groups("href").Value)) & """)' style='color:blue;cursor:hand;'>" & m.Groups("url").Value & "</a></u>")
        Catch ex As Exception
            Func.AppendFile("ConvertUrl", ex)
        End Try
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

    Public Shared Function ReplaceNewlineToBR(ByVal content As String) As String
        content = content.Replace(vbCrLf, "<BR>").Replace(vbTab, "&emsp;")
        Return Regex.Replace(content, "\s{2}", "&nbsp;&nbsp;")
    End Function

    Public Shared Function ReplaceNewlineToBROnly(ByVal content As String) As String
        Return content.Replace(vbCrLf, "<BR>")
    End Function

    ''' <summary>The file name in "[File:name - size]", else the text unchanged.</summary>
    Public Shared Function FileName(ByVal content As String) As String
        Dim m As Match = Regex.Match(content, "\[File:(?<filename>.*)-\s*.*\]", RegexOptions.IgnoreCase)
        If m.Success Then Return m.Groups("filename").Value.Trim()
        Return content
    End Function

End Class
