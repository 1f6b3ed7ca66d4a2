' Holds the state of the UserProperties form: an XMPP client, full and shown status history lists,
' flags and an HTML document for device details, scroll-filling counters, extra tab buttons, and
' shared fonts, pens and string formats for drawing cells. Dispose releases the designer's
' component container before the base border form disposes.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports mshtml
Imports OM.Common
Imports OM.User
Imports OM.OMDB
Imports OM.Client
Imports OM.Packet

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class UserProperties
    Inherits OM.Plugin.frmBorder

    Private components As System.ComponentModel.IContainer

    Private _xmppClient As XMPPClient
    Private _userStatusHitoryList As List(Of UserStatusHistoryMaster)
    Private _fullUserStatusHitoryList As List(Of UserStatusHistoryMaster)
    Private _scrollDetails As List(Of UserStatusScrollDetails)

    Private _isDeviceHistoryRequested As Boolean
    Private _isDeviceBrowserInitialized As Boolean
    Private _haveDeviceInfo As Boolean
    Private _htmlDocument As IHTMLDocument2
    Private _deviceScript As ChatScriptHelper
    Private _havePermission As Boolean

    Private _isScrollPending As Boolean
    Private _isLoaded As Boolean
    Private _scrollRestoreY As Integer
    Private _scrollFillCount As Integer
    Private Const FAST_FILL_BATCHES As Integer = 2

    Private _extraNetworks As String()
    Private _customTabButtons As List(Of Panel)

    ' -- Shared Cell Resources --
    Private _cellFont As Font
    Private _cellFontBold As Font
    Private _cellFmtNear As StringFormat
    Private _rowDividerPen As Pen
    Private _headerLinePen As Pen

    ' -- Loading indicator controls --

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is still disposed even if disposing the
        ' container throws.
        Try
            ' The container is disposed only when disposing is True, and is skipped when no
            ' components were ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
