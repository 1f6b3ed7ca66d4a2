' Handles keystrokes for one string argument of a chat command typed into a text box. When Tab or
' Space is pressed and the argument at the configured word position is still missing, it appends
' an empty pair of double quotes, puts the caret between them and shows the caption in a tooltip
' text box placed beside the typed text. Any other key hides the tooltip. Word positions come from
' ConvertToArray, which splits the box text into anchor tags, quoted strings and bare words, with
' a leading special command character split off as its own token. Caret and pixel work is
' delegated to ChatCommandStringHelper, and most methods log exceptions and return their type's
' default value.
Imports System.Text.RegularExpressions
Imports OM
Imports Helper = PrivoRio.ChatCommandStringHelper

Public Class ChatCommandStringArgType
    Implements IChatCommandArgType


#Region "Variables"

    Private _tBox As TextBox
    Private _txtArgToolTip As TextBox
    Private _currentCharacter As String = String.Empty
    Private _lastCharacter As String
    Private _caption As String
    ''' <summary>
    ''' Zero-based token index of the command part before this argument; the argument itself is
    ''' token _currentPosition + 1 of ConvertToArray's result.
    ''' </summary>
    Private _currentPosition As Short

#End Region


#Region "Constructor"

    Public Sub New(tBox As TextBox, argTooltip As TextBox, caption As String, curPosition As Short)
        Me._tBox = tBox
        Me._txtArgToolTip = argTooltip
        Me._caption = caption
        Me._currentPosition = curPosition
    End Sub

#End Region


#Region "Methods"

    ''' <summary>
    ''' Splits on single spaces, so runs of spaces yield empty entries that are counted here, unlike
    ''' ConvertToArray's tokens.
    ''' </summary>
    Private Function GetWordArrayLength() As Short
        Try
            Return (Me._tBox.Text.Trim().Split(New Char() {" "c})).Length
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Example: text "cmd hello" with position 0 tokenises to cmd and hello; length 2 is greater
    ''' than 1, so "hello" is returned, while plain "cmd" gives "".
    ''' </summary>
    Private Function GetLastWord() As String
        Try
            Dim msg As String = Me._tBox.Text.Trim()

            Dim arrMsg As String() = Me.ConvertToArray(msg)
            If arrMsg.Length > Me._currentPosition + 1 Then
                Return arrMsg(Me._currentPosition + 1)
            Else
                Return ""
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function IsDoubleQuote()
        Try
            Return Me._currentCharacter.Equals(Chr(34))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False after inserting quotes and True when the argument already exists. Example with
    ''' position 0: "cmd" has one token, l is 0 and -1 &lt; 0, so the text becomes cmd "" and the
    ''' tooltip shows; cmd x has two tokens, l - 1 is 0, not below 0, so nothing changes.
    ''' </summary>
    Private Function AddDoubleQuotes() As Boolean
        Try
            Dim text As String = Me._tBox.Text
            Dim l As Short = Me.ConvertToArray(text).Length - 1
            Dim tempText As String = ""
            Dim lastWord As String = ""

            Dim result As Boolean
            If l - 1 < Me._currentPosition Then
                ' A trailing space is reused so the quotes never follow a double space.
                If text.EndsWith(" ") Then
                    tempText = text & Chr(34) & Chr(34)
                Else
                    tempText = text & " " & Chr(34) & Chr(34)
                End If

                result = False
                Me.ShowToolTip()
            Else
                Return True
            End If

            Me._tBox.Text = tempText
            ' A zero-length selection at TextLength - 1 leaves the caret between the two quotes,
            ' ready for the argument text.
            Helper.SetCurPosition(Me._tBox, Me._tBox.TextLength - 1, 0)
            Return result
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetDoubleQuotesCount()
        Try
            ' Counts pieces, which is one more than the number of quotes: a "b" yields 3.
            Return Me._tBox.Text.Split(New Char() {Chr(34)}).Count
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function AddEndWithDoubleQuotes() As Boolean
        Try
            Dim text As String = Me._tBox.Text
            Dim temp As String
            ' The closing quote is added only when the text does not already end with one.
            If Not CheckEndWithDoubleQuote(text) Then
                temp = text & Chr(34)
                Me._tBox.Text = temp
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function CheckStartsWithDoubleQuote(text As String) As Boolean
        Try
            Return text.StartsWith(Chr(34))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function CheckEndWithDoubleQuote(text As String) As Boolean
        Try

            Return text.EndsWith(Chr(34))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function ReplaceDoubleQuote(msg As String)
        Try
            Return Convert.ToString(msg).Replace(Chr(34), "")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Function RemoveHTMLTag()
        Try
            Return Me.RemoveHTMLTag(Me._tBox.Text)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Function RemoveHTMLTag(html As String) As String
        Try
            ' Line breaks in either casing become CRLF before stripping, so "a<br><b>b</b>" yields
            ' a, a new line, then b rather than "ab".
            html = html.Replace("<br>", vbCrLf).Replace("<BR>", vbCrLf).Replace("&nbsp;", " ")
            ' The lazy .*? removes each tag separately instead of everything from the first "<" to
            ' the last ">".
            Return Regex.Replace(html, "<.*?>", "")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Function ReplaceSpaceToNBSP(html As String) As String
        Try
            Return html.Replace(" ", "&nbsp;")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Public Function ReplaceNBSPToSpace(html As String) As String
        Try
            Return html.Replace("&nbsp;", " ")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetLastCharacter() As String
        Return Me.GetLastCharacter(Me._tBox.Text)
    End Function

    Private Function GetLastCharacter(text As String) As String
        Try
            ' Guards Substring, which would throw on a zero-length string.
            If String.IsNullOrEmpty(text) Then Return ""
            Return text.Substring(text.Length - 1, 1)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function


    Private Function ConvertToArray(message As String) As String()
        Try
            Dim hasSpecialCmd As Boolean
            Dim arrMsg As String() = Nothing
            Dim specialCmd As Char = Chr(64)

            ' Paragraph tags are dropped first so they never become tokens or glue onto words.
            message = message.Replace("<p>", "").Replace("</p>", "").Replace("<P>", "").Replace("</P>", "")
            ' An empty message throws here; the exception is logged and Nothing returned.
            If message.Chars(0) = CType(specialCmd, Char) Then
                message = message.Substring(1)
                hasSpecialCmd = True
            End If

            ' Alternatives in order: a whole anchor element, a double-quoted run free of quotes
            ' and "<", a word directly followed by such a quoted run, or any non-space run.
            ' Example: say "hi there" now yields say, "hi there" and now.
            Dim rg As New Regex("(<a[^>]*>([^<]+)</a>)|(""[^""|^<]*"")|([^\s""]+(?=""[^""|^<]*"")|[^\s]+)",
                RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace)
            Dim matches As MatchCollection = rg.Matches(message)

            Dim lastWord As String = String.Empty

            If matches.Count > 0 Then
                Dim k As Short = 0
                ReDim arrMsg(matches.Count - 1)

                ' The stripped special character takes slot 0 and every match shifts up one, so
                ' token positions count it.
                If hasSpecialCmd Then
                    k = 1
                    ReDim arrMsg(matches.Count)
                    arrMsg(0) = CType(specialCmd, String)
                End If

                For i As Short = 0 To matches.Count - 1 Step 1
                    arrMsg(i + k) = matches.Item(i).Value
                Next
            ElseIf hasSpecialCmd Then
                ReDim arrMsg(0)
                arrMsg(0) = CType(specialCmd, String)
            End If

            Return arrMsg
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Function GetWordExceptLast() As String
        Try
            Dim text As String = String.Empty
            text = Me._tBox.Text

            Dim arrVal As String() = Me.ConvertToArray(text)
            ' Rejoins every token but the last with single spaces, so original spacing is not
            ' kept.
            Return String.Join(" ", arrVal, 0, arrVal.Length - 1)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    Private Sub ShowToolTip()
        Try
            Me._txtArgToolTip.Text = Me._caption
            Dim curPosition As Point = Helper.CurrentCharacterPosition(Me._tBox)
            Me._txtArgToolTip.Location = curPosition
            ' Assumes about 8 px per caption character.
            Me._txtArgToolTip.Width = Me._txtArgToolTip.Text.Length * 8
            Me._txtArgToolTip.Size = New Size((Me._txtArgToolTip.Text.Length * 8), Me._txtArgToolTip.Height)

            ' Width is capped at 300 px and the box grows in height instead. The line count is the
            ' caption width divided by 300 px, rounded up, so 120 characters (960 px) give 3.2,
            ' which rounds up to 4, for a height of 60 px.
            If Me._txtArgToolTip.Width > 300 Then
                Me._txtArgToolTip.Width = 300

                Dim len As Integer = 0
                len = CInt(Math.Ceiling(Me._txtArgToolTip.Text.Length * 8 / 300))
                Me._txtArgToolTip.Height = len * 15
            End If

            Me._txtArgToolTip.Show()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub HideToolTip()
        Try
            ' Errors while hiding are ignored without logging.
            If Me._txtArgToolTip Is Nothing Then Return
            Me._txtArgToolTip.Hide()
        Catch ex As Exception

        End Try
    End Sub


    Public Function TextBoxKeyDown(e As KeyEventArgs) As Boolean Implements IChatCommandArgType.TextBoxKeyDown
        Try
            Dim k = e.KeyCode

            Select Case k
                Case Keys.Tab, Keys.Space
                    ' Cleared before the quote check so a stale character never counts.
                    Me._currentCharacter = String.Empty
                    Return Me.AddDoubleQuotes()
                Case Else
                    ' Any key other than Tab or Space dismisses the caption and reports True.
                    Me.HideToolTip()
                    Return True
            End Select
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function



#End Region

End Class
