' Shows one plugin's controls and lets the user enable it, disable it, open its configuration
' dialog or open its web link. The caller sets the three public fields before the control loads.
' PluginID ties everything together: enabling registers the plugin through gLS and keeps the
' returned ID, and disabling deletes by that ID and resets it to zero. ArrangeWidth reads PluginID
' to choose which button panels appear.
Imports OM.Plugin
Imports OM.PluginService

Public Class PluginBox
    Public PluginPathInfo As PluginPathInfo
    Public PluginInfo As IPluginInformation
    ''' <summary>
    ''' Values above zero mean the plugin is registered; zero or less means it is not.
    ''' </summary>
    Public PluginID As Long
    Private Sub btnConfiguration_Click(sender As Object, e As EventArgs) Handles btnConfiguration.Click
        Try
            If PluginPathInfo IsNot Nothing Then
                ' The form is built from the assembly path and class name. If the result is not a
                ' Configuration form, TryCast gives Nothing and the click does nothing.
                Dim pluginInstance As Configuration = TryCast(OM.PluginService.PluginServices.CreateInstance(PluginPathInfo.AssemblyPath, PluginPathInfo.ConfigurationClassName), Configuration)
                If pluginInstance Is Nothing Then Exit Sub

                pluginInstance.StartPosition = FormStartPosition.CenterParent
                pluginInstance.ShowInTaskbar = False
                pluginInstance.ShowDialog()
                ' ShowDialog does not dispose the form, so it is released here after the modal
                ' dialog closes.
                pluginInstance.Dispose()

            End If
        Catch ex As Exception
            AppendFile("btnConfiguration_Click", ex)
        End Try
    End Sub
    Private Sub btnEnable_Click(sender As Object, e As EventArgs) Handles btnEnable.Click
        ' The button is disabled and the wait cursor shown while gLS works; both are restored
        ' after the Try, even on failure.
        btnEnable.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            If PluginInfo IsNot Nothing Then
                Dim plugin As New OM.OMLSDB.DTO.Plugins With
                    {
                        .Title = PluginInfo.Title,
                        .PhysicalPath = PluginPathInfo.AssemblyPath
                    }

                gLS.AddPlugin(plugin)

                ' The ID is read back from the DTO after AddPlugin, so the registration sets it.
                PluginID = plugin.PluginID

                ArrangeWidth()

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            AppendFile("btnEnable_Click", ex)
        End Try
        btnEnable.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub btnDisable_Click(sender As Object, e As EventArgs) Handles btnDisable.Click
        btnDisable.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Try
            If PluginInfo IsNot Nothing Then
                gLS.DeletePlugin(CInt(PluginID))
                ' Zero makes ArrangeWidth switch back to the enable panel.
                PluginID = 0
                ArrangeWidth()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            AppendFile("btnDisable_Click", ex)
        End Try
        btnDisable.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub ArrangeWidth()
        If PluginID > 0 Then
            pnlEnable.Visible = False
            pnlDisable.Visible = True
            pnlConfiguration.Visible = True
            ' If each panel is 80 wide, this sets 80 + 80 + 20 = 180.
            pnlButtons.Width = pnlDisable.Width + pnlConfiguration.Width + 20
        Else
            pnlEnable.Visible = True
            pnlDisable.Visible = False
            pnlConfiguration.Visible = False
            pnlButtons.Width = pnlEnable.Width + 20
        End If
    End Sub
    Private Sub PluginBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ArrangeWidth()
    End Sub

    Private Sub lnkURL_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkURL.LinkClicked
        Try
            If PluginInfo IsNot Nothing Then
                Process.Start(Me.PluginInfo.URL)
            End If
        Catch ex As Exception
            AppendFile("lnkURL_LinkClicked", ex)
        End Try
    End Sub

End Class
