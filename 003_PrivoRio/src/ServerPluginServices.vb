Imports System.IO
Imports System.Xml.Serialization
Imports OM.Packet.protocol.client

''' <summary>
''' The server's web plug-ins of the user (Output Wall, Desk, Task, Time, Drive, Mail, Obo): the list
''' the server sends (XML, root OUM), kept in the settings (ServerPlugins) and shown as icons in the
''' main window's tools panel, and the token the server hands out for the Wall.
''' </summary>
Public Module ServerPluginServices

    ''' <summary>The plug-in id the request and the server's answer carry (MessageGrabber).</summary>
    Private Const PLUGIN_ID As String = "ServerPlugins"

    Public Event OnServerPluginTopNotify(pluginName As String, count As Short)
    Public Event OnServerPluginMessageNotification(message As String, key As String, pluginName As String)

    Private ReadOnly _lock As New Object
    Private _serverPlugins As New List(Of ServerPluginDetails)
    Private _wallToken As String = String.Empty

    ''' <summary>Server plug-in name to the name the client shows it under (its icon).</summary>
    Private ReadOnly _localNames As New Dictionary(Of String, String) From {
        {OUMServerPlugins.OUTPUT_WALL, "OutputWall"}, {OUMServerPlugins.OUTPUT_DESK, "OutputDesk"},
        {OUMServerPlugins.OUTPUT_TASK, "Task"}, {OUMServerPlugins.OUTPUT_TIME, "OutputTime"},
        {OUMServerPlugins.OUTPUT_DRIVE, "Drive"}, {OUMServerPlugins.OUTPUT_MAIL, "Mail"},
        {OUMServerPlugins.OUTPUT_OBO, "Obo"}}

    ''' <summary>The local plug-ins' listing classes to their names (as frmMain adds their icons).</summary>
    Private ReadOnly _listNames As New Dictionary(Of String, String) From {
        {"OM.Desk.Main", "OutputDesk"}, {"OM.Task.TaskList", "Task"}, {"OM.OutputTime.Main", "OutputTime"},
        {"OM.Drive.DriveFilesList", "Drive"}, {"OM.Mail.frmMail", "Mail"}, {"BELREDOR.Obo.TempList", "Obo"}}

    ''' <summary>The plug-in of this server name ("Output Wall"); Nothing when the server gave the user none.</summary>
    Public Function GetServerPlugin(name As String) As ServerPluginDetails
        SyncLock _lock
            Return _serverPlugins.FirstOrDefault(Function(p) p.Name = name)
        End SyncLock
    End Function

    Public Function GetServerPluginByLocalPluginName(localName As String) As ServerPluginDetails
        SyncLock _lock
            Return _serverPlugins.FirstOrDefault(Function(p) p.LocalName = localName)
        End SyncLock
    End Function

    Public Function GetPluginNameFromPluginListName(listClassName As String) As String
        Dim name As String = String.Empty
        If listClassName IsNot Nothing Then _listNames.TryGetValue(listClassName, name)
        Return name
    End Function

    Public Sub RemoveServerPlugin(localName As String)
        SyncLock _lock
            _serverPlugins.RemoveAll(Function(p) p.LocalName = localName)
        End SyncLock
    End Sub

    ''' <summary>Shows the plug-ins of the list last saved (the server's answer of an earlier sign-in).</summary>
    Public Sub LoadPluginsFromDB()
        Try
            ApplyPlugins(UserSettings.GetServerPluginAttributes().ServerPlugins)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Asks the server for the user's plug-ins (all, or those changed since syncTime) and the Wall's token.</summary>
    Public Sub RequestPluginDetails(pluginID As String, syncTime As String)
        Try
            MessageGrabber.Add(PLUGIN_ID, AddressOf OnPluginDetails)
            Dim m As New Message With {.Type = MessageType.headline}
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", CInt(CAD.ServerPlugins))
            m.SetAttribute("pluginid", PLUGIN_ID)
            If Not String.IsNullOrEmpty(pluginID) Then m.SetAttribute("id2", pluginID)
            If Not String.IsNullOrEmpty(syncTime) Then m.SetAttribute("synctime", syncTime)
            ExClient.Client().Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The server's answer: the body is the plug-in list (OUM), "token" the Wall's token and
    ''' "synctime" the time the list stands at.
    ''' </summary>
    Private Sub OnPluginDetails(e As OM.Packet.protocol.Element)
        Try
            If e.HasAttribute("token") Then
                SyncLock _lock
                    _wallToken = e.GetAttribute("token")
                End SyncLock
            End If
            Dim xml As String = e.GetTag("body")
            If Not String.IsNullOrEmpty(xml) Then
                UserSettings.SetServerPluginAttributes(New ServerPluginAttributes With {.ServerPlugins = xml})
                frmMain.BeginInvoke(New MethodInvoker(Sub() ApplyPlugins(xml)))
            End If
            If e.HasAttribute("synctime") Then Modcommon.OMDB.SaveSettingstoDB(UserSettingsType.PluginSyncDate, e.GetAttribute("synctime"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Keeps the list and puts each plug-in's icon in the main window (or takes it away).</summary>
    Private Sub ApplyPlugins(xml As String)
        If String.IsNullOrEmpty(xml) Then Exit Sub
        Dim list As ServerPluginList
        Using reader As New StringReader(xml)
            list = CType(New XmlSerializer(GetType(ServerPluginList)).Deserialize(reader), ServerPluginList)
        End Using
        For Each p In list.Plugins
            If String.IsNullOrEmpty(p.LocalName) AndAlso p.Name IsNot Nothing AndAlso _localNames.ContainsKey(p.Name) Then p.LocalName = _localNames(p.Name)
        Next
        Dim removed As List(Of ServerPluginDetails)
        SyncLock _lock
            removed = _serverPlugins.Where(Function(o) Not list.Plugins.Any(Function(p) p.LocalName = o.LocalName)).ToList()
            _serverPlugins = list.Plugins.OrderBy(Function(p) p.SortOrder).ToList()
        End SyncLock
        For Each p In removed
            frmMain.ToggleServerPluginIcon(p.LocalName, Nothing)
        Next
        For Each p In _serverPlugins.ToList()
            frmMain.ToggleServerPluginIcon(p.LocalName, p)
        Next
    End Sub

    ''' <summary>Tells the local plug-in of this name the server's address for it and its details.</summary>
    Public Sub EnablePlugin(plugins As List(Of PluginInfo), pluginName As String, url As String, moreDetails As String)
        Try
            Dim m = GetModule(plugins, pluginName)
            If m IsNot Nothing Then m.Enabled(FILE_PATH, url, moreDetails)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DisablePlugin(plugins As List(Of PluginInfo), pluginName As String)
        Try
            Dim m = GetModule(plugins, pluginName)
            If m IsNot Nothing Then m.Disabled()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetModule(plugins As List(Of PluginInfo), pluginName As String) As OM.Plugin.IModule
        If plugins Is Nothing Then Return Nothing
        Dim info = plugins.FirstOrDefault(Function(p) GetPluginNameFromPluginListName(p.ListingClassName) = pluginName)
        If info Is Nothing OrElse String.IsNullOrEmpty(info.IModuleClassName) Then Return Nothing
        Return PLUGIN_MODULES.FirstOrDefault(Function(m) m.GetType().FullName = info.IModuleClassName)
    End Function

    ''' <summary>The token the server gave for the Wall; empty until it is here.</summary>
    Public Function GetPluginToken() As String
        SyncLock _lock
            Return _wallToken
        End SyncLock
    End Function

    ''' <summary>Drops a token the Wall turned away and asks the server for a fresh one.</summary>
    Public Sub ClearServerWallToken()
        SyncLock _lock
            _wallToken = String.Empty
        End SyncLock
        RequestPluginDetails("", "")
    End Sub

End Module
