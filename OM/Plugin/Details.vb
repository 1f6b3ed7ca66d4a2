Imports OM.Common

Namespace Plugin
    ''' <summary>
    ''' Base of the detail forms (chat windows, plug-in detail screens). The host shows one either
    ''' as a tab of its chat area (default view) or as its own popup window with a title bar.
    ''' </summary>
    Public Class Details
        Inherits frmBorder

        Public Event Initiate()
        Public Event OnFormActivated()
        Public Event OnFormDeactivated()
        Public Event NormalState()
        Public Event AfterShown()
        Public Event CloseTabValidator(args As ValidateEventArgs)
        Public Event ActivePluginForm(key As String)
        Public Event DeactivePluginForm(key As String)
        Public Event EnablePanelForDragDrop(enable As Boolean)
        Public Event SetMoveTabNotification(className As String, newTabCount As Integer, containsMoreTab As Boolean, containsNewTab As Boolean)
        ''' <summary>The host switched spell checking on or off; editors re-read the setting.</summary>
        Public Event DoggleSpellCheck()

        ''' <summary>Tells this screen the spell-check setting was toggled.</summary>
        Public Sub RaiseDoggleSpellCheck()
            RaiseEvent DoggleSpellCheck()
        End Sub

        Private _pluginHost As IPluginHost
        Protected _defaultView As Boolean
        Private _lastState As FormWindowState = FormWindowState.Normal

        Public Property Key As String
        Public Property PluginName As String
        Public Property IsPopupView As Boolean
        Public Property TabImage As Image
        Public Property TabImageName As String
        ''' <summary>Kind of screen ("Chat", "GChat", "ChatRoom") the host picks the tab's icon by.</summary>
        Public Property ImageKey As String
        Public Property TaskbarNotification As Boolean
        Public Property CreatedDate As Date = Now
        Public Property BodyHeight As Integer

        ''' <summary>
        ''' Text typed but not sent; the host keeps it while the tab is closed.
        ''' </summary>
        Public Overridable ReadOnly Property DraftText As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overridable Sub SetDraftText(text As String)
        End Sub

        ''' <summary>
        ''' Called by the host each time it places the form, before it is shown; raises Initiate.
        ''' The list, file path and user key are the host's context for forms that need them.
        ''' </summary>
        Public Sub Init(pluginHost As IPluginHost, pluginList As List, defaultView As Boolean, filePath As String, userKey As String)
            Try
                _pluginHost = pluginHost
                _defaultView = defaultView
                ' Hosted as a tab of the main window, the form has no title bar of its own.
                pnlTitlebar.Visible = Not defaultView
                RaiseEvent Initiate()
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        ''' <summary>
        ''' True when the title bar of a window at this place would be on a screen.
        ''' </summary>
        Public Function IsValidWindowPosition(left As Integer, top As Integer, width As Integer, height As Integer) As Boolean
            Dim titleBar As New Rectangle(left, top, width, Math.Min(height, 25))
            Return Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(titleBar))
        End Function

        ''' <summary>
        ''' Asks the form's handlers whether the tab may close.
        ''' </summary>
        Public Overridable Function CanCloseTab(showAlert As Boolean) As Boolean
            Dim args As New ValidateEventArgs() With {.ShowAlert = showAlert}
            RaiseEvent CloseTabValidator(args)
            Return args.IsValid
        End Function

        Public Sub CloseTab()
            Try
                If _pluginHost IsNot Nothing AndAlso Not TopLevel Then
                    _pluginHost.CloseTab(Key)
                Else
                    Close()
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Private Sub Details_Activated(sender As Object, e As EventArgs) Handles Me.Activated
            RaiseEvent OnFormActivated()
        End Sub

        Private Sub Details_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
            RaiseEvent OnFormDeactivated()
        End Sub

        Private Sub Details_Resize(sender As Object, e As EventArgs) Handles Me.Resize
            ' Coming back from minimized counts as a return to the normal state.
            If _lastState = FormWindowState.Minimized AndAlso WindowState = FormWindowState.Normal Then RaiseEvent NormalState()
            _lastState = WindowState
        End Sub

        Public Sub RaiseAfterShown()
            RaiseEvent AfterShown()
        End Sub

        Public Sub RaiseActivePluginForm(key As String)
            RaiseEvent ActivePluginForm(key)
        End Sub

        Public Sub RaiseDeactivePluginForm(key As String)
            RaiseEvent DeactivePluginForm(key)
        End Sub

        Public Sub RaiseEnablePanelForDragDrop(enable As Boolean)
            RaiseEvent EnablePanelForDragDrop(enable)
        End Sub

    End Class
End Namespace
