''' <summary>What the main window tells the plug-ins.</summary>
Partial Class PluginServices

    ''' <summary>The client became the active application (plug-in windows listen).</summary>
    Public Shared Event OnApplicationActivated()
    Public Shared Event OnApplicationDeactivated()

    Public Shared Sub RaiseEvent_OnApplicationActivated()
        RaiseEvent OnApplicationActivated()
    End Sub

    Public Shared Sub RaiseEvent_OnApplicationDeactivated()
        RaiseEvent OnApplicationDeactivated()
    End Sub

    ''' <summary>True when the window is one of the open plug-in windows (web plug-ins, detail forms).</summary>
    Public Shared Function IsActivePluginWindow(hwnd As IntPtr) As Boolean
        Try
            For Each f In PluginForms.Values
                Dim form = TryCast(f, Form)
                If form IsNot Nothing AndAlso Not form.IsDisposed AndAlso form.IsHandleCreated AndAlso form.Handle = hwnd Then Return True
            Next
            For Each f In Application.OpenForms
                If TypeOf f Is OM.Plugin.Details AndAlso DirectCast(f, Form).Handle = hwnd Then Return True
            Next
        Catch ex As Exception
            LogData("IsActivePluginWindow", ex)
        End Try
        Return False
    End Function

    ''' <summary>A plug-in's chat tab (key) has a new message: the tab is alerted like a chat's.</summary>
    Public Shared Sub AlertNewMessage(key As String)
        Try
            If ICHAT_TABS Is Nothing Then Exit Sub
            Dim cForm = ICHAT_TABS.GetChatForm(key)
            If cForm Is Nothing Then Exit Sub
            ICHAT_TABS.AlertNewMessage(cForm, ICHAT_TABS.GetExtendsArg(key), Nothing, key)
        Catch ex As Exception
            LogData("PluginServices-AlertNewMessage", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A plug-in asked to be called back on the window's thread (IPluginHost.PluginBeignInvoke with
    ''' its plug-in ID): its module's DelayExecute runs there.
    ''' </summary>
    Public Shared Sub PluginBeignInvoke(invokeKey As String)
        Try
            For Each m In PLUGIN_MODULES
                If GetPluginID(m.GetType().Assembly.GetName().Name) = invokeKey Then m.DelayExecute()
            Next
        Catch ex As Exception
            LogData("PluginServices-PluginBeignInvoke", ex)
        End Try
    End Sub

End Class
