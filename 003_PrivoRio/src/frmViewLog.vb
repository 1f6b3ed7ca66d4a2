' Declares the designer-owned half of a bordered form. It holds controls bound with WithEvents,
' references into an mshtml document and its selection, mouse drag and double-click state, a
' notification timer, injected style elements, toolbar icon buttons and fixed layout sizes.
' Dispose tears down the designer's component container before the base form cleans up.
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Timers
Imports NHunspellExtender
Imports OM
Imports OM.Client.Client
Imports OM.Packet
Imports OM.User
Imports PrivoRio.ViewLogStyles
Imports OM.Plugin
Imports OM.Common

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmViewLog : Inherits OM.Plugin.frmBorder

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base form's Dispose still runs when disposing the container
        ' throws.
        Try
            ' The container is released only on an explicit Dispose call. When disposing is False,
            ' as from a finalizer, managed objects are left untouched, and a form with no designer
            ' components has a null container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere in the class bind to these controls, and the
    ''' binding follows the field if it is reassigned.
    ''' </summary>
    Friend WithEvents mnustarredmessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents lblMyLog As Label
    Friend WithEvents lblCentralLog As Label
    Friend WithEvents mnuSepForward As ToolStripSeparator
    Friend WithEvents mnuForward As ToolStripMenuItem
    Friend WithEvents mnuQuoteSelection As ToolStripMenuItem
    Friend WithEvents mnuReplyMessage As ToolStripMenuItem
    Friend WithEvents mnuReplyPrivateMessage As ToolStripMenuItem
    Friend WithEvents mnuReplyPrivately As ToolStripMenuItem
    Friend WithEvents mnuOpenFileFolder As ToolStripMenuItem
    Friend WithEvents mnuMoveFile As ToolStripMenuItem
    Friend WithEvents GallerySeparator As ToolStripSeparator
    Friend WithEvents cboSearchUser As UserSearchListDropdown
    Friend WithEvents mnuReactMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPolls As System.Windows.Forms.ToolStripMenuItem

    Dim _rng As mshtml.IHTMLTxtRange
    Dim _sel As mshtml.IHTMLSelectionObject
    Dim _doc As mshtml.IHTMLDocument2
    Private _isEmojiMessage As Boolean
    Private _htmlDocument As mshtml.IHTMLDocument2
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread pool thread unless SynchronizingObject is
    ''' set, so handlers that touch controls must marshal to the UI thread.
    ''' </summary>
    Public _rnotificationTimer As System.Timers.Timer
    Private _currentUser As OM.User.UserInfo

    Private _drag As Boolean
    Private _mousex As Integer
    Private _mousey As Integer
    Dim _roomkey As String
    Dim _svalue As String
    Public IsPollOnly As Boolean
    Dim _displayName As String

    Dim _isDoubleClicked As Boolean
    Dim _doubleClickTime As DateTime
    Dim _mousePosition As Point
    Dim _activeElement As HtmlElement
    Private _ads As Advanced_Search
    Private _searchMessageCount As Long

    Public prevdate As String
    Public IsChatRoom As Boolean
    Dim _emoji As Emoji
    Private _logStyleElement As mshtml.IHTMLStyleElement
    Private _filterStyleSheet As mshtml.IHTMLStyleSheet

    Private Const NO_MESSAGE_CLASS As String = "nolog-title"
    Private _themeApplied As Boolean
    Private _btnFilter As ToolIconButton
    Private _btnPrint As ToolIconButton
    Private _btnClear As ToolIconButton
    Private _btnSearchMark As ToolIconButton
    Private _btnAdvanced As ToolIconButton
    Private _loadingPill As LoadingPill
    Private _headerStyled As Boolean
    ''' <summary>
    ''' With a 28-wide tool button and a 16 glyph, 12 is left over, so a centered glyph sits 6 in
    ''' from each edge; the box variants leave 11 (26 minus 15).
    ''' </summary>
    Private Const HEADER_HEIGHT As Integer = 44
    Private Const TOOL_SIZE As Integer = 28
    Private Const TOOL_GLYPH As Integer = 16
    Private Const TOOL_GAP As Integer = 2
    Private Const BOX_TOOL_SIZE As Integer = 26
    Private Const BOX_GLYPH As Integer = 15

End Class
