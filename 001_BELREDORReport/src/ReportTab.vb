' Runs a strip of four label tabs in which a click selects one tab and clears the others. A click,
' and each IsXxxTabSelected setter, follows the same order: ResetTabSelected clears every flag and
' text colour, one flag is set, ResetSelectedWeight re-fonts all four labels and invalidates the
' panel, and the label is refreshed. Only clicks then raise a report-tab-changed event with a
' two-letter code. Paint handlers draw a thin rule under each tab and a thicker underline under
' the selected one. The shared helpers paint the same rule on other controls, and AuthorizeTabs
' hides the two "All" tabs from users who are neither admin nor manager.
Imports OM.Common.Func
Imports OM.Packet
Public Class ReportTab
    ''' <summary>
    ''' UNDERLINE_HEIGHT is the thickness in pixels of the selected tab's underline. RULE_HEIGHT is
    ''' the thickness of the bottom rule drawn by the tabs, the panel and the shared helpers.
    ''' </summary>
    Private Const UNDERLINE_HEIGHT As Integer = 2, _
                                    RULE_HEIGHT As Integer = 1
    ''' <summary>
    ''' These colours are read from ReportCardStyle on every access rather than cached, so a later
    ''' ApplyTheme or repaint picks up the current style values.
    ''' </summary>
    Private ReadOnly Property _selColor As Color
        Get
            Return ReportCardStyle.TabSelectedColor
        End Get
    End Property
    Private ReadOnly Property _unselColor As Color
        Get
            Return ReportCardStyle.TabColor
        End Get
    End Property
    ''' <summary>
    ''' ResetSelectedWeight creates these fonts on its first call and reuses them after that, so all
    ''' four tabs share one plain font and one bold font.
    ''' </summary>
    Private _boldFont As Font, _plainFont As Font

    ''' <summary>
    ''' At most one of these flags is true after any click or setter. The initial state selects All
    ''' Chats.
    ''' </summary>
    Private _isMyChatTabSelected As Boolean = False, _
            _isAllChatsTabSelected As Boolean = True, _
            _isAllWorkTimeTabSelected As Boolean = False, _
            _isMyWorkTimeTabSelected As Boolean = False

    ''' <summary>
    ''' Setting True makes this the only selected tab, because every flag is cleared first. Setting
    ''' False leaves no tab selected. Unlike a click, no tab-changed event is raised.
    ''' </summary>
    Public Property IsAllChatsTabSelected() As Boolean
        Get
            Return Me._isAllChatsTabSelected
        End Get
        Set(ByVal value As Boolean)
            Me.ResetTabSelected()
            _isAllChatsTabSelected = value
            Me.ResetSelectedWeight()
            Me.lblAllChats.Refresh()
        End Set
    End Property

    Public Property IsMyChatTabSelected() As Boolean
        Get
            Return Me._isMyChatTabSelected
        End Get
        Set(ByVal value As Boolean)
            Me.ResetTabSelected()
            _isMyChatTabSelected = value
            Me.ResetSelectedWeight()
            Me.lblMyChat.Refresh()
        End Set
    End Property

    Public Property IsAllWorkTimeTabSelected() As Boolean
        Get
            Return Me._isAllWorkTimeTabSelected
        End Get
        Set(ByVal value As Boolean)
            Me.ResetTabSelected()
            _isAllWorkTimeTabSelected = value
            Me.ResetSelectedWeight()
            Me.lblAllWorkTime.Refresh()
        End Set
    End Property

    Public Property IsMyWorkTimeTabSelected() As Boolean
        Get
            Return Me._isMyWorkTimeTabSelected
        End Get
        Set(ByVal value As Boolean)
            Me.ResetTabSelected()
            _isMyWorkTimeTabSelected = value

            Me.ResetSelectedWeight()
            Me.lblMyWorkTime.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Clears the selection flags and resets the text colours only. Fonts keep their old weight
    ''' until ResetSelectedWeight runs, so callers invoke that next. Errors are logged, not thrown.
    ''' </summary>
    Public Sub ResetTabSelected()
        Try
            _isAllChatsTabSelected = False
            _isMyChatTabSelected = False
            _isAllWorkTimeTabSelected = False
            _isMyWorkTimeTabSelected = False

            lblAllChats.ForeColor = _unselColor
            lblMyChat.ForeColor = _unselColor
            lblAllWorkTime.ForeColor = _unselColor
            lblMyWorkTime.ForeColor = _unselColor
            Me.lblAllChats.Refresh()
            Me.lblMyChat.Refresh()
            Me.lblAllWorkTime.Refresh()
            Me.lblMyWorkTime.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblMyChat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMyChat.Click
        Try
            ' Clicking the tab that is already selected does nothing, so the tab-changed event is
            ' not raised twice for the same tab.
            If Me._isMyChatTabSelected Then Exit Sub
            Me.ResetTabSelected()
            _isMyChatTabSelected = True
            Me.ResetSelectedWeight()
            Me.lblMyChat.Refresh()
            ' Each click handler passes its own code: ML here, CL for All Chats, CD for All Work
            ' Time and MD for My Work Time.
            EventHandlers.RaiseReportTabChanged("ML")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblAllChats_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblAllChats.Click
        Try
            If _isAllChatsTabSelected Then Exit Sub
            Me.ResetTabSelected()
            _isAllChatsTabSelected = True

            Me.ResetSelectedWeight()
            lblAllChats.Refresh()
            EventHandlers.RaiseReportTabChanged("CL")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblAllWorkTime_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblAllWorkTime.Click
        Try
            If _isAllWorkTimeTabSelected Then Exit Sub
            Me.ResetTabSelected()
            _isAllWorkTimeTabSelected = True
            Me.ResetSelectedWeight()
            Me.lblAllWorkTime.Refresh()
            EventHandlers.RaiseReportTabChanged("CD")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblMyWorkTime_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMyWorkTime.Click
        Try
            If _isMyWorkTimeTabSelected Then Exit Sub
            Me.ResetTabSelected()
            _isMyWorkTimeTabSelected = True
            Me.ResetSelectedWeight()
            lblMyWorkTime.Refresh()
            EventHandlers.RaiseReportTabChanged("MD")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hover colouring applies only to unselected tabs, so the selected tab keeps its selected
    ''' colour while the pointer is over it.
    ''' </summary>
    Private Sub lblMyChat_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMyChat.MouseHover
        If _isMyChatTabSelected Then Exit Sub
        lblMyChat.ForeColor = ReportCardStyle.TabHoverColor
    End Sub

    ''' <summary>
    ''' Restores the unselected colour after a hover. The selected tab is skipped so its highlight
    ''' is not lost.
    ''' </summary>
    Private Sub lblMyChat_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMyChat.MouseLeave
        If _isMyChatTabSelected Then Exit Sub
        lblMyChat.ForeColor = _unselColor
    End Sub

    ''' <summary>
    ''' The rule is painted first, so the selected tab's 2px underline is drawn on top of it.
    ''' </summary>
    Private Sub lblMyChat_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblMyChat.Paint
        Try
            DrawTabRule(lblMyChat, e)
            If _isMyChatTabSelected Then
                SetUnderlineControl(lblMyChat, e)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub lblAllChats_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblAllChats.MouseHover
        If _isAllChatsTabSelected Then Exit Sub
        lblAllChats.ForeColor = ReportCardStyle.TabHoverColor
    End Sub

    Private Sub lblAllChats_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblAllChats.MouseLeave
        If _isAllChatsTabSelected Then Exit Sub
        lblAllChats.ForeColor = _unselColor
    End Sub

    Private Sub lblAllChats_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblAllChats.Paint
        Try
            DrawTabRule(lblAllChats, e)
            If _isAllChatsTabSelected Then
                SetUnderlineControl(lblAllChats, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the label's text colour to the selected colour, then fills a bar across the bottom
    ''' UNDERLINE_HEIGHT pixels within the horizontal padding. For example, a 100px-wide label with
    ''' 8px left and right padding gives l=8, w=84 and t=Height-2. The colour is applied even when
    ''' the bar is skipped.
    ''' </summary>
    Private Sub SetUnderlineControl(ByVal lbl As Label, e As PaintEventArgs)
        Try
            Dim w As Integer
            Dim t As Integer
            Dim l As Integer

            lbl.ForeColor = _selColor

            t = lbl.Height - UNDERLINE_HEIGHT

            l = lbl.Padding.Left
            w = (lbl.Width - lbl.Padding.Left) - lbl.Padding.Right

            ' A label narrower than its padding gets no underline, because a zero or negative
            ' width would be meaningless.
            If w <= 0 Then Exit Sub

            Using brush As New SolidBrush(Me._selColor)
                e.Graphics.FillRectangle(brush, l, t, w, UNDERLINE_HEIGHT)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the full label width at its last RULE_HEIGHT row, so the rule runs unbroken across
    ''' adjacent tabs.
    ''' </summary>
    Private Sub DrawTabRule(ByVal lbl As Label, ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            Using brush As New SolidBrush(ReportCardStyle.TabRuleColor)
                e.Graphics.FillRectangle(brush, 0, lbl.Height - RULE_HEIGHT, lbl.Width, RULE_HEIGHT)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the same bottom rule across the whole tab panel, so the line also extends under the
    ''' empty space beside the tabs.
    ''' </summary>
    Private Sub pnlTab_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlTab.Paint
        Try
            Using brush As New SolidBrush(ReportCardStyle.TabRuleColor)
                e.Graphics.FillRectangle(brush, 0, pnlTab.Height - RULE_HEIGHT, pnlTab.Width, RULE_HEIGHT)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Paints the rule bottomInset pixels above the bottom of the host's client area. For example,
    ''' a height of 40 and an inset of 4 give top = 40-4-1 = 35. If the inset pushes the rule above
    ''' the top edge, nothing is drawn.
    ''' </summary>
    Public Shared Sub PaintHeaderRule(host As Control, e As PaintEventArgs, ByVal bottomInset As Integer)
        Try
            If host Is Nothing Then Return
            Dim top As Integer = host.ClientSize.Height - bottomInset - RULE_HEIGHT
            If top < 0 Then Return
            Using brush As New SolidBrush(ReportCardStyle.TabRuleColor)
                e.Graphics.FillRectangle(brush, 0, top, host.ClientSize.Width, RULE_HEIGHT)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>Paints the 1px header rule on a child of the host, at the
    ''' bottom of the host's padding box. Its top is computed relative to the
    ''' child's origin, so it depends on the child's current <c>Top</c> in the host.</summary>
    Public Shared Sub PaintHeaderRuleOnChild(child As Control, host As Control, e As PaintEventArgs)
        Try
            If child Is Nothing OrElse host Is Nothing Then Return
            ' Absolute y of the host padding-bottom = ClientSize.Height - Padding.Bottom.
            ' Convert to child-local coords and paint the 1px rule there.
            Dim absBottom As Integer = host.ClientSize.Height - host.Padding.Bottom
            ' For example, a host client height of 60 with a padding bottom of 10 gives absBottom
            ' = 50. A child whose Top is 20 then gets its rule at 50-1-20 = 29 in its own
            ' coordinates.
            Dim top As Integer = absBottom - RULE_HEIGHT - child.Top
            ' The rule is drawn only when it falls inside the child's own height. Otherwise it
            ' belongs to a different part of the host.
            If top < 0 OrElse top >= child.Height Then Return
            Using brush As New SolidBrush(ReportCardStyle.TabRuleColor)
                e.Graphics.FillRectangle(brush, 0, top, child.Width, RULE_HEIGHT)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Re-applies the background colours, then recomputes text colours and fonts from the current
    ''' flags. Invalidate(True) repaints the child labels too, so rules and underlines are redrawn.
    ''' </summary>
    Public Sub ApplyTheme()
        Try
            BackColor = Common.Template.LEFT_BG_COLOR
            pnlTab.BackColor = Common.Template.LEFT_BG_COLOR
            For Each tab As Label In New Label() {lblAllChats, lblMyChat, lblAllWorkTime, lblMyWorkTime}
                tab.BackColor = Common.Template.LEFT_BG_COLOR
            Next
            Me.ResetSelectedInk()
            Me.ResetSelectedWeight()
            Invalidate(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Derives each label's text colour from its flag alone. Unlike ResetTabSelected, the flags are
    ''' left unchanged.
    ''' </summary>
    Private Sub ResetSelectedInk()
        Try
            lblAllChats.ForeColor = If(_isAllChatsTabSelected, _selColor, _unselColor)
            lblMyChat.ForeColor = If(_isMyChatTabSelected, _selColor, _unselColor)
            lblAllWorkTime.ForeColor = If(_isAllWorkTimeTabSelected, _selColor, _unselColor)
            lblMyWorkTime.ForeColor = If(_isMyWorkTimeTabSelected, _selColor, _unselColor)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ResetSelectedWeight()
        Try
            ' The plain font is taken from lblAllChats the first time, before this method has ever
            ' set a bold font on any label.
            If _plainFont Is Nothing Then
                _plainFont = lblAllChats.Font
                _boldFont = New Font(_plainFont, FontStyle.Bold)
            End If
            lblAllChats.Font = If(_isAllChatsTabSelected, _boldFont, _plainFont)
            lblMyChat.Font = If(_isMyChatTabSelected, _boldFont, _plainFont)
            lblAllWorkTime.Font = If(_isAllWorkTimeTabSelected, _boldFont, _plainFont)
            lblMyWorkTime.Font = If(_isMyWorkTimeTabSelected, _boldFont, _plainFont)
            ' Repainting the panel and its child labels moves the underline to the newly selected
            ' tab.
            pnlTab.Invalidate(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblAllWorkTime_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblAllWorkTime.MouseHover
        If _isAllWorkTimeTabSelected Then Exit Sub
        lblAllWorkTime.ForeColor = ReportCardStyle.TabHoverColor
    End Sub

    Private Sub lblAllWorkTime_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblAllWorkTime.MouseLeave
        If _isAllWorkTimeTabSelected Then Exit Sub
        lblAllWorkTime.ForeColor = _unselColor
    End Sub

    Private Sub lblAllWorkTime_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblAllWorkTime.Paint
        Try
            DrawTabRule(lblAllWorkTime, e)
            If _isAllWorkTimeTabSelected Then
                SetUnderlineControl(lblAllWorkTime, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblMyWorkTime_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMyWorkTime.MouseHover
        If _isMyWorkTimeTabSelected Then Exit Sub
        lblMyWorkTime.ForeColor = ReportCardStyle.TabHoverColor
    End Sub

    Private Sub lblMyWorkTime_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMyWorkTime.MouseLeave
        If _isMyWorkTimeTabSelected Then Exit Sub
        lblMyWorkTime.ForeColor = _unselColor
    End Sub

    Private Sub lblMyWorkTime_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblMyWorkTime.Paint
        Try
            DrawTabRule(lblMyWorkTime, e)
            If _isMyWorkTimeTabSelected Then
                SetUnderlineControl(lblMyWorkTime, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only visibility changes here. The selection flags and any raised events are left as they
    ''' were.
    ''' </summary>
    Public Sub AuthorizeTabs()
        Dim isAdminOrManager As Boolean
        Try
            If PLUGIN_HOST.IsAmAdmin OrElse PLUGIN_HOST.IsAmManager Then
                isAdminOrManager = True
            End If
            lblAllChats.Visible = isAdminOrManager
            lblAllWorkTime.Visible = isAdminOrManager
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
