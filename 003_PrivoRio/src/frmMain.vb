' Declares part of the main form, which inherits frmResize and implements IPluginHost, holding its
' tray, status and plugin-dock menu items, search and header labels, and the form-wide state
' fields. Dispose releases the designer component container and then hands off to the base form.
' The state fields group timers, the XMPPClient and UDPListener connection objects, plugin lists,
' the settings form and layout values, which other members of the partial class share through
' these fields.
Imports System.Management
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports OM.ChatCommands
Imports NAudio.Wave
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.File
Imports OM.OMDB
Imports OM.Packet
Imports System.Data.SqlClient
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports OM.User
Imports NHunspellExtender
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Windows.Forms.VisualStyles
Imports Point = System.Drawing.Point
Imports BELREDOR.RDPro

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Windows Form Designer generated code"

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes MyBase.Dispose run even if disposing the component container
        ' throws, so base-class cleanup is not skipped.
        Try
            ' When disposing is False the call comes from finalization, so the managed component
            ' container is left alone and only the base form's cleanup runs.
            If disposing Then
                If Not (components) Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handler methods bind to these controls through Handles clauses, and Friend
    ''' keeps them reachable from other types in the same assembly.
    ''' </summary>
    Friend WithEvents mnuHideWhenMinimized As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLoadAtWindowsStartup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatusT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOnlineT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuIdleT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSteppedOutT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLunchT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMeetingT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBusyT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSignout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTray As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents PicRetryIcon As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents mnusep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSignoutStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlSearchContainer As System.Windows.Forms.Panel
    Friend WithEvents lblArrow As LabelEx
    Friend WithEvents lblTopRest As DragLabel
    Friend WithEvents lblPersonalMsgBottom As System.Windows.Forms.Label
    Friend WithEvents lblTopSep As DragLabel
    Friend WithEvents mnuMyProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPluginsDock As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDockRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblPluginTitle As System.Windows.Forms.Label
    Friend WithEvents lblExpandRightPlugins As LabelEx
    Friend WithEvents lblCollapseRightPlugins As LabelEx
    Friend WithEvents pnlSearchBorder As PanelEx
    Friend WithEvents lblStatusSep As System.Windows.Forms.Label
#End Region

#Region "global variables"

    ''' <summary>
    ''' Shared, so one timer reference is held for the whole class rather than one per form
    ''' instance, and it can be reached without a frmMain reference.
    ''' </summary>
    Friend Shared _timer As System.Windows.Forms.Timer
    Private _reconnectWatchdog As System.Windows.Forms.Timer
    Private _fullStatusTimer As System.Windows.Forms.Timer
    Private _dragFileTimer As System.Windows.Forms.Timer
    Private _koreanSearchUserTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' The interval is in milliseconds and the two thresholds are in seconds: a 15000 ms tick is 15
    ''' seconds, so 60 seconds spans four ticks and 90 seconds spans six, leaving the stalled
    ''' threshold 30 seconds beyond the idle one.
    ''' </summary>
    Private Const WATCHDOG_INTERVAL_MS As Integer = 15000
    Private Const WATCHDOG_IDLE_SECONDS As Integer = 60
    Private Const WATCHDOG_STALLED_SECONDS As Integer = 90

    ''' <summary>
    ''' Shared like _timer, so a single panel reference is common to the class instead of one per
    ''' form instance.
    ''' </summary>
    Public Shared pnlChatDetail As System.Windows.Forms.Panel
    Public ServerReconnecting As Integer
    Public _frmlogin As frmLogin
    Public _xClient As XMPPClient
    Private _udpListener As UDPListener

    Public frmPopupStatus As PopupStatus

    Private _plugins As List(Of PluginInfo)
    Private _pluginList As OM.Plugin.List
    Private _userHost As UserHost
    Private _args() As String
    Private _settingsFrm As frmSettings
    Private _prevWidth As Long
    Private _prevCenterSplitterDistance As Integer

    Private _isResizeStarted As Boolean ' flag used for hiding the resize MDI, child form
    Private _isDeviceAsPersonalMessage As Boolean

    ''' <summary>
    ''' Int16 holds cursor positions only up to 32767.
    ''' </summary>
    Private _lastSearchUserCursorPosition As Int16
    Private _isLostSearchBoxFocus As Boolean

    Private _isKoreanLanguage As Boolean

#End Region

End Class
