Namespace Common

    ''' <summary>
    ''' A small borderless pop-up shown above the task bar at the bottom right of the screen (base of the
    ''' client's StatusNotification and PopupStatus, and of MessageNotification). It does not take the focus,
    ''' closes by itself after the given number of 100 ms ticks unless Notify(True) keeps it open, and closes
    ''' on a click. Message pop-ups are kept in File.Util.ChatBottomForms under their Key.
    ''' </summary>
    Public Class Notification
        Inherits Form

        Protected WithEvents pnlContent As Panel
        Protected WithEvents lblContent As Label
        Private WithEvents _closeTimer As Timer
        Private ReadOnly _ticks As Integer
        Private _tickCount As Integer

        Public Property IsStatusNotification As Boolean
        ''' <summary>The key the pop-up is kept under in File.Util.ChatBottomForms.</summary>
        Public Property Key As String = String.Empty
        ''' <summary>Place among the pop-ups shown at once (0 = lowest).</summary>
        Public Property StackIndex As Integer
        ''' <summary>Mail (Mmail), note (Mmail and Notes), unread-mail count and call-request pop-ups, as the closers tell them apart.</summary>
        Public Property Mmail As Boolean
        Public Property Notes As Boolean
        Public Property UnReadmails As Boolean
        Public _callrequest As Boolean

        Public Sub New()
            Me.New(String.Empty, 100)
        End Sub

        Public Sub New(text As String, ticks As Integer)
            _ticks = ticks
            pnlContent = New Panel With {.Size = New Size(264, 25)}
            lblContent = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Text = text, .AutoEllipsis = True}
            pnlContent.Controls.Add(lblContent)
            Controls.Add(pnlContent)
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            _closeTimer = New Timer With {.Interval = 100}
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>Shows the pop-up without taking the focus; keepOpen leaves it until it is clicked.</summary>
        Public Sub Notify(keepOpen As Boolean)
            Try
                Dim area = Screen.PrimaryScreen.WorkingArea
                Location = New Point(area.Right - Width - 4, area.Bottom - (Height + 4) * (StackIndex + 1))
                Show()
                _tickCount = 0
                _closeTimer.Enabled = Not keepOpen
            Catch ex As Exception
                LogData("Notification-Notify", ex)
            End Try
        End Sub

        ''' <summary>Replaces the text and starts the display time again.</summary>
        Public Overridable Sub ChangeNotificationMessage(msg As String)
            lblContent.Text = msg
            _tickCount = 0
        End Sub

        ''' <summary>What a click does before the pop-up closes (nothing here).</summary>
        Protected Overridable Sub OnNotificationClick()
        End Sub

        Private Sub CloseTimer_Tick(sender As Object, e As EventArgs) Handles _closeTimer.Tick
            _tickCount += 1
            If _tickCount >= _ticks Then
                _closeTimer.Enabled = False
                Close()
            End If
        End Sub

        Private Sub Content_Click(sender As Object, e As EventArgs) Handles lblContent.Click, pnlContent.Click
            Try
                OnNotificationClick()
            Catch ex As Exception
                LogData(ex)
            End Try
            Close()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            Dim forms As Dictionary(Of String, Object) = Global.OM.File.Util.ChatBottomForms
            If Not String.IsNullOrEmpty(Key) AndAlso forms.ContainsKey(Key) AndAlso forms(Key) Is Me Then forms.Remove(Key)
            MyBase.OnFormClosed(e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso _closeTimer IsNot Nothing Then _closeTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
