Imports System.Globalization
Imports Newtonsoft.Json
Imports OM.Packet.protocol

Public Class WorkflowModule
    Implements Plugin.IModule

    Public Sub Init(pluginHost As Plugin.IPluginHost, pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements Plugin.IModule.Init
        Try
            ModCommon.PLUGIN_HOST = pluginHost
            ModCommon.PLUGIN_ID = pluginID
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub Init(appDataPath As String, omDBPath As String, omLogDBPath As String, emojipath As String, savechatlog As Boolean, savelogclient As Boolean, tempAppdataPath As String, isEnableLogAndFileStorage As Boolean) Implements Plugin.IModule.Init
        Try
            Plugin.TaskActions.OpenDBConnection(appDataPath, OTDB)
            APP_TEMP_PATH = IO.Path.Combine(appDataPath, "Temp")
            ' The flag is reset before the test, so running Init again under another culture
            ' cannot leave an earlier True in place.
            IS_PERSIAN_CALENDAR = False
            ' The name must match exactly: "fa-IR" sets True, while a neutral "fa" culture leaves
            ' it False.
            If CultureInfo.CurrentCulture.Name = "fa-IR" Then IS_PERSIAN_CALENDAR = True
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub Enabled(appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements Plugin.IModule.Enabled

    End Sub

    Public Sub Disabled() Implements Plugin.IModule.Disabled

    End Sub

    Public Sub OnReceived(e As Packet.protocol.Element) Implements Plugin.IModule.OnReceived
        Try
            ' This is an exact type comparison, so a subclass of Message fails it, which TypeOf
            ' would not do.
            If e.GetType() Is GetType(Packet.protocol.client.Message) Then
                ' The type check above ensures that TryCast returns a Message and not Nothing.
                WorkflowActions.ProcessMessage(TryCast(e, Packet.protocol.client.Message))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SignIn() Implements Plugin.IModule.SignIn

    End Sub

    Public Sub SignOff() Implements Plugin.IModule.SignOff
        Try
            ' Only the database Init overload assigns OTDB here, so it stays Nothing until that
            ' overload runs again.
            OTDB = Nothing
            ClearAll()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub Disconnect() Implements Plugin.IModule.Disconnect

    End Sub

    Public Sub Close() Implements Plugin.IModule.Close

    End Sub

    Public Sub DelayExecute() Implements Plugin.IModule.DelayExecute

    End Sub

    Public Sub LongDelayExecute() Implements Plugin.IModule.LongDelayExecute

    End Sub

    Public Sub MoreDelayExecute() Implements Plugin.IModule.MoreDelayExecute
        Try
            WorkflowActions.ThreadSyncWorkflowWithServer()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Because the body is empty, the function returns Nothing to the host.
    ''' </summary>
    Public Function GetNotificationCount(key As String, arg As String, ByRef css As String) As Object Implements Plugin.IModule.GetNotificationCount

    End Function

    Public Function GetTabInfo(key As String, Optional includeUsers As Boolean = False) As Plugin.PluginTabInfo Implements Plugin.IModule.GetTabInfo

    End Function

    Public Function GetOtherInfo() As Plugin.PluginOtherInfo Implements Plugin.IModule.GetOtherInfo

    End Function

    Private Sub ClearAll()
        Try
            ' This has its own Try, so a Dispose failure is logged here and never reaches
            ' SignOff's handler.
            ToDoTask.Dispose()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
