' Builds the HTML, CSS and script that the bubble-style chat view returns through IChatView. The
' style methods join many CSS blocks from helper classes into one stylesheet string. The markup
' methods format HTML strings that carry message ids and inline click handlers, which call either
' the host through window.external or page script. Several members return fixed values: font
' styles are not editable, no font icon appears in the toolbar, sealed content is hidden and group
' messages start as "server-delivered".
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.Common.Template

Partial Public Class BubbleChatView
    Implements IChatView

    Public Function GetStyles() As String Implements IChatView.GetStyles
        ' The reset block comes first, so the blocks after it can override it. When two rules have
        ' equal specificity, the one appended later wins, so moving a block can change how the
        ' page looks.
        Return BubbleChatViewCSS.GetResetCSS() + vbCrLf +
BubbleChatViewCSS.GetMainCSS() + vbCrLf +
BubbleChatViewCSS.GetFileCSS() + vbCrLf +
BubbleChatViewCSS.GetThemeCSS() + vbCrLf + HtmlHelper.GetAnimationCSS() + vbCrLf +
BubbleChatViewCSS.GetGroupChatUserProfileCSS() + vbCrLf + BrowserHelper.GetCommonCSS() + vbCrLf +
BubbleChatViewCSS.GetBigMonitorCSS() + vbCrLf + HtmlHelper.GetCustomMinBackgroundMessageCSS(True) + vbCrLf + HtmlHelper.GetCustomBackgroundDarkThemeMessageCSS() + vbCrLf + HtmlHelper.GetFileAlreadyExistsCSS() + vbCrLf + BrowserHelper.GetReactMessageCSS() + vbCrLf + OM.Common.HtmlHelper.GetPinMessageCSS() + vbCrLf + HtmlHelper.GetCustomCheckboxCSS() + vbCrLf + BrowserHelper.GetVotePollCSS() + vbCrLf + BrowserHelper.GetNewBubbleHeaderCSS() + vbCrLf + BrowserHelper.GetModernPaletteCSS() + vbCrLf + BrowserHelper.GetNewNotifyCardCSS() + vbCrLf + BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetViewlogStyles() As String Implements IChatView.GetViewlogStyles
        ' The view-log stylesheet adds the viewlog blocks. It leaves out the animation, group
        ' profile, file-exists, reaction and pin blocks that the live chat stylesheet includes.
        Return BubbleChatViewCSS.GetResetCSS() + vbCrLf +
BubbleChatViewCSS.GetMainCSS() + vbCrLf +
BubbleChatViewCSS.GetViewlogCSS() + vbCrLf +
BubbleChatViewCSS.GetFileCSS() + vbCrLf +
BubbleChatViewCSS.GetThemeCSS() + vbCrLf + BrowserHelper.GetCommonCSS() + vbCrLf +
BubbleChatViewCSS.GetBigMonitorCSS() + vbCrLf + HtmlHelper.GetCustomMinBackgroundMessageCSS(True) + vbCrLf + HtmlHelper.GetCustomBackgroundDarkThemeMessageCSS() + vbCrLf + HtmlHelper.GetCustomCheckboxCSS() + vbCrLf + BrowserHelper.GetVotePollCSS() + vbCrLf + BrowserHelper.GetViewLogCommonCSS() & BrowserHelper.GetNewBubbleHeaderCSS() + vbCrLf + BrowserHelper.GetModernPaletteCSS() + vbCrLf + BrowserHelper.GetNewNotifyCardCSS() + vbCrLf + BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetJS(Optional isViewLog As Boolean = False) As String Implements IChatView.GetJS
        ' The same main script is returned whether isViewLog is True or False.
        Return BubbleChatViewJS.GetMainJS()
    End Function

    Public Function GetCommonCSS() As String Implements IChatView.GetCommonCSS

    End Function

    Public Function GetBulletImage(Optional title As String = "", Optional cssClass As String = "") As String Implements IChatView.GetBulletImage
        Try
            ' The bullet image is written from resources to the temp folder only the first time.
            ' Later calls reuse the file on disk, and its local path becomes the img src.
            Dim p As String = System.IO.Path.Combine(TEMP_PATH, "bubble_bullets_new6.png")
            If Not System.IO.File.Exists(p) Then
                My.Resources.bubble_bullets_new6.Save(p)
            End If
            ' The title attribute is added only when a title is given, so an empty title produces
            ' no attribute at all.
            If Not String.IsNullOrEmpty(title) Then
                title = String.Format(" title='{0}'", title)
            End If
            Return String.Format("<img src=""{0}"" class='{1}'{2} />", p, cssClass, title)
        Catch ex As Exception
            ' After the error is logged, the function ends without a Return, so the caller
            ' receives Nothing instead of markup.
            LogData(ex)
        End Try
    End Function

    Public Function GetStarredMessage(messageID As String, Optional cssClass As String = "") As String Implements IChatView.GetStarredMessage
        ' The span id is "sr_" followed by the message id, so each star can be found per message.
        ' Clicking it passes the same id to the host's RemoveStarredMessage.
        Return String.Format("<span id='sr_{2}' class='starred {1}' onclick=""window.external.RemoveStarredMessage('{2}')""><img src=""{0}"" title='Starred Message' /></span>", HtmlHelper.GetStarredImage(""), cssClass, messageID)
    End Function

    Public Function GetAcknowledgementBulletImage(Optional cssClass As String = "") As String Implements IChatView.GetAcknowledgementBulletImage
        Return BrowserHelper.GetAckImg(cssClass)
    End Function

    Public Function GetDefaultFontColor() As String Implements IChatView.GetDefaultFontColor
        Return FromColor(FORE_COLOR)
    End Function

    Public Function IsEditableFontStyle() As Boolean Implements IChatView.IsEditableFontStyle
        Return False
    End Function

    Public Function IsShowFontIconInChatToolbar() As Boolean Implements IChatView.IsShowFontIconInChatToolbar
        Return False
    End Function

    Public Function GetSealMessage(messageID As String) As String Implements IChatView.GetSealMessage
        ' The seal image's click handler passes the message id to the page's removeseal script.
        ' The tooltip text goes through ChangeLanguageForText.
        Return String.Format("<div class='sealed' title='{2}'><img src=""{0}"" onclick='javascript:removeseal(this, ""{1}"");' /></div>", HtmlHelper.GetSealImage(), messageID, ChangeLanguageForText("Click here to see the message"))
    End Function

    Public Function GetSealedStyle(styles As String) As String Implements IChatView.GetSealedStyle
        ' The incoming styles are ignored, and the message body is always hidden. The seal overlay
        ' therefore stays in place until removeseal reveals the content.
        Return "display:none;"
    End Function

    Public Function GetGroupChatDefaultMessageStatus() As String Implements IChatView.GetGroupChatDefaultMessageStatus
        Return "server-delivered"
    End Function

    Public Function GetChatStyles(style As Object) As String Implements IChatView.GetChatStyles
        Return String.Empty
    End Function

    Public Function GetDateHeaderBox(dt As Date) As String Implements IChatView.GetDateHeaderBox
        Dim dtsplit As String
        ' In all three branches this formatted date goes into the dt attribute of the header div.
        Dim sentyear As String = StringHelper.FormatDate(dt)
        ' Only the date parts are compared, so time of day has no effect. For example, a message
        ' sent yesterday at 23:59 and viewed at 00:01 gives 1 and shows "Yesterday". Future dates
        ' give a negative value and fall to Case Else.
        Dim dayDiff As Long = DateDiff(DateInterval.Day, dt.Date, Now.Date)
        Select Case dayDiff
            Case 0
                dtsplit = String.Format("<div class=""dashedline"" dt='{0}'><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>", sentyear)
            Case 1
                dtsplit = String.Format("<div class=""dashedline"" dt='{0}'><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>", sentyear)
            Case Else
                ' Older dates show the two-digit day above the text from ToDateHeaderFormat. For
                ' example, a message from the 5th shows "05" first.
                dtsplit = String.Format("<div class=""dashedline"" dt='{2}'><div class=""dateheader""><div class=""datebox""><span class=""datefont"">{0}<br></span><span class=""monthfont"">{1}</span></div></div></div><div class='sep'></div>", dt.ToString("dd"), ToDateHeaderFormat(dt), sentyear)
        End Select
        Return dtsplit
    End Function

    Public Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String Implements IChatView.GetDeleteMessage

    End Function

    Public Function GetEditMessage(messageID As String,
                                   displayName As String,
                                   sentDate As Date,
                                   bulletStyle As String,
                                   readImg As String,
                                   textStyle As String,
                                   content As String,
                                   Optional replyMessage As String = "",
                                   Optional isChatRoom As Boolean = False, Optional chatKey As String = "") As String Implements IChatView.GetEditMessage

    End Function
End Class
