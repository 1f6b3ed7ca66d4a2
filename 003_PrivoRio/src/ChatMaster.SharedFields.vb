Imports OM.Common
Imports OM.Packet
Imports OM.Plugin
Imports OM.RD
Imports BELREDOR.RDPro
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D

Partial Public Class ChatMaster
    Inherits Details

#Region "Fields"

    ''' <summary>
    ''' Per-peer ImageEditor cache for inline snip pop-outs, with the chat
    ''' window that owns each editor.
    ''' </summary>
    Private Shared ReadOnly _snipEditors As New Dictionary(Of String, OM.Snip.ImageEditor)
    ''' <summary>
    ''' Both maps are Shared, so they hold at most one editor per key across all open chat windows.
    ''' The owner entry records which window that editor belongs to.
    ''' </summary>
    Private Shared ReadOnly _snipEditorOwners As New Dictionary(Of String, ChatMaster)


    ''' <summary>
    ''' Fallback host window handle and desktop flag for the RDPro session,
    ''' keyed by peer. Guarded by _rdProFallbackLock.
    ''' </summary>
    Private Shared ReadOnly _rdProFallbackLock As New Object()
    Private Shared ReadOnly _rdProFallbackHwnd As New Dictionary(Of String, IntPtr)
    Private Shared ReadOnly _rdProFallbackDesktop As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Remote-advertised OS keyed by peer.
    ''' </summary>
    Private Shared ReadOnly _rdProRemoteOs As New Dictionary(Of String, String)

    ''' <summary>
    ''' Peers that completed the RDPro handshake.
    ''' </summary>
    Private Shared ReadOnly _rdProCapablePeers As New HashSet(Of String)
    ''' <summary>
    ''' Notices already shown per peer in the current session.
    ''' Guarded by _rdProNoticeLock.
    ''' </summary>
    Private Shared ReadOnly _rdProNoticeLock As New Object()
    Private Shared ReadOnly _rdProNoticeShown As New Dictionary(Of String, String)

    ''' <summary>
    ''' Separate "already shown" guard for the "No candidates available"
    ''' notice. Guarded by _rdProNoCandLock.
    ''' </summary>
    Private Shared ReadOnly _rdProNoCandLock As New Object()
    Private Shared ReadOnly _rdProNoCand As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Per-peer time at which a peer-to-peer connection was recorded as
    ''' closed. Guarded by _rdProDeadLock.
    ''' </summary>
    Private Shared ReadOnly _rdProDeadLock As New Object()
    Private Shared ReadOnly _rdProP2PDead As New Dictionary(Of String, DateTime)

    Private Shared _rdProHostPopupKey As String = String.Empty

    Private Shared _rdProPopupLayout As String = String.Empty

    Private Shared ReadOnly _p2pVoiceLock As New Object()
    ''' <summary>
    ''' These maps, like the snip and RDPro maps, compare keys case-sensitively, while the peer OS
    ''' map, _rtcPeers, _claimedRings, _roomRtcRings and _rtcGroupOffers ignore case. A peer key
    ''' must therefore match exactly to be found here.
    ''' </summary>
    Private Shared ReadOnly _p2pVoiceCalls As New Dictionary(Of String, P2PVoiceCall)
    Private Shared ReadOnly _p2pVoiceOffers As New Dictionary(Of String, P2PVoiceOffer)
    Private Shared ReadOnly _p2pVoicePeerOs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _p2pRooms As New Dictionary(Of String, P2PRoomCall)
    Private Shared ReadOnly _p2pRoomInvites As New Dictionary(Of String, String)
    Private Shared ReadOnly _p2pRoomTeamTalk As New Dictionary(Of String, String)
    Private Shared ReadOnly _p2pRoomLeftChannels As New Dictionary(Of String, DateTime)
    Private Shared ReadOnly _rtcPeers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _claimedRings As New Dictionary(Of String, KeyValuePair(Of String, DateTime))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _roomRtcRings As New Dictionary(Of String, KeyValuePair(Of P2PRoomCall, String))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _rtcGroupOffers As New Dictionary(Of String, RtcGroupOffer)(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly _p2pVideoLock As New Object()
    Private Shared ReadOnly _p2pVideoCalls As New Dictionary(Of String, P2PVideoCall)
    Private Shared ReadOnly _p2pVideoOffers As New Dictionary(Of String, P2PVideoOffer)
    Private Shared ReadOnly _mvLock As New Object()
    ''' <summary>
    ''' Lookups here ignore case, unlike _p2pVideoCalls and the other video maps.
    ''' </summary>
    Private Shared ReadOnly _mvCalls As New Dictionary(Of String, MobileVideoCall)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _p2pVideoRooms As New Dictionary(Of String, P2PVideoRoomCall)
    Private Shared ReadOnly _p2pVideoRoomInvites As New Dictionary(Of String, String)
    Private Shared ReadOnly _p2pVideoRoomTeamTalk As New Dictionary(Of String, String)
    Private Shared ReadOnly _p2pVideoRoomLeftChannels As New Dictionary(Of String, DateTime)

#End Region

    ''' <summary>
    ''' The debugger steps over this method instead of into it.
    ''' </summary>
    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base class dispose run even when disposing the components throws.
        Try
            ' Components are released only on an explicit Dispose, not during finalization. The
            ' field may also be Nothing, so it is checked first.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
