' Shows an accept-or-cancel prompt for an incoming voice, video or remote desktop request, and
' reports the user's choice through two events. The constructor stores the request's context and
' sets up the button images. Each click handler turns the stored flags into a kind string and
' raises its event with that context. Errors are logged, not rethrown.
Imports Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports OM.Common
Imports System.Runtime.InteropServices
Public Class Requestvideo
    Inherits PanelEx
    ''' <summary>
    ''' The accept event carries the channel and the cancel event does not; both pass the same kind
    ''' string and name.
    ''' </summary>
    Public Delegate Sub acceptEventHandler(ByVal xArg As ExtendsChatArgs, ByVal str As String, ByVal chan As String, ByVal sname As String)
    Public Event accept As acceptEventHandler

    Public Delegate Sub cancelEventHandler(ByVal xArg As ExtendsChatArgs, ByVal str As String, ByVal sname As String)
    Public Event cancel As cancelEventHandler
    Dim _chan As String
    Dim _video As Boolean
    Dim _remotedesktop As Boolean
    Private _sname As String
    Dim _xarg As ExtendsChatArgs
    Sub New(ByVal xArg As ExtendsChatArgs, ByVal chan As String, ByVal videochat As Boolean,
            Optional ByVal sname As String = "", Optional ByVal remotedesktop As Boolean = False)
        _chan = chan
        _video = videochat
        _remotedesktop = remotedesktop
        _sname = sname
        _xarg = xArg
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Pnlreq.BackColor = Color.Transparent
        ' Picks the image from the theme flag as it is at call time, so after a later theme change
        ' this must be called again.
        SetAcceptImage()
        lnkcancel.Image = My.Resources.voice_call_close_17
        lnkaccept.Width = 25
        lnkcancel.Width = 25
    End Sub
    Sub SetAcceptImage()
        Try
            If Template.IS_DARK_THEME Then
                lnkaccept.Image = My.Resources.voice_call_accept_animation_dark_17
            Else
                lnkaccept.Image = My.Resources.voice_call_accept_animation_17
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub lnkaccept_Click(sender As Object, e As EventArgs) Handles lnkaccept.Click
        Try
            ' Remote desktop is checked before video, so remotedesktop=True with videochat=True
            ' still raises "remotedesktop"; with both False the kind is "voice".
            If _remotedesktop = True Then
                RaiseEvent accept(_xarg, "remotedesktop", _chan, _sname)
            Else
                If _video = True Then
                    RaiseEvent accept(_xarg, "video", _chan, _sname)
                Else
                    RaiseEvent accept(_xarg, "voice", _chan, _sname)
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lnkcancel_Click(sender As Object, e As EventArgs) Handles lnkcancel.Click
        Try
            ' Uses the same order as the accept handler, so both events always report the same
            ' kind for one request.
            If _remotedesktop = True Then
                RaiseEvent cancel(_xarg, "remotedesktop", _sname)
            Else
                If _video = True Then
                    RaiseEvent cancel(_xarg, "video", _sname)
                Else
                    RaiseEvent cancel(_xarg, "voice", _sname)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


End Class
