''' <summary>
''' Builds the HTML block for one chat notification and defines a COM-visible helper whose methods
''' open links through the shell and forward a log request to a CentralLog instance.
''' GetNotificationMessage wraps an optional sender name, an optional timestamp and the message body
''' in nested divs, with an optional background colour and element id. ChatScriptHelper only starts
''' a process for URLs that parse as absolute http, https, ftp, mailto or file URIs, and it gets its
''' CentralLog through the constructor.
''' </summary>
Public Class ApiNotification

    ''' <summary>
    ''' displayName is HTML-encoded, but message is placed into the msg_body div unchanged, so
    ''' callers pass message as ready-made HTML.
    ''' </summary>
    Public Shared Function GetNotificationMessage(displayName As String, displayDate As Date, message As String, color As String, Optional dvID As String = "", Optional displayTime As Boolean = True) As String

        Dim backColor As String = String.Empty

        ' With no colour, the style attribute is left empty rather than omitted.
        If Not String.IsNullOrEmpty(color) Then
            backColor = String.Format("background-color:{0}", color)
        End If

        ' The id attribute is padded with spaces so it can sit directly inside the opening div
        ' tag; an empty dvID leaves the tag with no id.
        If Not String.IsNullOrEmpty(dvID) Then
            dvID = String.Format(" id='{0}' ", dvID)
        End If

        'html tag
        Return "<div " & dvID & " class='notify_container' ><div class='notify' style='" & backColor & "'>" &
               IIf(String.IsNullOrEmpty(displayName), "", "<span class='nickname'>" & System.Net.WebUtility.HtmlEncode(displayName) & ": </span>") &
               "<div class='msg_time'>" & IIf(displayTime, ModCommon.ToFullDateTimeFormat(displayDate), "") & "</div>" &
               "<div class='sep'></div>" & "<div class='msg_body'>" & message & "</div>" &
               "</div></div><br />"
    End Function

End Class

<System.Runtime.InteropServices.ComVisible(True)>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class ChatScriptHelper
    Private _centralLog As CentralLog

    Public Sub New(cLog As CentralLog)
        _centralLog = cLog
    End Sub

    ''' <summary>
    ''' Relative or unparseable text such as "notes.txt" fails the absolute parse and returns False,
    ''' so nothing is launched.
    ''' </summary>
    Private Shared Function IsLinkUrl(url As String) As Boolean
        Dim target As Uri = Nothing
        Return Uri.TryCreate(url, UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps OrElse target.Scheme = Uri.UriSchemeFtp OrElse target.Scheme = Uri.UriSchemeMailto OrElse target.IsFile)
    End Function

    Public Sub OpenURL(url As String)

        If IsLinkUrl(url) Then System.Diagnostics.Process.Start(url)
    End Sub

    Public Sub DownloadFile(url As String, fileAvailable As String)

        ' fileAvailable arrives as text, so "true" in any casing opens the link and any other
        ' value shows the message box instead.
        If fileAvailable.ToLower() = "true" Then
            If IsLinkUrl(url) Then System.Diagnostics.Process.Start(url)
        Else
            MsgBox("File does not exits!")
        End If
    End Sub

    Public Sub ShowMorelog()
        ' Failures inside CentralLog are logged here rather than raised back to the caller.
        Try
            _centralLog.ShowMoreLog()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DebugPrint(msg As String)
        System.Console.WriteLine("***" & msg)
    End Sub

End Class
