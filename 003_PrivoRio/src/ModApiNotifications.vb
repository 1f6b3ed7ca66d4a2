Imports Newtonsoft.Json
Imports OM.Common
Imports OM.User

''' <summary>
''' Builds the HTML fragments that the chat view shows for API and task notifications.
''' </summary>
Public Class ApiNotification

#Region "ApiNotification"
    'TO get link color
    Private Shared Function GetContrastColor(ByVal hexOrRgb As String) As String
        ' Accepts "#rgb" or "#rrggbb", "rgb(r,g,b)", or a .NET colour name, and returns "#000" or
        ' "#fff" for readable text; it returns "" when the input cannot be read.
        Try
            Dim r As Integer, g As Integer, b As Integer
            Dim hex = hexOrRgb.Trim()

            If hex.StartsWith("#") Then
                hex = hex.TrimStart("#"c)
                If hex.Length = 3 Then
                    ' Expands shorthand hex by doubling each digit, so "f80" becomes "ff8800".
                    hex = hex(0) & hex(0) & hex(1) & hex(1) & hex(2) & hex(2)
                End If
                ' Four or five digits return ""; longer strings use only the first six digits, so
                ' an alpha byte in "#rrggbbaa" is ignored.
                If hex.Length < 6 Then Return ""
                r = Convert.ToInt32(hex.Substring(0, 2), 16)
                g = Convert.ToInt32(hex.Substring(2, 2), 16)
                b = Convert.ToInt32(hex.Substring(4, 2), 16)
            ElseIf hex.StartsWith("rgb", StringComparison.OrdinalIgnoreCase) Then

                Dim idx = hex.IndexOf("("c)
                If idx < 0 Then Return ""
                ' Also handles "rgba(1,2,3,0.5)": the split gives four parts and only the first
                ' three are read.
                Dim parts = hex.Substring(idx + 1).TrimEnd(")"c).Split(","c)
                If parts.Length < 3 Then Return ""
                r = Integer.Parse(parts(0).Trim())
                g = Integer.Parse(parts(1).Trim())
                b = Integer.Parse(parts(2).Trim())
            Else
                Dim knownColor = Color.FromName(hex)
                ' Color.FromName gives a colour with all zero components for an unrecognised name,
                ' so the alpha check rejects it.
                If Not knownColor.IsKnownColor AndAlso knownColor.A = 0 Then Return ""
                r = knownColor.R
                g = knownColor.G
                b = knownColor.B
            End If
            ' Weighted brightness from 0 to 255. White gives 255 and so "#000"; (0,0,128) gives
            ' 128*114/1000 = 14.592 and so "#fff".
            Dim brightness = ((r * 299) + (g * 587) + (b * 114)) / 1000
            'If brightness is greater than an arbitrary nmber (140) then decide to select black or white. The number can change, depending on your preference.
            Return IIf(brightness >= 140, "#000", "#fff")
        Catch
            ' A bad hex digit or a non-integer rgb component ends up here and gives "", so no text
            ' colour is applied.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A non-empty color sets the header background, and its contrast colour is applied to the
    ''' nickname and the time. displayName is HTML-encoded, but message, ackStatus and ackButton are
    ''' inserted as given. A starred messageID adds the star markup after the container.
    ''' </summary>
    Public Shared Function GetNotificationMessage(ByVal displayName As String, ByVal displayDate As Date, ByVal message As String, ByVal color As String, _
                                                  Optional ByVal dvID As String = "", Optional ByVal displayTime As Boolean = True, Optional ByVal messageID As String = "",
                                                  Optional ByVal ackStatus As String = "", Optional ByVal ackButton As String = "", Optional ByVal reactedUsers As String = "", Optional ByVal chatKey As String = "", Optional ByVal isOTR As Boolean = False) As String
        Dim bcolor As String = String.Empty
        Dim dynamicTextColor As String = String.Empty
        If Not String.IsNullOrEmpty(color) Then
            bcolor = String.Format("background-color:{0}", color)
            Dim dynamicColor As String = GetContrastColor(color)
            If Not String.IsNullOrEmpty(dynamicColor) Then
                dynamicTextColor = String.Format(" style='color:{0} !important'", dynamicColor)
            End If
        End If
        If Not String.IsNullOrEmpty(dvID) Then
            dvID = String.Format(" id='{0}' ", dvID)
        End If
        Dim IsStarredMessageExists As Boolean = StarredMessagesHelper.CheckMessageExists(messageID)
        Dim starhtml As String = String.Empty
        If IsStarredMessageExists Then
            starhtml = ICHAT_DESIGN.GetStarredMessage(messageID, "")

        End If
        Dim reactionhtml As String = String.Empty
        Dim NICKNAMECOLOR_STYLE As String = String.Empty
        Dim nickName As String = IIf(String.IsNullOrEmpty(displayName), "", String.Format("<span class='nickname notify-context'{1}>{0} </span>", System.Net.WebUtility.HtmlEncode(displayName), dynamicTextColor))
        Dim msgtime As String = IIf(displayTime, String.Format("<div class='msg_time'{1}>{0}</div>", ToFullDateTimeFormat(displayDate), dynamicTextColor), "")
        Dim otrclass As String = IIf(isOTR, "otr='1'", "")
        ' Slot {6} makes the body id "c_" plus messageID. Slots {1} and {2} add the time and user
        ' arguments to the container, and {13} adds otr='1' when isOTR is set.
        Dim msg = String.Format("<div {0} class='notify_container notify-context' {1} {2} {13} ><div class='notify notify-context' style='{3}'>{4}{5}</div><div id='c_{6}' class='msg_body msg_notify notify-context' style='clear: both'>{7}</div>{11}</div>{8}{9}{10}{12}<div class='sep'></div>",
                                dvID, GetTmArg(displayDate), GetUnArg(displayName), bcolor, nickName, msgtime, messageID, message, starhtml, ackStatus, ackButton, reactionhtml, NICKNAMECOLOR_STYLE, otrclass)
        Return msg
    End Function
#End Region

    ''' <summary>
    ''' Deserialises the JSON into TaskNotificationMessage and builds a header with the task icon,
    ''' apiTitle and the current time, followed by the encoded task body. Any exception is logged
    ''' and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetTaskNotificationHtml(apiTitle As String, jsonMessage As String) As String
        Dim html As String = Nothing
        Try
            Dim taskImagePath = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("task_n2", "task_n3"), GetTemplateValue("task_n2.png", "task_n3.png"))

            Dim objMsg = JsonToObject(Of TaskNotificationMessage)(jsonMessage)
            Dim sb = New Text.StringBuilder()
            sb.Append("<div class='notify_container'>")
            sb.Append("<div class='notify-detail'>")
            sb.AppendFormat("<div class='notify-header'><img src=""{0}"" />{1}<div class='msg_time'>{2}</div></div>", taskImagePath, apiTitle, ToFullDateTimeFormat(Now))
            sb.AppendFormat("<div class='notify-taskname'>{0}</div>", System.Net.WebUtility.HtmlEncode(objMsg.Body))
            If Not String.IsNullOrEmpty(objMsg.DueDate) Then
                Dim dueDate As Date = ConvertDateString(objMsg.DueDate).ToLocalTime
                ' A converted due date in 1900 or earlier produces no Due Date row.
                If dueDate.Year > 1900 Then
                    sb.Append("<div class='notify-caption'>Due Date</div>")
                    sb.AppendFormat("<div class='notify-text'>{0}</div>", dueDate)
                End If
            End If
            If Not String.IsNullOrEmpty(objMsg.Assignee) Then
                sb.Append("<div class='notify-caption'>Assignee</div>")
                sb.AppendFormat("<div class='notify-text'>{0}</div>", System.Net.WebUtility.HtmlEncode(objMsg.Assignee))
            End If
            Dim roomName As String = objMsg.Project
            Dim roomImage As String = Nothing

            ' With no Source, Project is treated as a room key: a matching room supplies its name
            ' and photo, while an unmatched key still emits the project row, but with an empty
            ' name and no image. With a Source set, Project is shown as-is with a fixed icon.
            If Not String.IsNullOrEmpty(roomName) Then
                If String.IsNullOrEmpty(objMsg.Source) Then
                    Dim objtoom = ChatRoom.GetChatRoom(roomName)
                    If objtoom IsNot Nothing Then
                        roomName = objtoom.ChatRoomName
                        roomImage = objtoom.PhotoPath
                    Else
                        roomName = String.Empty
                    End If
                Else
                    roomImage = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_25_g, "ot_25_g.png")
                End If
                sb.AppendFormat("<div class='notify-project'><img src=""{0}"" /> {1}</div>", roomImage, System.Net.WebUtility.HtmlEncode(roomName))
            End If
            sb.Append("</div>")
            sb.Append("</div>")
            html = sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return html
    End Function

End Class

''' <summary>
''' Target of JsonToObject in GetTaskNotificationHtml; fields match the JSON keys, and TaskId is not
''' read there.
''' </summary>
Public Class TaskNotificationMessage
    Public TaskId As String
    Public Project As String
    Public Source As String
    Public Assignee As String
    Public DueDate As String
    Public Body As String
End Class
