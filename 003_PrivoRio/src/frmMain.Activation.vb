' Handles the main window gaining and losing focus, and passes those changes on to the chat tabs,
' plugins and the user list. On activation it does these steps in order: it calls
' FlashWin.StopWin, sets the minimum size, shows the drag-drop panel and applies the active
' background color. It then notifies plugins and enables tooltips, and finally decides where focus
' and the taskbar title go based on ICHAT_TABS, FCHAT_KEY and WINDOW_VIEW. Deactivation undoes the
' panel, color and tooltip changes and notifies plugins. Every handler catches its exceptions and
' logs them, so a failing step ends that handler without reaching the caller.
#Region "Imports"

Imports OM.ChatCommands
Imports OM.Client
Imports System.Net.Http
Imports OM.Snip
Imports OM.DragDrop
Imports System.Security.Cryptography
Imports OM.Common
Imports System.Web.UI
Imports NAudio
Imports NAudio.FileFormats
Imports NAudio.FileFormats.Wav
Imports NAudio.CoreAudioApi
Imports OM.Plugin
Imports OM.BLL
#End Region

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

    Private _isSplitterMoving As Boolean = False
    Private _isShortcutReport As Boolean = False
    Private IsCalMonthView As Boolean = False
    Private IsTaskBoard_View As Boolean = False
    Public ChangeDisplay As Boolean = False '' >true For changing sendernasme in chatwindow according to privacy settings
    Private _iscenterSplitterMoving As Boolean = False
    Public IsCalendarMonthView As Boolean = False
    Public IsTaskBoardView As Boolean = False
    Public WBrowser As WebBrowser = New WebBrowser()
#Region "Form Events"

    Private _searchPluginName As String = String.Empty
    Private _Exit As Boolean = False
    Private _SExit As Boolean = False
    Private _hidesearch As Boolean = True
#End Region

#Region "Form Events"

    ''' <summary>
    ''' Exposes _activePluginName to plugins through the IPluginHost interface.
    ''' </summary>
    Public ReadOnly Property ActivePluginName As String Implements IPluginHost.ActivePluginName
        Get
            Return _activePluginName
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Does nothing while ICHAT_TABS is Nothing; errors are logged here, so callers in the
    ''' activation handlers keep running.
    ''' </summary>
    Public Sub DragDropfilePanel(ByVal st As Boolean, Optional activate As Boolean = False)
        Try
            If ICHAT_TABS IsNot Nothing Then
                ICHAT_TABS.DragDropfilePanel(st, activate)
            End If
        Catch ex As Exception
            LogData("DragDropfilePanel", ex)
        End Try
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        DoubleBuffered = True
        ' Turns on double buffering for every child control, then names individual panels
        ' explicitly as well.
        DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(pnlSearch)
        Moddoublebuffer.DoubleBuffered(pnlSearchContainer)
        Moddoublebuffer.DoubleBuffered(pnlcmptop)
        Moddoublebuffer.DoubleBuffered(pnlSearch)
        Moddoublebuffer.DoubleBuffered(pnlTools)
        Moddoublebuffer.DoubleBuffered(pnlRightfrm)
        Moddoublebuffer.DoubleBuffered(pnltxtPersonalMsg)
        Moddoublebuffer.DoubleBuffered(pnlPersonalMsg)
        ApplyFontToControls()

    End Sub
#Region "Form_Activated and Deactivated "

    ''' <summary>
    ''' Runs each time the form becomes active; later steps depend on ICHAT_TABS being present.
    ''' </summary>
    Private Sub frmMain_Activated() Handles MyBase.OnActivated
        Try
            ' Lets queued window messages process before the activation work starts.
            System.Windows.Forms.Application.DoEvents()
            If DEFAULTVIEW Then FlashWin.StopWin(Me.Handle)
            SetMinSize()
            DragDropfilePanel(True)
            ' A form placed at a negative X or Y is brought to the front.
            If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then
                Me.BringToFront()
            End If
            ChangeActiveColor()
            If MSG_NOTIFY_BOTTOM AndAlso DEFAULTVIEW Then CloseNewChatMessageform()
            PluginServices.RaiseEvent_OnApplicationActivated()
            EnableToolTips()
            If ICHAT_TABS IsNot Nothing Then
                ' In popup view, or when no chat tab exists, focus goes to the user grid and the
                ' handler returns early, so the taskbar title and ChangeMinimizedWindowState are
                ' skipped.
                If WINDOW_VIEW = WindowViewType.Popup OrElse Not ICHAT_TABS.IsTabExists() Then
                    If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType().Equals(GetType(frmUsers)) Then
                        DirectCast(CURRENTMAIN_FORM, frmUsers).FocusUserGrid("")
                    End If
                    Exit Sub
                End If
                If Not String.IsNullOrEmpty(FCHAT_KEY) Then
                    StartDragFileTimer()
                End If
                ' If CheckActiveTab(True) reports false, focus falls back to the user grid when
                ' that form is current.
                If Not CheckActiveTab(True) AndAlso CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType().Equals(GetType(frmUsers)) Then
                    DirectCast(CURRENTMAIN_FORM, frmUsers).FocusUserGrid("")
                End If
                ' The taskbar title is refreshed only when FCHAT_KEY is empty.
                If String.IsNullOrEmpty(FCHAT_KEY) Then
                    ChangeTitleInTaskBarOnActive()
                End If
            End If
            ChangeMinimizedWindowState()
        Catch ex As Exception
            LogData("frmMain_Activated", ex)
        End Try
    End Sub

	''' <summary>
	''' Acts only when the active chat key is tracked in TitlebarChatCount and the window is not
	''' minimized; a null ICHAT_TABS raises an error that is caught and logged.
	''' </summary>
	Private Sub ChangeTitleInTaskBarOnActive()
		Try
			If TitlebarChatCount.CheckUserExists(ICHAT_TABS.GetActiveChatKey()) AndAlso Me.WindowState <> FormWindowState.Minimized Then
				TitlebarChatCount.ReplaceUser(ICHAT_TABS.GetActiveChatKey())
				ChangeTitleInTaskBar(True)
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Overload for an explicit key; it has no minimized check and passes False to
	''' ChangeTitleInTaskBar.
	''' </summary>
	Public Sub ChangeTitleInTaskBarOnActive(ByVal key As String)
		Try
			If TitlebarChatCount.CheckUserExists(key) Then
				TitlebarChatCount.ReplaceUser(key)
				ChangeTitleInTaskBar(False)
			End If
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Only when auto-switch is on and the client is not custom: a pending DELAYEXECUTE task clears
	''' the active key and exits before the title update. Otherwise the tab switches to FCHAT_KEY
	''' unless the current chat has a typed message.
	''' </summary>
	Private Sub AfterActivate()
		Try
			If Not IS_CUSTOM_CLIENT AndAlso IS_AUTO_SWITCH_NEW_TAB Then
				If ToDoIntervalTask.CheckTaskExists("DELAYEXECUTE") Then
					ActiveChatHelper.ClearActiveKey()
					Exit Sub
				End If
				If DEFAULTVIEW AndAlso Not String.IsNullOrEmpty(FCHAT_KEY) AndAlso Not FCHAT_KEY.Equals(ICHAT_TABS.GetActiveChatKey()) Then
					If Not CheckActiveChatHaveTypingMessage() Then
						ICHAT_TABS.ChangeActiveTab(FCHAT_KEY, True, False)
					End If
				End If
			End If
			ActiveChatHelper.ClearActiveCurrentKey(ICHAT_TABS.GetActiveChatKey())
			ChangeTitleInTaskBarOnActive()
		Catch ex As Exception
			LogData(ex)
		End Try
	End Sub


	''' <summary>
	''' Mirrors activation by hiding the drag-drop panel, applying the inactive color, disabling
	''' tooltips and notifying plugins.
	''' </summary>
	Private Sub frmMain_Deactivate() Handles MyBase.OnDeactivated
        Try
            DragDropfilePanel(False)
            ChangeDeActiveColor()
            DisableToolTips()
            PluginServices.RaiseEvent_OnApplicationDeactivated()
        Catch ex As Exception
            LogData("frmMain_Deactivate", ex)
        End Try
    End Sub

    Private Sub EnableToolTips()
        Try
            If _pluginList IsNot Nothing Then
                _pluginList.RaiseEvent_EnableToolTip()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Without a plugin list it falls back to the user form's tooltip switch; EnableToolTips has no
    ''' such fallback.
    ''' </summary>
    Private Sub DisableToolTips()
        Try
            If _pluginList Is Nothing Then
                If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType().Equals(GetType(frmUsers)) Then
                    frmUsers.DisableToolTip()
                End If
            Else
                _pluginList.RaiseEvent_DisableToolTip()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Color Changes For Non activate Form - Usercontrols - Tab - UserGrid  "

    Private Sub ChangeActiveColor()
        ChangeControlBGColor(OM.Common.Template.ACTIVE_BG_COLOR)
    End Sub

    Private Sub ChangeDeActiveColor()
        ChangeControlBGColor(OM.Common.Template.INACTIVE_BG_COLOR)
    End Sub

    Private Sub ChangeControlBGColor(ByVal clr As System.Drawing.Color)
        Try
            ' Skips the assignment when the color already matches.
            If BackColor = clr Then Exit Sub
            BackColor = clr
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' A drag entering the form hides the drag-drop panel.
    ''' </summary>
    Private Sub frmMain_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        DragDropfilePanel(False)
    End Sub

End Class
