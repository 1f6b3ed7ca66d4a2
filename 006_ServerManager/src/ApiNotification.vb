Imports System.Web
Public Class ApiNotification
    ''' <summary>
    ''' Builds the HTML for one notification block. Only displayName is HTML-encoded; message is
    ''' inserted as given, so callers must pass text that is already valid markup. A non-empty color
    ''' becomes an inline background-color style, and an empty one leaves the style attribute empty.
    ''' </summary>
    Public Shared Function GetNotificationMessage(ByVal displayName As String, ByVal displayDate As DateTime, ByVal message As String, ByVal color As String, Optional ByVal dvID As String = "", Optional displayTime As Boolean = True) As String
        Dim notificationColor As String = String.Empty
        If Not String.IsNullOrEmpty(color) Then notificationColor = String.Format("background-color:{0}", color)
        If (Not String.IsNullOrEmpty(dvID)) Then
            ' The id attribute is padded with spaces so it sits cleanly inside the opening div
            ' tag; an empty dvID leaves the outer div without an id.
            dvID = String.Format(" id='{0}' ", dvID)
        End If

        ' IIf evaluates both branches, so HtmlEncode always runs, which does no harm for an empty
        ' name. The time uses a 12-hour clock: 14:05 renders as 02:05 with the culture's PM
        ' designator.
        Return "<div " & dvID & " class='notify_container' ><div class='notify' style='" & notificationColor & "'>" & IIf(String.IsNullOrEmpty(displayName), "", "<span class='nickname'>" & System.Net.WebUtility.HtmlEncode(displayName) & ": </span>") & "<div class='msg_time'>" & _
               IIf(displayTime, displayDate.ToString("hh:mm tt"), "") & "</div>" & _
               "<div class='sep'></div>" & _
               "<div class='msg_body'>" & message & "</div></div></div><br />"
    End Function
End Class
