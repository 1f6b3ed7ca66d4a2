' Decides how a chat window reacts to an incoming message: stay quiet, flash the taskbar, or
' restore, raise and top-most the window. ChangeChatWindowState is the entry point; it reads
' notify and alert flags from the message, the per-chat ExtendsChatArgs, the user's status,
' IDLECOUNT and the CHAT_POPUP setting. It acts on frmMain when DEFAULTVIEW is set and on this
' form otherwise, and usually ends in a FlashBeginChat overload, which can still hold back the
' flash for chat rooms. Shared globals such as HIDE_MIN, MAIN_CLOSE and IS_PAUSE_NOTIFY are read
' or changed along the way, and the file also adds a Today date-header helper and font-style
' string converters.
Imports OM.Common.Communicate
Imports OM.Common.Template
Imports System.Web
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.extension.muc
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.User
Imports OM.File

Partial Public Class ChatMaster
    Inherits Details


#Region "Public Method"

    ''' <summary>
    ''' xArg may be Nothing and clientMessage is optional; isNull records the xArg case up front so
    ''' later branches can skip dereferencing it.
    ''' </summary>
    Public Sub ChangeChatWindowState(xArg As ExtendsChatArgs, Optional clientMessage As Message = Nothing)
        Try

            Dim message As String = String.Empty
            ' Both flags come from the message through Actions; a notify message without the alert
            ' flag makes the method return before any window or flash change.
            Dim lNotify As Boolean = Actions.IsAPINotify(clientMessage)
            Dim lAlert As Boolean = Actions.IsAPIAlert(clientMessage)

            Dim isNondisturbMode As Boolean = UserServices.GetCurrentUser.UserStatus = UserStatus.NonDisturb
            Dim isNull As Boolean = xArg Is Nothing

            If clientMessage IsNot Nothing Then
                message = clientMessage.Body
            End If
            ' A message with a null Body is turned into an empty string so the later Contains and
            ' CheckEscapeMessage calls always get a string.
            If message Is Nothing Then message = String.Empty

            If lNotify Then
                If Not lAlert Then
                    Exit Sub
                End If
            Else
                ' For ordinary messages with args, a chat that is not a notification chat, or is
                ' snoozed, or any chat while IS_PAUSE_NOTIFY is set, goes on only when the message
                ' names the user; e.g. display name "Ana" and body "hi ana" passes, because the
                ' test ignores case.
                If Not isNull = True Then
                    If xArg.IsNotification = False OrElse (xArg.IsSnooze OrElse IS_PAUSE_NOTIFY) Then
                        If Not Modcommon.Contains(message, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                            Exit Sub
                        End If
                    End If
                End If
            End If

            If clientMessage IsNot Nothing Then
                ' A buzz is a message with a "buzz" attribute or an "rid" attribute equal to "6";
                ' it is handled here before any popup logic, and this block always exits at its
                ' end.
                If clientMessage.HasAttribute("buzz") OrElse (clientMessage.HasAttribute("rid") AndAlso clientMessage.GetAttribute("rid") = "6") Then
                    If xArg IsNot Nothing Then
                        ChangeWindowStateForBuzz(xArg.Key)
                    Else
                        ChangeWindowStateForBuzz(Me.Key)
                    End If

                    ' The flash target is frmMain's handle in the default view and this form's
                    ' handle otherwise, and it follows the same notify, alert and escape checks
                    ' used later on.
                    If DEFAULTVIEW Then
                        If lNotify Then
                            If lAlert Then
                                Modcommon.FlashBeginChatAlways(frmMain.Handle)
                            End If
                        Else
                            If Not Actions.CheckEscapeMessage(message) Then
                                Me.FlashBeginChat(xArg, frmMain.Handle, message)
                            End If
                        End If
                    Else
                        If lNotify Then
                            If lAlert Then
                                Modcommon.FlashBeginChatAlways(Me.Handle)
                            End If
                        Else
                            If Not Actions.CheckEscapeMessage(message) Then
                                Me.FlashBeginChat(xArg, Me.Handle, message)
                            End If
                        End If
                    End If

                    Exit Sub
                End If
            End If

            If DEFAULTVIEW Then
                If Not frmMain.Visible Then
                    ' A hidden main form at a negative X or Y is resized first, so that showing it
                    ' does not leave it off screen.
                    If frmMain.Location.X < 0 OrElse frmMain.Location.Y < 0 Then
                        frmMain.SetWindowSize()
                    End If
                End If

                ' Exceptions in the idle block are swallowed, so a failure there falls through to
                ' the popup handling instead of aborting the method.
                Try
                    ' When idle-chat mode is on and the user is Available, the window is shown but
                    ' kept minimized and behind other windows, and only flashes; the popup setting
                    ' is never consulted.
                    If CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Available Then
                        HIDE_MIN = True
                        If Not frmMain.Visible Then
                            frmMain.Visible = True
                        End If

                        If frmMain.WindowState <> FormWindowState.Minimized Then
                            frmMain.SendToBack()
                            frmMain.WindowState = FormWindowState.Minimized
                        End If

                        Me.FlashBeginChat(xArg, frmMain.Handle, message)

                        Exit Sub
                    End If
                Catch ex As Exception

                End Try
                ' Sealed chats skip the popup setting and always go to the minimized-state
                ' handler.
                If isNull OrElse xArg.IsSeal = False Then
                    ' Both sides are uppercased, so the stored setting matches whatever its letter
                    ' case.
                    Select Case CHAT_POPUP.ToUpper()
                        Case "Always on Top".ToUpper()
                            ' If the main window is already active the method returns here, which
                            ' also skips the flash at the end.
                            If frmMain.CheckWindowActive("") Then
                                Exit Sub
                            Else
                                If Not frmMain.Visible Then
                                    frmMain.Visible = True
                                End If
                                If frmMain.WindowState = FormWindowState.Minimized Then
                                    ' A Tag of "M" means the window is restored maximized;
                                    ' otherwise it returns to Normal.
                                    If frmMain.Tag = "M" Then
                                        frmMain.WindowState = FormWindowState.Maximized
                                    Else
                                        frmMain.WindowState = FormWindowState.Normal
                                        ' The size is reset only when the height is exactly 500
                                        ' and also below MAIN_HEIGHT.
                                        If frmMain.Height < MAIN_HEIGHT AndAlso frmMain.Height = 500 Then
                                            frmMain.SetWindowSize()
                                        End If
                                    End If
                                End If
                                If isNull = False Then
                                    xArg.Open = True
                                End If
                                frmMain.Activate()
                                frmMain.BringToFront()
                                MakeWindowTop(frmMain.Handle)
                                SetSendFocus(False)
                            End If
                        Case "Non-Disturb Display".ToUpper()
                            If Not frmMain.Visible Then
                                ' When IDLECOUNT is outside the non-disturb range, the hidden
                                ' window is first shown minimized without focus; inside the range
                                ' it simply becomes visible.
                                If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                                    SetMinimizedNoFocusWindow(frmMain.Handle)
                                End If
                                frmMain.Visible = True
                            End If
                            If isNondisturbMode Then
                                If Not frmMain.CheckWindowActive("") Then
                                    If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME Then
                                        ' In non-disturb mode the window is raised only in the
                                        ' idle range and only for active notification chats, or
                                        ' when there are no args.
                                        If isNull OrElse (xArg.IsNotification AndAlso xArg.IsSnooze = False AndAlso Not IS_PAUSE_NOTIFY) Then
                                            frmMain.ChangeMinimizedWindowState()
                                            frmMain.Activate()
                                            frmMain.BringToFront()
                                            MakeWindowTop(frmMain.Handle)
                                            SetSendFocus(False)
                                        End If
                                    End If
                                Else
                                    ' AndAlso binds tighter than OrElse, so this reads as (args
                                    ' present and an active notification chat) OrElse (the message
                                    ' names the user); a mention alone is enough, even with no
                                    ' args.
                                    If Not isNull AndAlso xArg.IsNotification AndAlso xArg.IsSnooze = False AndAlso Not IS_PAUSE_NOTIFY OrElse Modcommon.Contains(message, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                                        ActiveChatHelper.SetActiveKey(_sendKey.BareJid.ToString(), True)
                                    End If
                                End If
                            End If
                        Case "In Minimized State".ToUpper()
                            ' The "In Minimized State" setting hands the work to
                            ' ChatwindowStateForMinimizedState, the same handler used for sealed
                            ' chats.
                            ChatwindowStateForMinimizedState(xArg, message)
                    End Select
                Else
                    ChatwindowStateForMinimizedState(xArg, message)
                End If

                ' After the window handling, a notify message flashes only when it also has the
                ' alert flag; any other message flashes unless CheckEscapeMessage holds for it.
                If lNotify Then
                    If lAlert Then
                        Modcommon.FlashBeginChatAlways(frmMain.Handle)
                    End If
                Else
                    If Not Actions.CheckEscapeMessage(message) Then
                        Me.FlashBeginChat(xArg, frmMain.Handle, message)
                    End If
                End If
            Else

                ' This is the separate-window branch, where this form rather than frmMain is
                ' surfaced or flashed.
                If Not DEFAULTVIEW Then
                    If CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Available Then
                        If Me.WindowState <> FormWindowState.Minimized Then
                            Me.SendToBack()
                            Me.WindowState = FormWindowState.Minimized
                        End If

                        ' The one-argument overload reads the chat args itself and flashes only
                        ' for active notification chats.
                        Me.FlashBeginChat(Me.Handle)

                        Exit Sub
                    End If
                    ' If this form is already in the foreground, nothing is changed and nothing
                    ' flashes.
                    If GetForegroundwindowHandle() = Me.Handle Then
                        Exit Sub
                    End If

                    If xArg.IsSeal = False Then
                        Select Case CHAT_POPUP.ToUpper()
                            Case "Always on Top".ToUpper()
                                ' CheckWindowActive is given the chat key; when it is true the
                                ' window only flashes and is not raised.
                                If frmMain.CheckWindowActive(xArg.Key) Then
                                    Modcommon.FlashBeginChatAlways(Me.Handle)
                                    Exit Sub
                                Else
                                    xArg.Open = True
                                    ' A minimized window is restored first, then activated and
                                    ' made top-most.
                                    Me.ChangeMinimizedWindowState()
                                    Me.Activate()
                                    Me.BringToFront()
                                    MakeWindowTop(Me.Handle)
                                    SetSendFocus(False)
                                End If
                            Case "Non-Disturb Display".ToUpper()
                                If isNondisturbMode Then
                                    If frmMain.CheckWindowActive(xArg.Key) Then
                                        Modcommon.FlashBeginChatAlways(Me.Handle)
                                        Exit Sub
                                    Else
                                        If IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME Then
                                            If xArg.IsNotification AndAlso xArg.IsSnooze = False AndAlso Not IS_PAUSE_NOTIFY Then
                                                If Me.WindowState = FormWindowState.Minimized Then
                                                    ' A minimized window is restored without taking
                                                    ' focus before being brought to the front.
                                                    ExShowWindow(Me.Handle, AppWinStyle.NormalNoFocus)
                                                End If

                                                Me.Activate()
                                                Me.BringToFront()
                                                MakeWindowTop(Me.Handle)
                                                SetSendFocus(False)
                                            End If
                                        End If
                                    End If
                                End If
                            ' In this view, the minimized setting makes no window change; only the
                            ' flash below runs.
                            Case "In Minimized State".ToUpper()

                        End Select
                    End If

                    If lNotify Then
                        If lAlert Then
                            Modcommon.FlashBeginChatAlways(Me.Handle)
                        End If
                    Else
                        If Not Actions.CheckEscapeMessage(message) Then
                            Me.FlashBeginChat(xArg, Me.Handle, message)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception in the method is logged and not rethrown, so a failure leaves the
            ' window in whatever state it had reached.
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Private method"


    ''' <summary>
    ''' Restores this form from minimized to Normal unless ChatPanel is tagged "Max". A pending
    ''' MAIN_CLOSE in the separate-window view uses up that flag instead and leaves the form
    ''' minimized once.
    ''' </summary>
    Private Sub ChangeMinimizedWindowState()
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                If Not ChatPanel.Tag = "Max" Then
                    If MAIN_CLOSE AndAlso Not DEFAULTVIEW Then
                        MAIN_CLOSE = False
                        Exit Sub
                    End If
                    Me.WindowState = FormWindowState.Normal
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "flash begin"


    ''' <summary>
    ''' Flashes unless all of these hold: args are present, the chat is not an active notification
    ''' chat, it is a room, the message is non-empty and it does not name the user. E.g. a snoozed
    ''' room with "lunch?" for user Ana gives no flash, while "Ana lunch?" or an empty message does
    ''' flash.
    ''' </summary>
    Public Sub FlashBeginChat(xArg As ExtendsChatArgs, hwnd As Long, message As String)
        Try
            If xArg IsNot Nothing Then
                If xArg.IsNotification = False OrElse (xArg.IsSnooze OrElse IS_PAUSE_NOTIFY) Then
                    If xArg.IsChatRoom AndAlso Not String.IsNullOrEmpty(message) AndAlso Not Modcommon.Contains(message, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                        Exit Sub
                    End If
                End If
            End If

            Modcommon.FlashBeginChatAlways(hwnd)
        Catch ex As Exception
            LogData("FlashBeginChat", ex)
        End Try
    End Sub

    Public Sub FlashBeginChat(hwnd As Long)
        Try
            Dim xArg As ExtendsChatArgs = Me.GetExtendsArg()
            ' Unlike the other overload, there is no mention override here: a chat that is not a
            ' notification chat, or is snoozed or paused, never flashes through this path.
            If xArg.IsNotification = False OrElse xArg.IsSnooze OrElse IS_PAUSE_NOTIFY Then
                Exit Sub
            End If

            Modcommon.FlashBeginChatAlways(hwnd)
        Catch ex As Exception
            LogData("FlashBeginChat", ex)
        End Try
    End Sub

#End Region

#Region "Old Message Date Header"

    ''' <summary>
    ''' Appends a date-header box for the current date to chat cKey when the given html already has
    ''' a date header but none labelled "Today". Nothing is appended when the browser is disposed or
    ''' the html has no date header at all.
    ''' </summary>
    Public Sub CheckForTodayBox(cKey As String, html As String)
        Try
            If IsWebBrowserDisposed(True) Then
                Exit Sub
            End If
            Dim str As String = String.Empty

            If Not IsExistsDateHeader(html, True) Then
                Exit Sub
            End If

            If Not IsExistsDateHeaderTodayYesterday(html, "Today") Then
                str = ICHAT_DESIGN.GetDateHeaderBox(Now)
                Me.AppendHtml(cKey, str, "")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Convert Font Family, Size , etc"

    ''' <summary>
    ''' Turns a semicolon-separated style string with uppercase property names into
    ''' "family|size|color|flags", where flags join B, I, U and R in that order. E.g. "FONT-FAMILY:
    ''' Arial; FONT-SIZE: 12pt; FONT-WEIGHT: bold" gives "Arial|12|color|B". It returns an empty
    ''' string when IsDefaultFontStyle matches, and Nothing if an exception is raised.
    ''' </summary>
    Private Function ConvertTextFormat(str As String) As String
        Try
            Dim FONTFAMILY As String = "Segoe UI"
            Dim FONTSIZE As String = "10"
            Dim FONTBOLD As String = String.Empty
            Dim FONTUNDERLINE As String = String.Empty
            Dim FONTITALIC As String = String.Empty
            Dim FONTCOLOR As String = ICHAT_DESIGN.GetDefaultFontColor()
            Dim TEXTALIGN As String = String.Empty
            Dim FONTSTYLE As String = String.Empty

            Dim style As String() = Split(str, ";")

            For i As Integer = 0 To style.Length - 1
                Select Case True
                    ' Select Case True takes the first matching case, and BACKGROUND-COLOR is
                    ' excluded here because it also contains "COLOR:"; the property tests are
                    ' case-sensitive, so lowercase names match no case.
                    Case style(i).Contains("COLOR:") AndAlso Not style(i).Contains("BACKGROUND-COLOR:")
                        ' Only the text between the first and second colon is kept as the value.
                        FONTCOLOR = style(i).Split(":"c)(1).Trim()
                    Case style(i).Contains("FONT-FAMILY:")
                        FONTFAMILY = style(i).Split(":"c)(1).Trim()
                    Case style(i).Contains("FONT-SIZE:")
                        ' A "pt" unit is stripped, so "12pt" becomes "12".
                        FONTSIZE = style(i).Split(":"c)(1).Trim().Replace("pt", "")
                    Case style(i).Contains("FONT-STYLE:")
                        If style(i).ToLower.Contains("italic") Then
                            FONTITALIC = "I"
                        End If
                    Case style(i).Contains("FONT-WEIGHT:")
                        If style(i).ToLower.Contains("bold") Then
                            FONTBOLD = "B"
                        End If
                    Case style(i).Contains("TEXT-DECORATION:")
                        If style(i).ToLower.Contains("underline") Then
                            FONTUNDERLINE = "U"
                        End If
                    Case style(i).Contains("TEXT-ALIGN:")
                        ' Any TEXT-ALIGN declaration adds R, whatever its value.
                        TEXTALIGN = "R"
                End Select
            Next

            ' The parsed or default color passes through ConvertTemplateForeColor before the style
            ' string is built.
            FONTCOLOR = ConvertTemplateForeColor(FONTCOLOR)
            FONTSTYLE = FONTFAMILY & "|" & FONTSIZE & "|" & FONTCOLOR & "|" & FONTBOLD & FONTITALIC & FONTUNDERLINE & TEXTALIGN
            If IsDefaultFontStyle(FONTSTYLE) Then
                FONTSTYLE = String.Empty
            End If
            Return FONTSTYLE
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Swaps the other theme's default text color for the current default color: in the dark theme
    ''' "#000000" and "black", and in the light theme "#d4d4d4" in either case. The replacements are
    ''' case-sensitive, and null or empty input is returned as is.
    ''' </summary>
    Private Function ConvertFullTextFormat(orgFontStyle As String) As String
        Try
            If Not String.IsNullOrEmpty(orgFontStyle) Then

                Dim fc As String = ICHAT_DESIGN.GetDefaultFontColor()
                If IS_DARK_THEME Then
                    orgFontStyle = orgFontStyle.Replace("#000000", fc).Replace("black", fc)
                Else
                    orgFontStyle = orgFontStyle.Replace("#d4d4d4", fc).Replace("#D4D4D4", fc)
                End If
            End If

            Return orgFontStyle
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "Variable"


#End Region


End Class
