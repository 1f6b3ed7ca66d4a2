Imports System.Text
Imports System.Text.RegularExpressions

Namespace ChatCommands

    ''' <summary>
    ''' Recognises and runs the chat commands typed in a chat box ("/b", "/c user text", "@user text"...).
    ''' </summary>
    Public NotInheritable Class CommandService

        Public Const AT As String = "@"

        ''' <summary>
        ''' Splits the typed text into words; a quoted part stays one word and "@" at the start
        ''' is a word of its own, so "@bob hi" gives {"@", "bob", "hi"}.
        ''' </summary>
        Public Shared Function SplitCommand(text As String) As String()
            Dim words As New List(Of String)
            If String.IsNullOrEmpty(text) Then Return words.ToArray()
            If text.StartsWith(AT) Then
                words.Add(AT)
                text = text.Substring(1)
            End If
            For Each m As Match In Regex.Matches(text, "(""[^""]*"")|(\S+)")
                words.Add(m.Value)
            Next
            Return words.ToArray()
        End Function

        ''' <summary>
        ''' Runs the command the text starts with. False when the text is no registered command or
        ''' the command did not handle it.
        ''' </summary>
        Public Shared Function ProcessChatCommand(chatKey As String, text As String) As Boolean
            Try
                Dim words = SplitCommand(text)
                If words.Length = 0 Then Return False
                Dim cmd = CommandFactory.GetCommand(words(0))
                If cmd Is Nothing OrElse cmd.Handler Is Nothing Then Return False
                Return cmd.Handler(chatKey, words, text)
            Catch ex As Exception
                Common.Func.LogData("CommandService-ProcessChatCommand", ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' True when the text being typed starts a registered command ("@" only while isAtCommand):
        ''' cmd and args give the command and the arguments it takes.
        ''' </summary>
        Public Shared Function IsValidCmd(chatKey As String, text As String, isAtCommand As Boolean, ByRef cmd As String, ByRef args As ChatCommandArgs()) As Boolean
            Try
                Dim words = SplitCommand(text)
                If words.Length = 0 Then Return False
                If words(0) = AT AndAlso Not isAtCommand Then Return False
                Dim found = CommandFactory.GetCommand(words(0))
                If found Is Nothing Then Return False
                ' "/b" alone, or "/c " with its arguments following; "/bx" is no command.
                If words(0) <> AT AndAlso text.Length > found.Name.Length AndAlso Not Char.IsWhiteSpace(text(found.Name.Length)) Then Return False
                cmd = found.Name
                args = found.Args
                Return True
            Catch ex As Exception
                Common.Func.LogData("CommandService-IsValidCmd", ex)
            End Try
            Return False
        End Function

        ''' <summary>The help text of the commands shown in help, one block per command.</summary>
        Public Shared Function GetCommandsHelp() As StringBuilder
            Dim sb As New StringBuilder
            For Each c In CommandFactory.GetCommands()
                If c.ShowInHelp Then sb.AppendFormat("<div>{0}</div><br />", c.Help)
            Next
            Return sb
        End Function

    End Class

End Namespace
