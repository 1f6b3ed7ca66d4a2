' Turns text matched by registered regular expressions into clickable HTML links and routes clicks
' on those links back to a handler. AddRegex stores a key, a pattern and an OpenPluginMessage
' delegate in one shared list seen by every caller. ReplaceMessage wraps each match in an anchor
' whose onclick calls window.external.OpenPluginMessage with the key and the matched text. The
' shared OpenPluginMessage method takes those same two values, looks the key up and invokes its
' delegate, so removing a key makes later calls for it do nothing.
Imports OM.Plugin
Imports OM.Common

Public Class PluginReplaceMessage

    ''' <summary>
    ''' List order is registration order, and that is the order in which ReplaceMessage applies the
    ''' patterns.
    ''' </summary>
    Private Shared _regexMessages As List(Of PluginReplaceMessageDetail) = New List(Of PluginReplaceMessageDetail)

    Public Sub New()
    End Sub

    Public Shared Sub AddRegex(ByVal key As String, ByVal regex As String, ByVal delegatePluginMessage As OpenPluginMessage)
        Try
            ' Keys are unique. Adding an existing key is ignored, and the first pattern and
            ' delegate stay, so call RemoveRegex first to replace one.
            If Not CheckRegexExists(key) Then
                _regexMessages.Add(New PluginReplaceMessageDetail() With {.Key = key, .Regex = regex, .DelegatePluginMessage = delegatePluginMessage})
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveRegex(ByVal key As String)
        Try
            Dim msg As PluginReplaceMessageDetail = GetRegex(key)

            ' An unknown key is a no-op.
            If (msg Is Nothing) Then
                Return
            End If
            _regexMessages.Remove(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckRegexExists(ByVal key As String) As Boolean
        Try
            ' Keys are compared exactly and case-sensitively. If this throws, the exception is
            ' logged and the function ends without a value, returning False.
            Return _regexMessages.Where(Function(r) r.Key = key).Count > 0
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Shared Function GetRegex(ByVal key As String) As PluginReplaceMessageDetail
        Try
            ' Returns Nothing when the key is not registered.
            Return _regexMessages.Where(Function(r) r.Key = key).FirstOrDefault
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Function ReplaceMessage(ByVal msg As String) As String
        Try
            If _regexMessages Is Nothing OrElse _regexMessages.Count = 0 Then
                Return msg
            End If
            ' Patterns run in registration order. Each one runs over the text as already rewritten
            ' by earlier ones, skipping the links those produced.
            For Each rAr As PluginReplaceMessageDetail In _regexMessages
                ' The pattern is compiled on every call and matched case-insensitively. An invalid
                ' pattern throws, is logged, and skips the remaining patterns, while msg keeps the
                ' rewrites already made.
                Dim regex As New System.Text.RegularExpressions.Regex(rAr.Regex, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If (regex.IsMatch(msg)) Then
                    Dim pluginKey As String = rAr.Key
                    ' Existing anchors are collected before this pattern replaces anything, so
                    ' only links already in the text are protected. Singleline lets the link text
                    ' span line breaks.
                    Dim links As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(msg, "<a class='light-blue-link' onclick='window\.external\.OpenPluginMessage\([^']*\)'>.*?</a>", System.Text.RegularExpressions.RegexOptions.Singleline)
                    msg = regex.Replace(msg, Function(m As System.Text.RegularExpressions.Match) If(OverlapsLink(m, links), m.Value, "<a class='light-blue-link' onclick='window.external.OpenPluginMessage(" & ToScriptString(pluginKey) & "," & ToScriptString(System.Net.WebUtility.HtmlDecode(m.Value)) & ")'>" & m.Value & "</a>"))
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return msg
    End Function

    Private Shared Function OverlapsLink(ByVal m As System.Text.RegularExpressions.Match, ByVal links As System.Text.RegularExpressions.MatchCollection) As Boolean
        For Each l As System.Text.RegularExpressions.Match In links
            ' This is a half-open overlap test. A match covering 10–14 and a link starting at 15
            ' give 15 < 15 false, so text that only touches a link is still wrapped.
            If m.Index < l.Index + l.Length AndAlso l.Index < m.Index + m.Length Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function ToScriptString(ByVal value As String) As String
        ' Builds a double-quoted script literal. Nothing gives "".
        Dim sb As New System.Text.StringBuilder("""")
        If value IsNot Nothing Then
            For Each c As Char In value
                If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = " "c Then
                    sb.Append(c)
                Else
                    sb.Append("\u").Append(Convert.ToInt32(c).ToString("x4"))
                End If
            Next
        End If
        Return sb.Append("""").ToString()
    End Function

    Public Shared Sub OpenPluginMessage(ByVal key As String, ByVal matchedmsg As String)
        Try
            Dim pluginM As PluginReplaceMessageDetail = GetRegex(key)
            If pluginM Is Nothing Then
                Return
            End If
            ' Receives the decoded match text. Exceptions thrown by the delegate are logged.
            pluginM.DelegatePluginMessage.Invoke(matchedmsg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearRegex()
        Try
            _regexMessages.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class

Class PluginReplaceMessageDetail

    Public Key As String
    Public Regex As String
    Public DelegatePluginMessage As OM.Plugin.OpenPluginMessage

End Class
