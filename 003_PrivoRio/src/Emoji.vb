' Builds the emoji stylesheet and converts emoji text through script in the main browser page. It
' also supplies a COM-visible helper that routes a picked emoji to its target. The helper holds
' one Emoji instance and reads its flags to pick a target: a reaction message, the settings form,
' or a chat form's input box. It also persists recent-emoji data to a file as raw text.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports OM.Common.Func

Public Class Emojicss
    Public Shared Function GetEmojiMenuCSS() As String
        Dim path As String = OM.Common.Func.ConvertApostrophe(New Uri(EMOJIIMGPATH, True).AbsoluteUri)
        ' An XML literal is used as a multi-line template; the embedded path expressions are
        ' inserted as text content, and Value returns that text unescaped.
        Dim xml As XElement = <string>
.icon-emoji {
font-size:inherit;height:3ex;width:3.1ex;min-height:22px;min-width:22px;max-height:22px;max-width:22px;display:inline-block;margin:-.2ex .15em .2ex;line-height:normal;vertical-align:middle}img.emojione{ resize: none;width:auto 
}
.emoji-cat-0 {
background-image: url("<%= path %>/cat0.png");
}
.emoji-cat-1 {
background-image: url("<%= path %>/cat1.png");
}
.emoji-cat-2 {
background-image: url("<%= path %>/cat2.png");
}
.emoji-cat-3 {
background-image: url("<%= path %>/cat3.png");
}
.emoji-cat-4 {
background-image: url("<%= path %>/cat4.png");
}
.icon-emoji{
margin-top:-4px;
}
           </string>

        Return xml.Value
    End Function

    ''' <summary>
    ''' Passes the text through the page's getemojicode script function. The input comes back
    ''' unchanged if there is no document, the script returns null or empty, or the call throws.
    ''' </summary>
    Public Shared Function ReplaceEmojiToCode(htm As String) As String
        Dim oldData As String = htm
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = CStr(frmMain.WBrowser.Document.InvokeScript("getemojicode", New String() {htm}))
                If String.IsNullOrEmpty(htm) Then
                    htm = oldData
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return htm
    End Function

End Class


''' <summary>
''' ComVisible exposes the public methods to COM callers such as browser script.
''' </summary>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
<ComVisibleAttribute(True)>
Public NotInheritable Class EmojiScriptHelper
    Private _emoji As Emoji

    Public Sub New(ByVal emo As Emoji)
        _emoji = emo
    End Sub

    ''' <summary>
    ''' Returns the whole file's text, or an empty string when the file does not exist; setStorge
    ''' overwrites or creates the same file.
    ''' </summary>
    Public Function getStorge() As String
        Try
            If File.Exists(RECENTEMOJIPATH) Then
                Using reader As New StreamReader(RECENTEMOJIPATH)
                    Return reader.ReadToEnd()
                End Using
            Else
                Return ""
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub setStorge(ByVal str As String)
        File.WriteAllText(RECENTEMOJIPATH, str)
    End Sub

    ''' <summary>
    ''' Checked in a fixed order: a reaction message wins over the settings form, which wins over
    ''' inserting into a chat. Each of the first two exits early.
    ''' </summary>
    Public Sub ConvertEmoji(data As String, ByVal chatKey As String)
        Try

            If _emoji.IsReactMessage Then
                Actions.SendEmojiReactMessage(_emoji.FChat, _emoji.FViewLog, chatKey, _emoji.MessageID, data, _emoji.MessageDate, False)
                If _emoji.FChat IsNot Nothing Then
                    _emoji.FChat.HideEmojiWindow()
                    If DEFAULTVIEW Then
                        frmMain.BringToFront()
                    Else
                        _emoji.FChat.BringToFront()
                    End If
                ElseIf _emoji.FViewLog IsNot Nothing Then
                    _emoji.FViewLog.HideEmojiWindow()
                    _emoji.FViewLog.BringToFront()
                End If

                Exit Sub
            End If

            If _emoji.FSettings IsNot Nothing Then
                _emoji.FSettings.ReplaceDefaultEmoji(data)
                _emoji.CloseEmoji()

                Exit Sub
            End If

            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If chatForm Is Nothing Then Exit Sub


            If IS_WINDOWS_10 Then
                ' Appending to SelectedText keeps any selection and puts the emoji after it:
                ' selection "ab" plus ":)" becomes "ab:)".
                chatForm.txtSend.SelectedText &= data
            Else
                ' On systems other than Windows 10 the emoji is first converted by the page
                ' script.
                chatForm.txtSend.SelectedText &= Emojicss.ReplaceEmojiToCode(data)
            End If
            ' Focus and window ordering change only when HideEmojiWindow reports True.
            If chatForm.HideEmojiWindow() Then
                chatForm.webChat.Focus()

                chatForm.txtSend.Focus()
                If DEFAULTVIEW Then
                    frmMain.BringToFront()
                Else
                    chatForm.BringToFront()
                End If
            End If
            chatForm.txtSend.SelectionStart = chatForm.txtSend.SelectionStart
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Public Sub GetIEVersion(ByVal data As String)
        Try

            ' Errors from forwarding the value are logged, not passed back to the caller.
            _emoji.SetIEVersion(data)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
