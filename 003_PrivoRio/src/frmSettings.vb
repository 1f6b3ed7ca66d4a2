' Declares part of the settings window, which derives from OM.Plugin.frmBorder. It holds the
' designer-managed controls for the preset, idle, sound and remote-desktop cards, and private
' fields for drag, selection, editing, emoji, user and theme state. It also declares a native
' user32 call that shows or hides a window's scroll bar.
#Region "Imports"

Imports System.Text.RegularExpressions
Imports System.Threading.Thread
Imports GelImageEditor.Gel
Imports OM.ChatCommands.ChatMacroPacket
Imports OM.Common.Error_Handler
Imports OM.Common.Files
Imports OM.File.ReceivedFilesInfo
Imports OM.OMDB.LocalDatabase
Imports OM.Packet.Packet
Imports OM.Packet.PacketCommon
Imports OM.Packet.PacketThemes.PacketTheme
Imports OM.Packet.PacketUser
Imports OM.Snip.ImageEditor
Imports OM.User.GroupInfo
Imports OM.User.UserInfo
Imports OM.User.UserInfoPacket
Imports PrivoRio.AppPaths.ReceivedFilesSearch
Imports PrivoRio.Common.InputFilter
Imports PrivoRio.GroupItemBase

#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods in this class bind to these controls' events through Handles
    ''' clauses, and rebinds them whenever a field is reassigned.
    ''' </summary>
    Friend WithEvents flpPreset As OM.Common.RoundedFlowLayoutPanel
    Friend WithEvents PnlBorderPreset As OM.Common.RoundedPanel
    Friend WithEvents lblActivePresets As System.Windows.Forms.Label
    Friend WithEvents pnlIdleCard As OM.Common.RoundedPanel
    Friend WithEvents pnlIdleSep As System.Windows.Forms.Panel
    Friend WithEvents pnlSoundCard As OM.Common.RoundedPanel
    Friend WithEvents togIdle As ToggleSwitch
    Friend WithEvents lblIdleTxt As System.Windows.Forms.Label
    Friend WithEvents cbochatclose As OM.Common.Roundedcombobox
    Friend WithEvents lblColorModeSubtext As System.Windows.Forms.Label
    Friend WithEvents lblUpdateIntervalSubtext As System.Windows.Forms.Label
    Friend WithEvents pnlRDCard As OM.Common.RoundedPanel
    Friend WithEvents togRemoteControl As ToggleSwitch
    Friend WithEvents lblRDIcon As OM.Common.RoundedLabel
    Friend WithEvents lblRDTitle As System.Windows.Forms.Label
    Friend WithEvents lblRDSubtitle As System.Windows.Forms.Label

#Region "Variables"

    Private _draggedGroupItem As GroupItem

        Private _dragStartPoint As Point
    Private _editingPresetItem As PresetItem
    Public flag As Label
    Private _slbl As Label

    Private _pp As Panel
    'Group
    Private _selectedChatRoomItem As ChatRoomItem

    Private _selectedGroupItem As GroupItem
    ''' <summary>
    ''' Typed against the MSHTML COM interface, so it refers to a live HTML document object rather
    ''' than markup text.
    ''' </summary>
    Dim _htmlDocument As mshtml.IHTMLDocument2

    Private _emojiEditScript As EmojiEditScriptHelper
    Private _currentUser As UserInfo
    Private _rd As OM.RD.RemoteDesktop
    Private _chooseTheme As ChooseTheme
    Private _customBackground As CustomBackground

    Public EmojiCode As String
    Public EmojiID As String
    Private _reactEmojiList As String

    Private _photoKey As String
        Private _idleCbxBlocker As IdleComboBoxBlocker

    Private Const CHAT_ROOM_ITEM_NATURAL_HEIGHT As Integer = 36
    ''' <summary>
    ''' In the Win32 scroll-bar API, zero passed as wBar selects a window's standard horizontal
    ''' scroll bar.
    ''' </summary>
    Private Const SB_HORZ As Integer = 0

#End Region

    ''' <summary>
    ''' Native user32 call: bShow True shows the chosen bar of the window given by hWnd, False hides
    ''' it, and a zero result means the call failed.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowScrollBar")> _
    Private Shared Function ShowScrollBar(ByVal hWnd As IntPtr, ByVal wBar As Integer, ByVal bShow As Boolean) As Integer
    End Function

End Class
