' Supplies the bubble-style chat view's HTML, CSS and script fragments through the IChatView
' contract, which callers use to assemble the chat page. The style methods stitch many stylesheet
' providers into one string in a fixed order, and the markup methods wrap message IDs and dates
' into snippets whose click handlers call back into the host through window.external or into page
' script functions. Images are either generated by helpers or written once from embedded resources
' into the temp folder and referenced by file path.
Partial Public Class BubbleChatView
    Implements IChatView

#Region "Methods"

    Public Function GetStyles() As String Implements IChatView.GetStyles
        ' Reset rules come first, and the other blocks follow in a fixed order, separated by
        ' newlines. Under the normal CSS cascade, later blocks override earlier rules of equal
        ' specificity, so reordering can change how the page looks.
        Return BubbleChatViewCSS.GetResetCSS() & vbNewLine &
               BubbleChatViewCSS.GetMainCSS() & vbNewLine &
               BubbleChatViewCSS.GetFileCSS() & vbNewLine &
               BubbleChatViewCSS.GetThemeCSS() & vbNewLine &
               HtmlHelper.GetAnimationCSS() & vbNewLine &
               BubbleChatViewCSS.GetGroupChatUserProfileCSS() & vbNewLine &
               BrowserHelper.GetCommonCSS() & vbNewLine &
               BubbleChatViewCSS.GetBigMonitorCSS() & vbNewLine &
               HtmlHelper.GetCustomMinBackgroundMessageCSS(True) & vbNewLine &
               HtmlHelper.GetCustomBackgroundDarkThemeMessageCSS() & vbNewLine &
               HtmlHelper.GetFileAlreadyExistsCSS() & vbNewLine &
               BrowserHelper.GetReactMessageCSS() & vbNewLine &
               OM.Common.HtmlHelper.GetPinMessageCSS() & vbNewLine &
               HtmlHelper.GetCustomCheckboxCSS() & vbNewLine &
               BrowserHelper.GetVotePollCSS() & vbNewLine &
               BrowserHelper.GetNewBubbleHeaderCSS() & vbNewLine &
               BrowserHelper.GetModernPaletteCSS() & vbNewLine &
               BrowserHelper.GetNewNotifyCardCSS() & vbNewLine &
               BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetViewlogStyles() As String Implements IChatView.GetViewlogStyles
        ' The view-log stylesheet adds the view-log block right after the main rules and leaves
        ' out the animation, group profile, file-exists, reaction and pin blocks that the live
        ' chat includes.
        Return BubbleChatViewCSS.GetResetCSS() & vbNewLine &
               BubbleChatViewCSS.GetMainCSS() & vbNewLine &
               BubbleChatViewCSS.GetViewlogCSS() & vbNewLine &
               BubbleChatViewCSS.GetFileCSS() & vbNewLine &
               BubbleChatViewCSS.GetThemeCSS() & vbNewLine &
               BrowserHelper.GetCommonCSS() & vbNewLine &
               BubbleChatViewCSS.GetBigMonitorCSS() & vbNewLine &
               HtmlHelper.GetCustomMinBackgroundMessageCSS(True) & vbNewLine &
               HtmlHelper.GetCustomBackgroundDarkThemeMessageCSS() & vbNewLine &
               HtmlHelper.GetCustomCheckboxCSS() & vbNewLine &
               BrowserHelper.GetVotePollCSS() & vbNewLine &
               BrowserHelper.GetViewLogCommonCSS() & BrowserHelper.GetNewBubbleHeaderCSS() & vbNewLine &
               BrowserHelper.GetModernPaletteCSS() & vbNewLine &
               BrowserHelper.GetNewNotifyCardCSS() & vbNewLine &
               BrowserHelper.GetMarkdownCSS()
    End Function

    Public Function GetJS(Optional isViewLog As Boolean = False) As String Implements IChatView.GetJS
        Return BubbleChatViewJS.GetMainJS()
    End Function

    Public Function GetCommonCSS() As String Implements IChatView.GetCommonCSS
    End Function

    Public Function GetBulletImage(Optional title As String = "", Optional cssClass As String = "") As String Implements IChatView.GetBulletImage
        Try
            ' The bullet image is written from the embedded resource only when the temp file is
            ' missing, so later calls reuse the file already on disk.
            Dim bulletImgFilePath As String = IO.Path.Combine(TEMP_PATH, "bubble_bullets_new6.png")
            If Not IO.File.Exists(bulletImgFilePath) Then
                My.Resources.bubble_bullets_new6.Save(bulletImgFilePath)
            End If
            ' The title attribute is emitted only for a non-empty title; for example "Sent"
            ' becomes " title='Sent'", which is then placed right after the class attribute.
            If Not String.IsNullOrEmpty(title) Then title = String.Format(" title='{0}'", title)
            Return String.Format("<img src=""{0}"" class='{1}'{2} />", bulletImgFilePath, cssClass, title)
        Catch ex As Exception
            ' After logging, the function ends without a Return, so it yields Nothing, the default
            ' for String.
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetStarredMessage(messageID As String, Optional cssClass As String = "") As String Implements IChatView.GetStarredMessage
        ' Placeholder {2}, the message ID, fills both the span ID (sr_ plus the ID) and the
        ' argument passed to the host's RemoveStarredMessage, so the host can find and remove that
        ' exact element.
        Return String.Format("<span id='sr_{2}' class='starred {1}' onclick=""window.external.RemoveStarredMessage('{2}')""><img src=""{0}"" title='Starred Message' /></span>",
                             HtmlHelper.GetStarredImage(""), cssClass, messageID)
    End Function

    Public Function GetAcknowledgementBulletImage(Optional cssClass As String = "") As String Implements IChatView.GetAcknowledgementBulletImage
        Return BrowserHelper.GetAckImg(cssClass)
    End Function

    Public Function GetDefaultFontColor() As String Implements IChatView.GetDefaultFontColor
        ' Converts the template's foreground color into the string form the page uses for the
        ' default font color.
        Return OM.Common.Modcommon.FromColor(OM.Common.Template.FORE_COLOR)
    End Function

    Public Function IsEditableFontStyle() As Boolean Implements IChatView.IsEditableFontStyle
        Return False
    End Function

    Public Function IsShowFontIconInChatToolbar() As Boolean Implements IChatView.IsShowFontIconInChatToolbar
        Return False
    End Function

    Public Function GetSealMessage(messageID As String) As String Implements IChatView.GetSealMessage
        ' Clicking the seal image passes the image element and the message ID to the page's
        ' removeseal function, and the tooltip shows localized hint text.
        Return String.Format("<div class='sealed' title='{2}'><img src=""{0}"" onclick='javascript:removeseal(this, ""{1}"");' /></div>",
                             HtmlHelper.GetSealImage(), messageID, ChangeLanguageForText("Click here to see the message"))
    End Function

    Public Function GetSealedStyle(styles As String) As String Implements IChatView.GetSealedStyle
        ' Sealed message content is always hidden, whatever styles are passed in, until the seal
        ' is removed.
        Return "display:none;"
    End Function

    Public Function GetGroupChatDefaultMessageStatus() As String Implements IChatView.GetGroupChatDefaultMessageStatus
        Return "server-delivered"
    End Function

    Public Function GetChatStyles(style As Object) As String Implements IChatView.GetChatStyles
        Return String.Empty
    End Function

    Public Function GetDateHeaderBox(dt As Date) As String Implements IChatView.GetDateHeaderBox
        Dim dtStr As String = StringHelper.FormatDate(dt)
        ' Counts calendar days from the message date to today. 0 gives the Today header and 1
        ' gives the Yesterday header. Any other result, including negative values for future
        ' dates, falls through to the generic box.
        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)
            Case 0
                ' The dt attribute holds the formatted date on every header variant, so script can
                ' read it back from the dashedline element.
                Dim todayHeader As String = String.Format("<div class=""dashedline"" dt='{0}'><div class=""todaydateheader""><div class=""todaydatebox""><span class=""todaydatefont"">Today</span></div></div></div><div class='sep'></div>", dtStr)
                Return todayHeader
            Case 1
                Dim yesterdayHeader As String = String.Format("<div class=""dashedline"" dt='{0}'><div class=""dateheader""><div class=""yesterdaydatebox""><span class=""todaydatefont"">Yesterday</span></div></div></div><div class='sep'></div>", dtStr)
                Return yesterdayHeader
            Case Else
                ' The generic box shows the two-digit day on the first line (for example "07") and
                ' the month text from ToDateHeaderFormat below it. Placeholder {2} carries the
                ' formatted date.
                Return String.Format("<div class=""dashedline"" dt='{2}'><div class=""dateheader""><div class=""datebox""><span class=""datefont"">{0}<br></span><span class=""monthfont"">{1}</span></div></div></div><div class='sep'></div>", dt.ToString("dd"),
                                     OM.Common.Modcommon.ToDateHeaderFormat(dt), dtStr)
        End Select
    End Function

    Public Function GetDeleteMessage(messageID As String, displayName As String, sentDate As Date) As String Implements IChatView.GetDeleteMessage
    End Function

    Public Function GetEditMessage(messageID As String, displayName As String, sentDate As Date, bulletStyle As String, readImg As String, textStyle As String,
                                   content As String, Optional replyMessage As String = "", Optional isChatRoom As Boolean = False, Optional chatKey As String = "") As String Implements IChatView.GetEditMessage
    End Function
#End Region

End Class
