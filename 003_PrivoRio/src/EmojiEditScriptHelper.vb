Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports OM.Common.Func

''' <summary>
''' ComVisible lets page script call this object. It only hands the chosen emoji back to the
''' settings form.
''' </summary>
<ComVisible(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class EmojiEditScriptHelper
    Private _settings As frmSettings

    Public Sub New(settings As frmSettings)
        _settings = settings
    End Sub

    ''' <summary>
    ''' Both values are written to the form, and emojiID becomes empty when the caller omits it.
    ''' </summary>
    Public Sub ReplaceReactMessage(emojiCode As String, Optional emojiID As String = "")
        Try
            _settings.EmojiCode = emojiCode
            _settings.EmojiID = emojiID
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
