Imports System.IO
Imports System.Security.Permissions

''' <summary>
''' Represents a bridge between Javascript and .Net code for the Chat Window.
''' </summary>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
<System.Runtime.InteropServices.ComVisible(True)>
Public NotInheritable Class ChatScriptHelper
    ''' <summary>
    ''' Called from page script because the class is COM-visible. Only http, https and mailto links
    ''' are handed to the shell's default handler; anything else is ignored silently.
    ''' </summary>
    Public Sub OpenURL(ByVal url As String)
        Dim target As Uri = Nothing
        If TryGetLinkUri(url, target) Then
            Process.Start(target.AbsoluteUri)
        End If
    End Sub

    Public Sub DownloadFile(ByVal url As String, ByVal fileAvailable As String)
        ' The flag arrives from script as a string, so it is compared case-insensitively with
        ' "true".
        If fileAvailable.ToLower = "true" Then
            Dim target As Uri = Nothing
            If TryGetLinkUri(url, target) Then
                Process.Start(target.AbsoluteUri)
            End If
        Else
            MsgBox("File does not exits!")
        End If
    End Sub

    ''' <summary>
    ''' Returns False for null, empty, relative or unparsable text, and for any other scheme such as
    ''' file. Surrounding whitespace is trimmed before parsing.
    ''' </summary>
    Private Shared Function TryGetLinkUri(ByVal url As String, ByRef target As Uri) As Boolean
        If String.IsNullOrEmpty(url) OrElse Not Uri.TryCreate(url.Trim(), UriKind.Absolute, target) Then Return False
        Return target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeMailto
    End Function
End Class
