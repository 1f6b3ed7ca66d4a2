Namespace RD

    ''' <summary>
    ''' The photo of the person controlling this screen, shown next to the mouse pointer while they
    ''' act; RemoteUserImageChanged is raised when they have been idle for IDLE_SECONDS.
    ''' </summary>
    Public Class CursorUserImage
        Inherits Form

        Private Const IDLE_SECONDS As Integer = 3
        Private ReadOnly _timer As New Timer With {.Interval = 200}
        Private _enabled As Boolean = True

        Public Event RemoteUserImageChanged(rdUserID As Integer)

        ''' <summary>Set on every input from the remote user.</summary>
        Public Property LastAccessingTime As Date = Now
        Public ReadOnly Property UserID As Long

        Public Sub New(userID As Long, photo As Image, showBorder As Boolean)
            Me.UserID = userID
            FormBorderStyle = If(showBorder, FormBorderStyle.FixedSingle, FormBorderStyle.None)
            TopMost = True
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Size = New Size(32, 32)
            BackgroundImage = photo
            BackgroundImageLayout = ImageLayout.Zoom
            AddHandler _timer.Tick, AddressOf Timer_Tick
            _timer.Start()
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Private Sub Timer_Tick(sender As Object, e As EventArgs)
            If Not _enabled Then Return
            Location = Cursor.Position + New Size(16, 16)
            If (Now - LastAccessingTime).TotalSeconds >= IDLE_SECONDS Then RaiseEvent RemoteUserImageChanged(CInt(UserID))
        End Sub

        ''' <summary>Stops following the pointer.</summary>
        Public Sub DisableMe()
            _enabled = False
            _timer.Stop()
            Hide()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _timer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
