' Manages the main window's activation lifecycle and its role as plugin host. On activation it
' stops taskbar flashing in the default view, turns the drag-drop file panel state on, switches to
' the active background color, notifies plugins and re-enables tooltips. It then either focuses
' the user grid or refreshes the active chat tab and taskbar title. Deactivation and drag-enter
' turn the panel state off. Deactivation also applies the inactive color, disables tooltips and
' notifies plugins. Most handlers log exceptions rather than letting them propagate.
Imports OM.Common
Imports OM.Plugin

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

    Public WBrowser As New WebBrowser

    ''' <summary>
    ''' Writable backing value for the read-only IPluginHost.ActivePluginName below; whatever is
    ''' assigned here is what plugins read.
    ''' </summary>
    Public Property _activePluginName As String

    Public ReadOnly Property ActivePluginName As String Implements IPluginHost.ActivePluginName
        Get
            Return _activePluginName
        End Get
    End Property

    ''' <summary>
    ''' Double buffering is applied after InitializeComponent, because the panels it names must
    ''' already exist; fonts are applied last.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.DoubleBuffered = True
        OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnlSearch)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnlSearchContainer)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnlcmptop)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnlSearch)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnlTools)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnlRightfrm)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnltxtPersonalMsg)
        OM.Common.Moddoublebuffer.DoubleBuffered(Me.pnlPersonalMsg)
        ApplyFontToControls()
    End Sub
    ''' <summary>
    ''' Does nothing until ICHAT_TABS exists, so it can be called before any chat tabs are created;
    ''' failures are only logged.
    ''' </summary>
    Sub DragDropfilePanel(ByVal st As Boolean, Optional ByVal activate As Boolean = False)
        Try
            If ICHAT_TABS IsNot Nothing Then
                ICHAT_TABS.DragDropfilePanel(st, activate)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("DragDropfilePanel", ex)
        End Try
    End Sub
    Private Sub frmMain_Activated() Handles Me.OnActivated
        Try
            ' Lets queued window messages be processed before the activation work runs.
            Application.DoEvents()
            If DEFAULTVIEW = True Then
                FlashWin.StopWin(Me.Handle)
            End If
            SetMinSize()
            DragDropfilePanel(True, False)
            If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then
                Me.BringToFront()
            End If
            ChangeActiveColor()
            If MSG_NOTIFY_BOTTOM = True AndAlso Modcommon.DEFAULTVIEW = True Then
                CloseNewChatMessageform()
            End If
            PluginServices.RaiseEvent_OnApplicationActivated()
            EnableToolTips()

            If ICHAT_TABS IsNot Nothing Then
                ' In popup view, or when no tab exists, this returns early, so the drag timer, the
                ' tab check, the taskbar title and ChangeMinimizedWindowState are all skipped.
                If WINDOW_VIEW = WindowViewType.Popup OrElse ICHAT_TABS.IsTabExists = False Then
                    If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(PrivoRio.frmUsers)) Then
                        CType(CURRENTMAIN_FORM, frmUsers).FocusUserGrid("")
                    End If
                    Exit Sub
                End If
                If String.IsNullOrEmpty(FCHAT_KEY) = False Then
                    StartDragFileTimer()
                End If

                ' When CheckActiveTab(True) returns False, focus falls back to the user grid, as
                ' in the early-return case above.
                If CheckActiveTab(True) = False Then
                    If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(PrivoRio.frmUsers)) Then
                        CType(CURRENTMAIN_FORM, frmUsers).FocusUserGrid("")
                    End If
                End If
                If String.IsNullOrEmpty(FCHAT_KEY) = True Then
                    ChangeTitleInTaskBarOnActive()
                End If
            End If

            ChangeMinimizedWindowState()
        Catch ex As Exception
            OM.Common.Func.LogData("frmMain_Activated", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the active tab's key and acts only when the window is not minimized, then passes True
    ''' to ChangeTitleInTaskBar. The public overload below takes any key, ignores window state and
    ''' passes False.
    ''' </summary>
    Private Sub ChangeTitleInTaskBarOnActive()
        Try
            If TitlebarChatCount.CheckUserExists(ICHAT_TABS.GetActiveChatKey) = True AndAlso Me.WindowState <> FormWindowState.Minimized Then
                TitlebarChatCount.ReplaceUser(ICHAT_TABS.GetActiveChatKey)
                ChangeTitleInTaskBar(True)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeTitleInTaskBarOnActive(ByVal key As String)
        Try
            If TitlebarChatCount.CheckUserExists(key) = True Then
                TitlebarChatCount.ReplaceUser(key)
                ChangeTitleInTaskBar(False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A pending "DELAYEXECUTE" task clears the active key and returns before ClearActiveCurrentKey
    ''' and the title update. Otherwise, in the default view, the tab switches to FCHAT_KEY only
    ''' when that key differs from the active tab and CheckActiveChatHaveTypingMessage returns
    ''' False.
    ''' </summary>
    Private Sub AfterActivate()
        Try
            If IS_CUSTOM_CLIENT = False AndAlso Modcommon.IS_AUTO_SWITCH_NEW_TAB = True Then
                If ToDoIntervalTask.CheckTaskExists("DELAYEXECUTE") = True Then
                    ActiveChatHelper.ClearActiveKey()
                    Exit Sub
                End If
                If DEFAULTVIEW = True AndAlso String.IsNullOrEmpty(FCHAT_KEY) = False AndAlso FCHAT_KEY.Equals(ICHAT_TABS.GetActiveChatKey) = False AndAlso CheckActiveChatHaveTypingMessage() = False Then
                    ICHAT_TABS.ChangeActiveTab(FCHAT_KEY, True, False)
                End If
            End If
            ' Reads the active key after any tab switch above, so it refers to the newly active
            ' tab.
            ActiveChatHelper.ClearActiveCurrentKey(ICHAT_TABS.GetActiveChatKey)

            ChangeTitleInTaskBarOnActive()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub frmMain_Deactivate() Handles Me.OnDeactivated
        Try
            DragDropfilePanel(False, False)

            ChangeDeActiveColor()
            DisableToolTips()
            PluginServices.RaiseEvent_OnApplicationDeactivated()
        Catch ex As Exception
            OM.Common.Func.LogData("frmMain_Deactivate", ex)
        End Try
    End Sub

    Private Sub EnableToolTips()
        Try
            If _pluginList IsNot Nothing Then
                _pluginList.RaiseEvent_EnableToolTip()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Falls back to frmUsers only when there is no plugin list; EnableToolTips has no matching
    ''' fallback.
    ''' </summary>
    Private Sub DisableToolTips()
        Try
            If _pluginList IsNot Nothing Then
                _pluginList.RaiseEvent_DisableToolTip()
            ElseIf CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(PrivoRio.frmUsers)) Then
                frmUsers.DisableToolTip()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ChangeActiveColor()
        ChangeControlBGColor(OM.Common.Template.ACTIVE_BG_COLOR)
    End Sub
    Private Sub ChangeDeActiveColor()
        ChangeControlBGColor(OM.Common.Template.INACTIVE_BG_COLOR)
    End Sub
    Private Sub ChangeControlBGColor(ByVal clr As System.Drawing.Color)
        Try
            ' Repeated activations pass the same color, so the assignment is skipped when the
            ' color already matches.
            If Me.BackColor = clr Then Exit Sub
            Me.BackColor = clr
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A drag entering the form passes the same False state as deactivation.
    ''' </summary>
    Private Sub frmMain_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        DragDropfilePanel(False, False)
    End Sub
End Class
