' Acts as the report plugin's entry point for the host. The host's Init stores the host object,
' the plugin ID and a calendar text translator in shared ModCommon members, and the path-based
' Init derives a Temp folder under the app data path. Incoming packets arrive through OnReceived,
' which passes only client.Message elements to ProcessMessage; there the cmd, mode and flag
' attributes select one Actions or EventHandlers call. SignOff closes the report main form if
' ModCommon holds one. Most other IModule members are empty, and each non-empty handler logs
' exceptions instead of letting them reach the host.
Imports OM.Plugin
Imports OM.Packet.protocol
Imports OM.Common
Public Class ReportModule
    Implements IModule
    Public Sub Close() Implements Plugin.IModule.Close
    End Sub
    Public Sub DelayExecute() Implements Plugin.IModule.DelayExecute
    End Sub
    Public Sub Disabled() Implements Plugin.IModule.Disabled
    End Sub
    Public Sub Enabled(ByVal appDataPath As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements Plugin.IModule.Enabled
    End Sub
    Public Sub Init(ByVal pluginHost As IPluginHost, ByVal pluginID As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements Plugin.IModule.Init
        ' Kept in shared ModCommon fields rather than on this instance, so they are reachable
        ' without a reference to the module.
        ModCommon.PLUGIN_HOST = pluginHost
        ModCommon.PLUGIN_ID = pluginID
        ' Registers a delegate so the themed calendar drop-down passes its display text through
        ' ChangeLanguageForText.
        OM.Common.ThemedCalendarDropDown.TextTranslator = AddressOf ModCommon.ChangeLanguageForText
    End Sub
    Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, ByVal tempAppdataPath As String, ByVal isEnableLogAndFileStorage As Boolean) Implements Plugin.IModule.Init
        Try
            ' Only the Temp subfolder is derived here; for example an appDataPath of C:\Data gives
            ' C:\Data\Temp. Path.Combine throws on a null or invalid path, and the catch logs
            ' that.
            ModCommon.TEMP_APPDATA_PATH = System.IO.Path.Combine(appDataPath, "Temp")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub LongDelayExecute() Implements Plugin.IModule.LongDelayExecute
    End Sub
    Public Sub MoreDelayExecute() Implements Plugin.IModule.MoreDelayExecute
    End Sub
    Public Sub OnReceived(ByVal e As Packet.protocol.Element) Implements Plugin.IModule.OnReceived
        Try
            ' This is an exact type comparison, so a subclass of client.Message would not match
            ' and would be ignored.
            If e.GetType() Is GetType(client.Message) Then
                ProcessMessage(TryCast(e, client.Message))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ProcessMessage(ByVal msg As client.Message)
        ' With no cmd attribute the variable keeps the enum's zero value. A non-numeric cmd makes
        ' CInt throw, and the catch below logs it.
        Dim cmd As Commands.CAD = Nothing
        Try
            If msg.HasAttribute("cmd") Then
                cmd = CType(CInt(msg.GetAttribute("cmd")), Commands.CAD)
            End If
            ' A REPORT command is routed by mode alone, and an unrecognised mode does nothing. The
            ' flag checks below are tried only when cmd is not REPORT and in this order, so a
            ' message carrying several flags runs only the first one found.
            If cmd = Commands.CAD.REPORT Then
                Select Case msg.GetAttribute("mode")
                    Case "GROUPS_ROOMS" : Actions.ResponseGroupsAndRooms(msg)
                    ' The four summary modes share one handler, which receives the mode string to
                    ' tell them apart.
                    Case "CHATSUMMARY", "ROOMUSERSCHATSUMMARY", "USERWISECHATSUMMARY", "USERDATECHATSUMMARY" : Actions.ResponseChatLogSummary(msg.GetAttribute("mode"), msg)
                    Case "DAILYREPORT" : Actions.ResponseDailyReport(msg.GetAttribute("mode"), msg)
                End Select
            ElseIf msg.HasAttribute("openseparatewindow") Then
                Actions.OpenReportForm()
            ElseIf msg.HasAttribute("downloadlog") Then
                Actions.ProcessDownloadLogs(msg)
            ElseIf msg.HasAttribute("filteruser") Then
                EventHandlers.RaiseReceivedFilterUser(msg)
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub SignIn() Implements Plugin.IModule.SignIn
    End Sub
    Public Sub SignOff() Implements Plugin.IModule.SignOff
        Try
            ' The form reference can be Nothing if no report form is currently held.
            If ModCommon.REPORT_MAIN_FORM IsNot Nothing Then
                ModCommon.REPORT_MAIN_FORM.CloseMe()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub Disconnect() Implements Plugin.IModule.Disconnect
    End Sub
    Public Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements Plugin.IModule.GetNotificationCount
    End Function
    Public Function GetOtherInfo() As Plugin.PluginOtherInfo Implements Plugin.IModule.GetOtherInfo
    End Function
    Public Function GetTabInfo(ByVal key As String, Optional ByVal includeUsers As Boolean = False) As Plugin.PluginTabInfo Implements Plugin.IModule.GetTabInfo
    End Function

End Class
