Imports System.Text.RegularExpressions
Imports OM.Common

''' <summary>
''' Represents the chat command function class 
''' This class handles the specified calse common functinalities which are usde in the Listbox and other datatypes
''' </summary>
''' <remarks></remarks>
Public Class ChatCommandFunc

    ''' <summary>
    ''' Converts the message type to array of type
    ''' Ex: "tab name"@user --> "tab name", @user
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns>Array or Nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertToArray(message As String) As String()
        Try
            Dim result() As String = Nothing
            Dim sathi As Char = ChatCommandConstants.AT
            Dim validAt As Boolean

            ' Unlike the instance copy, there is no empty check here. Empty or Nothing input
            ' throws; the exception is logged and Nothing is returned.
            message = message.Replace("<p>", "").Replace("</p>", "").Replace("<P>", "").Replace("</P>", "")

            If message(0) = sathi Then
                message = message.Substring(1)
                validAt = True
            End If

            'Sample Messages
            ' "This is my chatroom" => "This is my chatroom" 
            ' "This is my chatroom"@User1 => "This is my chatroom" @User1 
            ' @User1"This is my chatroom" => @ User1 "This is my chatroom"
            ' @"This is my chatroom" @User1 custom invitation => @ "This is my chatroom" @User1 custom invitation
            ' @ "This is my chatroom" @User1"This is my chatroom" ||=> @ "This is my chatroom" @User1 "This is my chatroom"
            ' @ "This is my chatroom"User1 => @ "This is my chatroom" User1 
            ' @"This is my chatroom"User1 => @ "This is my chatroom" User1 
            ' "This is my chatroom" "This is my chatroom" => "This is my chatroom" "This is my chatroom"
            ' "This is my chatroom""This is my chatroom" => "This is my chatroom" "This is my chatroom"
            ' @ User1 "This is my chatroom"=>@ User1 "This is my chatroom"
            ' "This is my chatroom" User1=>"This is my chatroom" User1 
            ' "This is my chatroom"User1=>"This is my chatroom"User1

            ' This uses the same pattern and array layout as
            ' ChatCommandListBoxArgType.ConvertToArray, so change both together. "@bob x" gives
            ' {"@", "bob", "x"}.
            Dim pattern As String = "(<a[^>]*>([^<]+)</a>)|(""[^""|^<]*"")|([^\s""]+(?=""[^""|^<]*"")|[^\s]+)"

            Dim rg As New Regex(pattern, RegexOptions.IgnorePatternWhitespace Or RegexOptions.Multiline Or _
                                              RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Dim match As MatchCollection = rg.Matches(message)
            Dim tmpString As String = String.Empty

            If match.Count > 0 Then
                Dim diff As Int16 = 0
                ReDim result(match.Count - 1)

                If validAt Then
                    diff = 1
                    ReDim result(match.Count)
                    result(0) = sathi
                End If

                For itr As Int16 = 0 To CType(match.Count - 1, Int16)
                    result(CType(itr + diff, Int16)) = match(itr).Value
                Next
            Else
                If validAt Then
                    ReDim result(0)
                    result(0) = sathi
                End If
            End If
            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Besides removing the paragraph tags, this collapses the exact text /p &lt;A&gt;" "&lt;/A&gt;
    ''' into /p &lt;A&gt;""&lt;/A&gt;, case-sensitively. ConvertToArray strips tags inline and does
    ''' not apply this step.
    ''' </summary>
    Public Shared Function ReplaceParagraphTag(msg As String)
        Try
            Return msg.Replace("<p>", "").Replace("</p>", "").Replace("<P>", "").Replace("</P>", "").Replace("/p <A>"" ""</A>", "/p <A>""""</A>")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
