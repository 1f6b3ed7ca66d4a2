' A strip of four labels acts as a tab selector for chat and work-time reports. Selection lives in
' four Boolean flags. A click on an unselected label clears every flag and colour, sets its own
' flag, repaints it and raises a report-tab-changed event carrying a two-letter code. The Paint
' handlers draw the underline and apply the highlight colour only for the selected label, and the
' hover handlers recolour only unselected labels. The public properties change the selection
' without raising the event, and AuthorizeTabs controls whether the two "all" labels are visible.
Imports OM.Common.Func

Public Class ReportTab
    Private _isMyChatTabSelected As Boolean = False

    ''' <summary>
    ''' The all-chats tab starts as the selected one; the other three flags start False.
    ''' </summary>
    Private _isAllChatsTabSelected As Boolean = True

    Private _isAllWorkTimeTabSelected As Boolean = False
    Private _isMyWorkTimeTabSelected As Boolean = False

    ''' <summary>
    ''' Used both as the hover colour and as the text colour of the selected label, which
    ''' SetUnderlineControl applies during painting.
    ''' </summary>
    Private _selColor As Color = OM.Common.Modcommon.ToColor("#007ACC")
    Private _unselColor As Color = OM.Common.Modcommon.ToColor("#555555")


    Public Property IsAllChatsTabSelected As Boolean
        Get
            Return _isAllChatsTabSelected
        End Get
        Set(value As Boolean)
            ' Resetting first means that setting True leaves only this tab selected, while setting
            ' False leaves no tab selected. Unlike a click, this does not raise
            ' RaiseReportTabChanged.
            ResetTabSelected()
            _isAllChatsTabSelected = value
            ' The refresh fires this label's Paint handler, which draws the underline and applies
            ' the selected colour when the flag is True.
            lblAllChats.Refresh()
        End Set
    End Property

    Public Property IsMyChatTabSelected As Boolean
        Get
            Return _isMyChatTabSelected
        End Get
        Set(value As Boolean)
            ResetTabSelected()
            _isMyChatTabSelected = value
            lblMyChat.Refresh()
        End Set
    End Property

    Public Property IsAllWorkTimeTabSelected As Boolean
        Get
            Return _isAllWorkTimeTabSelected
        End Get
        Set(value As Boolean)
            ResetTabSelected()
            _isAllWorkTimeTabSelected = value
            lblAllWorkTime.Refresh()
        End Set
    End Property

    Public Property IsMyWorkTimeTabSelected As Boolean
        Get
            Return _isMyWorkTimeTabSelected
        End Get
        Set(value As Boolean)
            ResetTabSelected()
            _isMyWorkTimeTabSelected = value
            lblMyWorkTime.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Clears all four flags and returns every label to the unselected colour. The refreshes then
    ''' repaint each label, and because the Paint handlers draw nothing for a cleared flag, any old
    ''' underline disappears. Each click handler and property setter calls this before marking its
    ''' own tab.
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


            lblAllChats.Refresh()
            lblMyChat.Refresh()

            lblAllWorkTime.Refresh()
            lblMyWorkTime.Refresh()

        Catch ex As Exception
            ' Failures are only logged, so the caller continues with whatever state was reached.
            LogData(ex)
        End Try
    End Sub
    Private Sub lblMyChat_Click(sender As System.Object, e As System.EventArgs) Handles lblMyChat.Click
        Try
            ' Clicking the tab that is already active does nothing, so listeners never get a
            ' repeated change event for the same tab.
            If (_isMyChatTabSelected) Then
                Return
            End If

            ResetTabSelected()

            _isMyChatTabSelected = True

            ' The refresh is required: the selected colour and underline are applied only inside
            ' Paint, and ResetTabSelected has just set this label's colour to unselected.
            lblMyChat.Refresh()

            ' Listeners tell the tabs apart by code: "ML" for my chat, "CL" for all chats, "CD"
            ' for all work time and "MD" for my work time.
            EventHandlers.RaiseReportTabChanged("ML")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblAllChats_Click(sender As System.Object, e As System.EventArgs) Handles lblAllChats.Click
        Try
            If (_isAllChatsTabSelected) Then
                Return
            End If

            ResetTabSelected()

            _isAllChatsTabSelected = True

            lblAllChats.Refresh()


            EventHandlers.RaiseReportTabChanged("CL")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblAllWorkTime_Click(sender As System.Object, e As System.EventArgs) Handles lblAllWorkTime.Click
        Try
            If (_isAllWorkTimeTabSelected) Then
                Return
            End If

            ResetTabSelected()

            _isAllWorkTimeTabSelected = True


            lblAllWorkTime.Refresh()

            EventHandlers.RaiseReportTabChanged("CD")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblMyWorkTime_Click(sender As System.Object, e As System.EventArgs) Handles lblMyWorkTime.Click
        Try
            If (_isMyWorkTimeTabSelected) Then
                Return
            End If

            ResetTabSelected()

            _isMyWorkTimeTabSelected = True


            lblMyWorkTime.Refresh()

            EventHandlers.RaiseReportTabChanged("MD")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblMyChat_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblMyChat.MouseHover
        ' A selected label already shows the selected colour, so hover changes only unselected
        ' labels.
        If Not (_isMyChatTabSelected) Then
            lblMyChat.ForeColor = _selColor
        End If
    End Sub

    Private Sub lblMyChat_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblMyChat.MouseLeave
        ' Skipped for the selected label so that moving the mouse away does not remove its
        ' highlight.
        If Not (_isMyChatTabSelected) Then
            lblMyChat.ForeColor = _unselColor
        End If
    End Sub

    Private Sub lblMyChat_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles lblMyChat.Paint
        Try
            If (_isMyChatTabSelected) Then
                ' An unselected label draws nothing extra and keeps whatever ForeColor was last
                ' set.
                SetUnderlineControl(lblMyChat, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblAllChats_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblAllChats.MouseHover
        If Not (_isAllChatsTabSelected) Then
            lblAllChats.ForeColor = _selColor
        End If
    End Sub

    Private Sub lblAllChats_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblAllChats.MouseLeave
        If Not (_isAllChatsTabSelected) Then
            lblAllChats.ForeColor = _unselColor
        End If
    End Sub

    Private Sub lblAllChats_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles lblAllChats.Paint
        Try
            If (_isAllChatsTabSelected) Then
                SetUnderlineControl(lblAllChats, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetUnderlineControl(lbl As Label, ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            lbl.ForeColor = _selColor
            ' Using disposes the pen after each paint, so repeated repaints do not accumulate
            ' pens.
            Using d As Pen = New Pen(Color.FromArgb(26, 136, 206), 2)
                e.Graphics.DrawLine(d, 10, lbl.Height - 3, lbl.Width - 12, lbl.Height - 3)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblAllWorkTime_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblAllWorkTime.MouseHover
        If Not (_isAllWorkTimeTabSelected) Then
            lblAllWorkTime.ForeColor = _selColor
        End If
    End Sub

    Private Sub lblAllWorkTime_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblAllWorkTime.MouseLeave
        If Not (_isAllWorkTimeTabSelected) Then
            lblAllWorkTime.ForeColor = _unselColor
        End If
    End Sub

    Private Sub lblAllWorkTime_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles lblAllWorkTime.Paint
        Try
            If (_isAllWorkTimeTabSelected) Then
                SetUnderlineControl(lblAllWorkTime, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblMyWorkTime_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblMyWorkTime.MouseHover
        If Not (_isMyWorkTimeTabSelected) Then
            lblMyWorkTime.ForeColor = _selColor
        End If
    End Sub

    Private Sub lblMyWorkTime_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblMyWorkTime.MouseLeave
        If Not (_isMyWorkTimeTabSelected) Then
            lblMyWorkTime.ForeColor = _unselColor
        End If
    End Sub

    Private Sub lblMyWorkTime_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles lblMyWorkTime.Paint
        Try
            If (_isMyWorkTimeTabSelected) Then
                SetUnderlineControl(lblMyWorkTime, e)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The two "all" labels are shown only when the host reports the user as an admin or a manager.
    ''' This method changes visibility only, not the selection flags.
    ''' </summary>
    Public Sub AuthorizeTabs()
        Try
            ' Declared without an initial value, so it is False unless one of the role checks
            ' succeeds.
            Dim canSeeAllTabs As Boolean

            If PLUGIN_HOST.IsAmAdmin() OrElse PLUGIN_HOST.IsAmManager() Then
                canSeeAllTabs = True
            End If

            lblAllChats.Visible = canSeeAllTabs
            lblAllWorkTime.Visible = canSeeAllTabs

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
