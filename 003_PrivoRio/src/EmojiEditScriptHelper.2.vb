' A COM-visible object that lets page script set EmojiCode and EmojiID on the settings form it was
' built with. A call that omits emojiID stores an empty ID, and failures are logged.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
<ComVisible(True)> _
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class EmojiEditScriptHelper

    Dim _settings As frmSettings
    Public Sub New(settings As frmSettings)
        _settings = settings
    End Sub

    Public Sub ReplaceReactMessage(emojiCode As String, Optional emojiID As String = "")
        Try
            _settings.EmojiCode = emojiCode
            _settings.EmojiID = emojiID
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
