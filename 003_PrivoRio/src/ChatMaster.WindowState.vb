' Decides how the chat window reacts to an incoming message: whether it is shown, restored,
' raised, kept minimized or only flashed. The decision depends on the message attributes, the
' notification flags, the user's status, the popup setting and which window hosts the chat.
' ChangeChatWindowState is the entry point. It filters the message, handles buzz and invite
' messages on their own path, then branches on DEFAULTVIEW between the main form and this window,
' and most paths end in a FlashBeginChat overload that applies a mention filter before
' FlashBeginChatAlways. Also holds helpers that add a "Today" date header and convert CSS-like
' font styles into a pipe-separated format or re-colour them for the current theme.
Imports System.ComponentModel
Imports NAudio
Imports NAudio.Wave
Imports NAudio.CoreAudioApi

Imports OM.Common
Imports OM.Packet
Imports OM.Client
Imports OM.Client.Comparer
Imports OM.User

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details
#Region "Function/Methods"
    ''' <summary>
    ''' Any exception raised here is logged, and the window is then left as it was at that point.
    ''' The early exits near the top drop messages that are not meant to disturb the user.
    ''' </summary>
    Public Sub ChangeChatWindowState(xArg As ExtendsChatArgs, Optional clientMessage As protocol.client.Message = Nothing)
        Try
            Dim msg As String = String.Empty
            ' These flags are computed once at the start because several branches below reuse
            ' them. isNoXArg guards the xArg dereferences in the default view.
            Dim isNotifyAPI As Boolean = IsAPINotify(clientMessage)
            Dim isAPIAlert As Boolean = CBool(Actions.IsAPIAlert(clientMessage))
            Dim isDisturb As Boolean = UserServices.GetCurrentUser.UserStatus = UserStatus.ND
            Dim isNoXArg As Boolean = (xArg Is Nothing)
            If clientMessage IsNot Nothing Then msg = clientMessage.Body
            If msg Is Nothing Then msg = String.Empty
            ' An API notification goes on only if it is an alert. For other messages that carry
            ' xArg, a message that is not a notification, is snoozed, or arrives while
            ' notifications are paused goes on only if it mentions the user's display name,
            ' compared case-insensitively; for example, the name "Ann" passes the message "hi
            ' ANN".
            If isNotifyAPI Then
                If Not isAPIAlert Then Exit Sub
            Else
                If Not isNoXArg Then
                    If Not xArg.IsNotification OrElse xArg.IsSnooze OrElse IS_PAUSE_NOTIFY = True Then ' Snooze bypass pause
                        If Modcommon.Contains(msg, ExClient.Client.Displayname, StringComparison.OrdinalIgnoreCase) = False Then Exit Sub
                    End If
                End If
            End If
            ' A buzz, or a message whose "rid" attribute is "6", skips the popup-mode logic
            ' entirely. It gets the buzz window state and a flash, then returns.
            If clientMessage IsNot Nothing Then
                Dim isBuzz As Boolean = clientMessage.HasAttribute("buzz")
                Dim isEInvite As Boolean = (clientMessage.HasAttribute("rid") AndAlso clientMessage.GetAttribute("rid") = "6")
                If isBuzz OrElse isEInvite Then
                    ChangeWindowStateForBuzz(If(xArg Is Nothing, Key, xArg.Key))
                    ' The handle is the main form's in the default view and this window's own
                    ' handle otherwise.
                    Dim mHwnd As Long = If(DEFAULTVIEW, frmMain.Handle, Handle)
                    If isNotifyAPI Then
                        If isAPIAlert Then FlashBeginChatAlways(mHwnd)
                    Else
                        If Not CheckEscapeMessage(msg) Then FlashBeginChat(xArg, mHwnd, msg)
                    End If
                    Exit Sub
                End If
            End If
            ' Default view: every change below acts on frmMain rather than on this window.
            If DEFAULTVIEW Then
                If frmMain.Visible = False Then
                    ' Before the form is shown, a hidden form at a negative coordinate is resized,
                    ' which keeps it from reappearing off-screen.
                    If frmMain.Location.X < 0 OrElse frmMain.Location.Y < 0 Then
                        frmMain.SetWindowSize()
                    End If
                End If
                Try
                    ' With the chat-idle option on and the user idle, the form is made visible but
                    ' minimized and sent back, then flashed. Errors in this block are swallowed,
                    ' so the popup logic below still runs.
                    If Modcommon.CHAT_IDLE = True AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Idle Then
                        HIDE_MIN = True
                        If frmMain.Visible = False Then
                            frmMain.Visible = True
                        End If
                        If Not frmMain.WindowState = FormWindowState.Minimized Then
                            frmMain.SendToBack()
                            frmMain.WindowState = FormWindowState.Minimized
                        End If
                        FlashBeginChat(xArg, frmMain.Handle, msg)
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try
                ' Sealed args bypass the popup setting and always take the minimized-state
                ' handling.
                If isNoXArg OrElse Not xArg.IsSeal Then
                    ' Both sides are upper-cased, so the CHAT_POPUP setting matches regardless of
                    ' case.
                    Select Case CHAT_POPUP.ToUpper
                        Case "Always on Top".ToUpper
                            ' If the chat is already active, this exits before the flash at the
                            ' end of the branch, so no flash occurs.
                            If frmMain.CheckWindowActive("") Then
                                Exit Sub
                            End If
                            If frmMain.Visible = False Then
                                frmMain.Visible = True
                            End If
                            If frmMain.WindowState = FormWindowState.Minimized Then
                                ' A Tag of "M" records that the form was maximized, so it is
                                ' restored maximized. Otherwise it returns to normal and is
                                ' resized if it is shorter than MAIN_HEIGHT.
                                If frmMain.Tag = "M" Then
                                    frmMain.WindowState = FormWindowState.Maximized
                                Else
                                    frmMain.WindowState = FormWindowState.Normal
                                    If frmMain.Height < MAIN_HEIGHT Then
                                        frmMain.SetWindowSize()
                                    End If
                                End If
                            End If
                            If Not isNoXArg Then xArg.Open = True
                            frmMain.Activate()
                            frmMain.BringToFront()
                            WinMod.MakeWindowTop(frmMain.Handle.ToInt64)
                            SetSendFocus(False)
                        Case "Non-Disturb Display".ToUpper
                            If frmMain.Visible = False Then
                                ' When IDLECOUNT lies outside the range from
                                ' NON_DISTURB_MINIMUM_TIME to NON_DISTURB_MAXIMUM_TIME, the form
                                ' is first set minimized without focus, so making it visible does
                                ' not steal focus.
                                If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                                    WinMod.SetMinimizedNoFocusWindow(frmMain.Handle.ToInt64)
                                End If
                                frmMain.Visible = True
                            End If
                            ' The form is raised only when the status is ND. In any other status
                            ' this case just makes the form visible and lets the final flash run.
                            If isDisturb = True Then
                                If frmMain.CheckWindowActive("") = False Then
                                    ' The form is raised only inside the idle-count range, and
                                    ' only for a missing xArg or for a live notification that is
                                    ' neither snoozed nor paused.
                                    If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME AndAlso (isNoXArg OrElse (xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso IS_PAUSE_NOTIFY = False)) Then
                                        frmMain.ChangeMinimizedWindowState()
                                        frmMain.Activate()
                                        frmMain.BringToFront()
                                        WinMod.MakeWindowTop(frmMain.Handle.ToInt64)
                                        SetSendFocus(False)
                                    End If
                                Else
                                    ' When the chat is already active, the current send key is
                                    ' marked active if the message is a live notification or
                                    ' mentions the user.
                                    If (Not isNoXArg AndAlso xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso IS_PAUSE_NOTIFY = False) OrElse Modcommon.Contains(msg, ExClient.Client.Displayname, StringComparison.OrdinalIgnoreCase) Then
                                        ActiveChatHelper.SetActiveKey(_sendKey.BareJid.ToString(), True)
                                    End If
                                End If
                            End If
                        Case "In Minimized State".ToUpper
                            ChatwindowStateForMinimizedState(xArg, msg)
                    End Select
                Else
                    ChatwindowStateForMinimizedState(xArg, msg)
                End If
                ' API alerts flash unconditionally. Other messages flash unless CheckEscapeMessage
                ' rejects the text, and then still through the mention filter in FlashBeginChat.
                If isNotifyAPI Then
                    If isAPIAlert Then FlashBeginChatAlways(frmMain.Handle)
                Else
                    If Not CheckEscapeMessage(msg) Then FlashBeginChat(xArg, frmMain.Handle, msg)
                End If
            Else
                ' Separate-window view: the changes here apply to this window itself.
                If Not DEFAULTVIEW Then
                    If Modcommon.CHAT_IDLE = True AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Idle Then
                        If Not Me.WindowState = FormWindowState.Minimized Then
                            Me.SendToBack()
                            Me.WindowState = FormWindowState.Minimized
                        End If
                        ' The parameterless overload reads its args from GetExtendsArg, so this
                        ' window flashes only for a live notification.
                        FlashBeginChat(Me.Handle)
                        Exit Sub
                    Else
                        ' If this window is already in the foreground, nothing more is done.
                        If WinMod.GetForegroundwindowHandle() = Handle Then
                            Exit Sub
                        End If
                    End If
                    If Not xArg.IsSeal Then
                        Select Case CHAT_POPUP.ToUpper
                            Case "Always on Top".ToUpper
                                ' If the main form reports this key's chat as active, the window
                                ' is only flashed.
                                If frmMain.CheckWindowActive(xArg.Key) Then
                                    FlashBeginChatAlways(Handle)
                                    Exit Sub
                                Else
                                    xArg.Open = True
                                    ChangeMinimizedWindowState()
                                    Activate()
                                    BringToFront()
                                    WinMod.MakeWindowTop(Handle.ToInt64)
                                    SetSendFocus(False)
                                End If
                            Case "Non-Disturb Display".ToUpper
                                If isDisturb = True Then
                                    If frmMain.CheckWindowActive(xArg.Key) Then
                                        FlashBeginChatAlways(Me.Handle)
                                        Exit Sub
                                    Else
                                        ' This uses the same idle-count range and
                                        ' live-notification test as the default view. A minimized
                                        ' window is shown without focus before being raised.
                                        If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME AndAlso xArg.IsNotification AndAlso Not xArg.IsSnooze AndAlso IS_PAUSE_NOTIFY = False Then
                                            If Me.WindowState = FormWindowState.Minimized Then
                                                WinMod.ExShowWindow(Me.Handle.ToInt64, AppWinStyle.NormalNoFocus)
                                            End If
                                            Me.Activate()
                                            Me.BringToFront()
                                            WinMod.MakeWindowTop(Me.Handle.ToInt64)
                                            SetSendFocus(False)
                                        End If
                                    End If
                                End If
                            ' In minimized mode the window state is left unchanged, and the flash
                            ' below is the only signal.
                            Case "In Minimized State".ToUpper
                        End Select
                    End If
                    If isNotifyAPI Then
                        If isAPIAlert Then FlashBeginChatAlways(Me.Handle)
                    Else
                        If Not CheckEscapeMessage(msg) Then FlashBeginChat(xArg, Me.Handle, msg)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A window is restored to normal only when it is minimized and ChatPanel is not tagged "Max".
    ''' Outside the default view a set MAIN_CLOSE flag is cleared instead, so that one call leaves
    ''' the window minimized.
    ''' </summary>
    Private Sub ChangeMinimizedWindowState()
        Try
            If Me.WindowState = FormWindowState.Minimized AndAlso Not ChatPanel.Tag = "Max" Then
                If MAIN_CLOSE = True AndAlso Not DEFAULTVIEW Then
                    MAIN_CLOSE = False
                Else
                    Me.WindowState = FormWindowState.Normal
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' For chat rooms, a message that is not a notification, is snoozed, or arrives while
    ''' notifications are paused flashes only if its text is empty or contains the display name. All
    ''' other cases, including a null xArg, always flash.
    ''' </summary>
    Public Sub FlashBeginChat(xArg As ExtendsChatArgs, hwnd As Long, message As String)
        Try
            If xArg IsNot Nothing Then
                If Not xArg.IsNotification OrElse xArg.IsSnooze OrElse IS_PAUSE_NOTIFY = True Then ' Snooze bypass pause
                    If xArg.IsChatRoom Then
                        If Not String.IsNullOrEmpty(message) AndAlso Modcommon.Contains(message, ExClient.Client.Displayname, StringComparison.OrdinalIgnoreCase) = False Then Exit Sub
                    End If
                End If
            End If
            FlashBeginChatAlways(hwnd)
        Catch ex As Exception
            Func.LogData("FlashBeginChat", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other overload, this exits whenever the current args are not a live notification,
    ''' whatever the message text.
    ''' </summary>
    Public Sub FlashBeginChat(hwnd As Long)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If Not xArg.IsNotification OrElse xArg.IsSnooze OrElse IS_PAUSE_NOTIFY = True Then Exit Sub ' Snooze bypass pause
            FlashBeginChatAlways(hwnd)
        Catch ex As Exception
            Func.LogData("FlashBeginChat", ex)
        End Try
    End Sub
    ''' <summary>
    ''' A "Today" header is appended only when the HTML already has some date header but none
    ''' labelled Today. HTML without any date header gets nothing.
    ''' </summary>
    Public Sub CheckForTodayBox(cKey As String, html As String)
        Try
            If IsWebBrowserDisposed(True) Then Exit Sub
            Dim todayDatebox As String = String.Empty
            If Not IsExistsDateHeader(html, True) Then Exit Sub
            If Not IsExistsDateHeaderTodayYesterday(html, "Today") Then
                todayDatebox = ICHAT_DESIGN.GetDateHeaderBox(Now)
                AppendHtml(cKey, todayDatebox, "")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Turns a ";"-separated uppercase style string into "family|size|color|flags". For example,
    ''' "FONT-FAMILY: Arial;FONT-SIZE: 12pt;FONT-WEIGHT: bold" gives "Arial|12|&lt;converted
    ''' color&gt;|B". The default style yields an empty string, and an exception yields Nothing.
    ''' </summary>
    Private Function ConvertTextFormat(str As String) As String
        Try
            Dim result As String
            ' font_bgcolor actually holds the font family and font_fgcolor holds the size, as the
            ' inline comments say.
            Dim font_bgcolor As String = "Segoe UI" 'font-family
            Dim font_fgcolor As String = "10" 'font-size
            Dim font_B As String = String.Empty 'font-weight
            Dim font_U As String = String.Empty 'text-decoration
            Dim font_I As String = String.Empty 'font-style
            Dim font_Color As String = ICHAT_DESIGN.GetDefaultFontColor
            Dim font_Align As String = String.Empty
            Dim font_Return As String = String.Empty
            Dim s() As String

            s = Split(str, ";")
            For xI As Integer = 0 To s.Length - 1
                '========================================================
                ' For Examples::   font-styles|10|color|B
                '========================================================
                Select Case True
                    ' Select Case True takes the first matching case, so the BACKGROUND-COLOR
                    ' exclusion keeps a background colour from being read as the text colour. The
                    ' keys are matched case-sensitively, in uppercase.
                    Case s(xI).Contains("COLOR:") AndAlso Not s(xI).Contains("BACKGROUND-COLOR:")
                        ' Only the text between the first and second colon is kept, so a value
                        ' that itself contains a colon is cut short.
                        font_Color = s(xI).Split(":")(1).Trim
                    Case s(xI).Contains("FONT-FAMILY:")
                        font_bgcolor = s(xI).Split(":")(1).Trim
                    Case s(xI).Contains("FONT-SIZE:")
                        font_fgcolor = s(xI).Split(":")(1).Trim.Replace("pt", "")
                    Case s(xI).Contains("FONT-STYLE:")
                        If s(xI).ToLower.Contains("italic") Then
                            font_I = "I"
                        End If
                    Case s(xI).Contains("FONT-WEIGHT:")
                        If s(xI).ToLower.Contains("bold") Then
                            font_B = "B"
                        End If
                    Case s(xI).Contains("TEXT-DECORATION:")
                        If s(xI).ToLower.Contains("underline") Then
                            font_U = "U"
                        End If
                    Case s(xI).Contains("TEXT-ALIGN:")
                        ' Any TEXT-ALIGN entry sets the "R" flag, whatever its value.
                        font_Align = "R"
                End Select
            Next
            font_Color = Template.ConvertTemplateForeColor(font_Color)
            ' The flags are always concatenated in the order B, I, U, R, so bold italic gives
            ' "BI".
            font_Return = font_bgcolor & "|" & font_fgcolor & "|" & font_Color & "|" & font_B & font_I & font_U & font_Align
            If IsDefaultFontStyle(font_Return) Then font_Return = String.Empty
            result = font_Return
            Return result
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Swaps the opposite theme's fixed text colour for the current default colour. In the dark
    ''' theme "#000000" and "black" are replaced; otherwise "#d4d4d4" is replaced in either case.
    ''' Null or empty input is returned unchanged, and an exception is logged and yields Nothing.
    ''' </summary>
    Private Function ConvertFullTextFormat(orgFontStyle As String) As String
        Try
            Dim result As String
            If Not String.IsNullOrEmpty(orgFontStyle) Then
                Dim convertedFontColor As String = ICHAT_DESIGN.GetDefaultFontColor()
                If Template.IS_DARK_THEME = True Then
                    result = orgFontStyle.Replace("#000000", convertedFontColor).Replace("black", convertedFontColor)
                Else
                    result = orgFontStyle.Replace("#d4d4d4", convertedFontColor).Replace("#D4D4D4", convertedFontColor)
                End If
            Else
                result = orgFontStyle
            End If
            Return result
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
#End Region
End Class
