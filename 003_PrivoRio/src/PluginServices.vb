' Finds plug-in assemblies in the plug-in folder by reflection and records, for each one, its path
' and which of its public concrete types derive directly from List or Details or implement
' IModule; these PluginInfo records are later used to create instances and bind methods. Two
' shared registries hold state: a name-keyed table of open output plug-in forms and a list of
' names marked stand-alone, and OpenWallStandAlonePlugin writes to both. Messages and tab or
' other-info requests go to modules already in PLUGIN_MODULES, and most are gated on whether
' ServerPluginServices reports the matching server plug-in. Group-chat keys are classified by
' prefix after the signed-in user's server prefix is stripped.
Imports System.IO
Imports System.Reflection
Imports OM.Common
Imports OM.Packet
Imports OM.Plugin

NotInheritable Class PluginServices
    ''' <summary>
    ''' The peer-server assembly is in the exception list, so the scan skips it; FindPlugins then
    ''' adds it by hand with a fixed server class name.
    ''' </summary>
    Private Shared _peerServerDLL As String = "OM.PeerServer.dll"

    ''' <summary>
    ''' File names that FindPlugins never examines, matched case-insensitively against the file name
    ''' only, not the full path.
    ''' </summary>
    Private Shared _exceptionList() As String = New String() {"System.Data.SQLite.dll", "System.Data.SQLite.Linq.dll", _
                                                            "OM.Packet.dll", "EntityFramework.dll", "HtmlEditor.dll", _
                                                            "OM.Client.dll", "OM.Common.dll", "OM.File.dll", _
                                                            "OM.OMDB.dll", "OM.Plugin.dll", "OM.Tab.dll", _
                                                            "OM.User.dll", "OM.RD.dll", "TeamTalk4Pro.dll", _
                                                            "TeamTalk4Pro.NET.dll", "Newtonsoft.Json.dll", "NHunspell.dll", _
                                                            "NHunspellExtender.dll", _peerServerDLL, "System.Data.SQLite.EF6.dll", _
                                                            "System.Net.Http.dll", "TeamTalk5Pro.NET.dll", "TeamTalk5Pro.dll", _
                                                            "OM.FileReader.dll", "OM.SharedFiles.dll", _
                                                            "Microsoft.mshtml.dll"}

    ''' <summary>
    ''' Names marked stand-alone, without duplicates because AddStandAlonePlugin checks first;
    ''' OpenStandAlonePlugins empties it before reopening.
    ''' </summary>
    Private Shared _standAlonePlugins As New List(Of String)
    ''' <summary>The server web plug-ins (OutputPlugin) that are open, by name.</summary>
    Private Shared PluginForms As New Hashtable

    ''' <summary>
    ''' Encrypts the plug-in name with a fixed key through Func.Encrypt; SendMessageToPlugin stamps
    ''' the result on outgoing messages as "pluginid".
    ''' </summary>
    Public Shared Function GetPluginID(ByVal pluginName As String) As String
        Return OM.Common.Func.Encrypt(pluginName, "PLUGIN_ID_KEY_PLACEHOLDER")
    End Function

    'Plugin
    Public Shared Function FindPlugins() As List(Of PluginInfo)
        Dim folder As String
        Dim plugin As PluginInfo
        Dim plugins As New List(Of PluginInfo)
        ' PLUGIN_PATH is the folder that CopyDefaultPluginFiles assigns, so that must have run for
        ' this scan to look in the right place.
        Dim pluginDirs As String() = Directory.GetFileSystemEntries(PLUGIN_PATH, "*.dll")
        For i As Integer = 0 To pluginDirs.Length - 1
            ' Each entry has its own Try, so one file that fails to load or reflect is logged and
            ' the scan goes on with the rest.
            Try
                If _exceptionList.Contains(Path.GetFileName(pluginDirs(i)), StringComparer.CurrentCultureIgnoreCase) Then
                    Continue For
                End If
                folder = pluginDirs(i)
                ' ExamineAssembly returns Nothing when no type qualifies, so such assemblies leave
                ' no entry.
                plugin = ExamineAssembly(Assembly.UnsafeLoadFrom(folder))
                If plugin IsNot Nothing Then
                    plugins.Add(plugin)
                End If
            Catch ex As Exception
                LogData("FindPlugins", ex)
            End Try
        Next
        ' The peer server gets an entry only when its file exists, and only AssemblyPath and
        ' IServerClassName are set on it.
        Dim peerServerPath As String = Path.Combine(PLUGIN_PATH, _peerServerDLL)
        If File.Exists(peerServerPath) Then
            plugin = New PluginInfo
            plugin.AssemblyPath = peerServerPath
            plugin.IServerClassName = "OM.PeerServer.PeerListener"
            plugins.Add(plugin)
        End If
        Return plugins
    End Function
    ''' <summary>
    ''' Built once when the class is first used; ExamineAssembly uses it to choose among several
    ''' Details types.
    ''' </summary>
    Private Shared ReadOnly _knownDetailClassNames As HashSet(Of String) = BuildKnownDetailClassNames()

    ''' <summary>
    ''' Collects the values of the Const string fields on PluginDetailClassNames, skipping empty
    ''' ones; comparison is ordinal, so case must match exactly. Any reflection failure leaves the
    ''' set empty, and then the first Details type seen wins.
    ''' </summary>
    Private Shared Function BuildKnownDetailClassNames() As HashSet(Of String)
        Dim [set] As New HashSet(Of String)(StringComparer.Ordinal)
        Try
            Dim fields As FieldInfo() = GetType(OM.Plugin.PluginDetailClassNames).GetFields(BindingFlags.Public Or BindingFlags.Static)
            For Each field As FieldInfo In fields
                ' IsLiteral keeps only Const fields; Shared ReadOnly strings are not collected.
                If field.IsLiteral AndAlso field.FieldType Is GetType(String) Then
                    Dim value As String = TryCast(field.GetRawConstantValue(), String)
                    If Not String.IsNullOrEmpty(value) Then
                        [set].Add(value)
                    End If
                End If
            Next
        Catch

        End Try
        Return [set]
    End Function

    ''' <summary>
    ''' Builds one PluginInfo per assembly, created by the first type that qualifies. Only the
    ''' direct base type is compared, so a class two levels below List or Details is not recognised.
    ''' For listing and IModule the last matching type wins. For details a known name overrides:
    ''' Details types A (unknown) then B (known) give B; B then A also give B, since A is taken only
    ''' while the field is empty.
    ''' </summary>
    Private Shared Function ExamineAssembly(ByVal oDLL As Assembly) As PluginInfo
        Dim aType As Type
        Dim retVal As PluginInfo = Nothing
        Dim listingType As Type = GetType(OM.Plugin.List)
        Dim detailType As Type = GetType(Details)

        Dim iModuleType As Type = GetType(OM.Plugin.IModule)
        Try
            For Each aType In oDLL.GetTypes()
                If Not aType.IsPublic Then Continue For
                If (aType.Attributes And TypeAttributes.Abstract) <> 0 Then
                    Continue For
                End If
                If aType.BaseType Is Nothing Then Continue For

                If aType.BaseType.Equals(listingType) Then
                    If retVal Is Nothing Then retVal = New PluginInfo()

                    retVal.AssemblyPath = oDLL.Location
                    retVal.ListingClassName = aType.FullName
                ElseIf aType.BaseType.Equals(detailType) Then
                    If retVal Is Nothing Then retVal = New PluginInfo()

                    retVal.AssemblyPath = oDLL.Location
                    If _knownDetailClassNames.Contains(aType.FullName) Then
                        retVal.DetailClassName = aType.FullName
                    ElseIf String.IsNullOrEmpty(retVal.DetailClassName) Then
                        retVal.DetailClassName = aType.FullName
                    End If
                End If

                ' GetInterfaces also returns interfaces inherited from base types; Exit For ends
                ' only this inner loop.
                For Each iType As Type In aType.GetInterfaces()
                    If iType = iModuleType Then
                        If retVal Is Nothing Then retVal = New PluginInfo()

                        retVal.AssemblyPath = oDLL.Location
                        retVal.IModuleClassName = aType.FullName

                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            LogData("ExamineAssembly: " & oDLL.FullName, ex)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Creates an object with the parameterless constructor. The result is Nothing for an empty
    ''' class name, for a type the assembly does not contain, or after any logged exception.
    ''' </summary>
    Public Shared Function CreateInstance(ByVal assemblePath As String, ByVal className As String)
        Try
            Dim newInstance As Object = Nothing
            If Not String.IsNullOrEmpty(className) Then
                Dim asmTest As Assembly = Assembly.UnsafeLoadFrom(assemblePath)
                If asmTest IsNot Nothing Then
                    newInstance = asmTest.CreateInstance(className)
                End If
                asmTest = Nothing
            End If

            Return newInstance

        Catch ex As Exception
            LogData("CreateInstance", ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Passes one or two strings to the constructor; an empty arg2 selects the one-argument
    ''' constructor, so an empty second argument can't be passed. A class name not found gives
    ''' Nothing for ty, the call throws, and Nothing is returned after logging.
    ''' </summary>
    Public Shared Function CreateInstance(ByVal assemblePath As String, ByVal className As String, ByVal arg1 As String, Optional ByVal arg2 As String = "")
        Try
            Dim Assem As Assembly = Assembly.UnsafeLoadFrom(assemblePath)
            Dim ty As Type = Assem.GetType(className)
            If (Not String.IsNullOrEmpty(arg2)) Then
                Return Activator.CreateInstance(ty, arg1, arg2)
            Else
                Return Activator.CreateInstance(ty, arg1)
            End If

        Catch ex As Exception
            LogData("CreateInstance2", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Binds the named public method of the module instance to ElementDelegate. Only the first
    ''' method whose name matches exactly is tried; with throwOnBindFailure False a signature that
    ''' doesn't fit yields Nothing, and the result stays Nothing.
    ''' </summary>
    Public Shared Function GetMethod(ByVal iModule As OM.Plugin.IModule, ByVal methodName As String) As MessageGrabber.ElementDelegate
        Dim retMethod As MessageGrabber.ElementDelegate = Nothing
        Try
            Dim methods As MethodInfo() = iModule.GetType().GetMethods()
            For Each method As MethodInfo In methods
                If Not method.Name.Equals(methodName) Then
                    Continue For
                End If
                Dim delegt As [Delegate] = [Delegate].CreateDelegate(GetType(MessageGrabber.ElementDelegate), iModule, method, False)
                If delegt Is Nothing Then
                    Exit For
                End If

                retMethod = DirectCast(delegt, MessageGrabber.ElementDelegate)
                Exit For
            Next
        Catch ex As Exception
            LogData("GetMethod", ex)
            Return Nothing
        End Try
        Return retMethod
    End Function

    ''' <summary>
    ''' Sets the shared PLUGIN_PATH to "Plugins" under rootPath and creates that folder; FindPlugins
    ''' reads the path.
    ''' </summary>
    Public Shared Sub CopyDefaultPluginFiles(ByVal rootPath As String)
        Dim defaultPlugins As String() = New String() {"EntityFramework.dll", "OM.Client.dll", _
        "OM.Common.dll", "OM.File.dll", "OM.OMDB.dll", "OM.Packet.dll", _
        "OM.Plugin.dll", "OM.User.dll", "System.Data.SQLite.dll"}

        PLUGIN_PATH = Path.Combine(rootPath, "Plugins")
        CreateDir(PLUGIN_PATH)
    End Sub

#Region " StandAlonePlugins "
    ''' <summary>
    ''' Clearing first means names marked in an earlier run don't stay marked; the wall then opens
    ''' hidden only when IsWallStandAlone agrees.
    ''' </summary>
    Public Shared Sub OpenStandAlonePlugins()
        Try
            ClearStandAlonePlugins()
            If IsWallStandAlone() Then
                OpenWallStandAlonePlugin("OutputWall", True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only when user settings exist, OutputWallStandAlone reads true through CBoolean and the
    ''' server reports "Output Wall"; every other path, exceptions included, falls through to False.
    ''' </summary>
    Public Shared Function IsWallStandAlone() As Boolean
        Try
            Dim sPlugins As StandAloneOutputPlugins = UserSettings.GetStandAloneOutputPlugins()
            If sPlugins Is Nothing Then Exit Function
            Dim sPlugin As ServerPluginDetails = ServerPluginServices.GetServerPlugin("Output Wall")
            If Not CBoolean(sPlugins.OutputWallStandAlone) OrElse sPlugin Is Nothing Then Exit Function
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub OpenWallStandAlonePlugin(ByVal plugin As String, Optional ByVal needHidden As Boolean = True)
        Try
            ' If a window is already registered under this name, it is only recorded as stand-alone
            ' again, so repeated calls never open a second wall window.
            Dim fPlugin As OfficeWallApi = GetPlugin(plugin)
            If fPlugin Is Nothing Then
                ' The form is registered before the wall loads, so if LoadWall or
                ' StandAloneOpenAndHidden throws, the failure is logged and the entry stays in the
                ' table.
                fPlugin = New OfficeWallApi
                AddStandAlonePlugin(plugin)
                AddPlugin(plugin, fPlugin)
                fPlugin.LoadWall(True, "new_window=1")
                fPlugin.StandAloneOpenAndHidden(needHidden)
            Else
                AddStandAlonePlugin(plugin)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The first loaded module whose type is one of three names only gates delivery: the module
    ''' itself is not called. The name is mapped to an ID, stamped as "pluginid", and the message
    ''' goes through MessageGrabber.OnElement once. For example, "Announcement" gets the ID of
    ''' "OM.Mail". Any unlisted name gets the Task ID, but only when the server reports "Output
    ''' Task".
    ''' </summary>
    Public Shared Sub SendMessageToPlugin(pluginName As String, msg As OM.Packet.protocol.client.Message)
        For Each m As OM.Plugin.IModule In PLUGIN_MODULES
            Try
                Dim t As String = m.GetType().ToString()
                If t = "OM.Task.TaskModule" OrElse t = "OM.Reminders.ReminderModule" OrElse t = "BELREDOR.Report.ReportModule" Then
                    Dim pID As String
                    Select Case pluginName
                        Case "Meeting"
                            pID = GetPluginID("OM.Reminders")
                        Case "Drive"
                            pID = GetPluginID("OM.Drive")
                        Case "LeaveAdmin"
                            pID = GetPluginID("OM.Leave.Admin")
                        Case "Notes"
                            pID = GetPluginID("OM.Notes")
                        Case "Report"
                            pID = GetPluginID("OM.Report")
                        Case "Obo"
                            pID = GetPluginID("OM.Obo")
                        Case "Workflow"
                            pID = GetPluginID("OM.Workflow")
                        Case "OutputDesk"
                            pID = GetPluginID("OM.Desk")
                        Case "Mail", "Announcement"
                            pID = GetPluginID("OM.Mail")
                        Case Else
                            Dim sPlugin = ServerPluginServices.GetServerPlugin("Output Task")
                            If sPlugin Is Nothing Then
                                ' Moves on to the next module; each matching module takes the same
                                ' path, so without "Output Task" the message is never sent.
                                Continue For
                            End If
                            pID = GetPluginID("OM.Task")

                    End Select

                    msg.SetAttribute("pluginid", pID)
                    MessageGrabber.OnElement(msg)
                    Return
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Maps the short name to a module type name and a server plug-in name, then asks the first
    ''' loaded module of that exact type for its tab info. "Meeting" sets alwaysEnabled, so it skips
    ''' the server check. An unlisted name leaves pName Nothing, which matches no type name, so the
    ''' result is Nothing.
    ''' </summary>
    Public Shared Function GetPluginTabInfo(ByVal pluginName As String, ByVal key As String, _
                                            Optional ByVal includeUsers As Boolean = False) _
                                            As PluginTabInfo
        Dim pName As String
        Dim sPluginName As String
        Dim alwaysEnabled As Boolean
        Select Case pluginName
            Case "Task"
                pName = "OM.Task.TaskModule"
                sPluginName = "Output Task"
            Case "Meeting"
                pName = "OM.Reminders.ReminderModule"
                alwaysEnabled = True
            Case "OutputDesk"
                pName = "OM.Desk.DeskModule"
                sPluginName = "Output Desk"
            Case "Drive"
                pName = "OM.Drive.DriveFilesModule"
                sPluginName = "Output Drive"
            Case "Mail"
                pName = "OM.Mail.MailModule"
                sPluginName = "Output Mail"
            Case "OutputTime"
                pName = "OM.OutputTime.OutputTimeModule"
                sPluginName = "Output Time"
            Case "Obo"
                pName = "BELREDOR.Obo.OboModule"
                sPluginName = "Obo"
        End Select

        For Each m As OM.Plugin.IModule In PLUGIN_MODULES
            Try
                If m.GetType().ToString() = pName Then
                    ' A module that is loaded but not enabled on the server gives Nothing without
                    ' trying later modules.
                    If Not alwaysEnabled AndAlso ServerPluginServices.GetServerPlugin(sPluginName) Is Nothing Then
                        Return Nothing
                    End If
                    Return m.GetTabInfo(key, includeUsers)
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only "Task" is mapped; any other name matches no module and gives Nothing.
    ''' </summary>
    Public Shared Function GetPluginOtherInfo(ByVal pluginName As String) As PluginOtherInfo
        Dim pName As String
        Dim sPluginName As String
        Select Case pluginName
            Case "Task"
                pName = "OM.Task.TaskModule"
                sPluginName = "Output Task"
        End Select

        For Each m As OM.Plugin.IModule In PLUGIN_MODULES
            Try
                If m.GetType().ToString() = pName Then
                    If ServerPluginServices.GetServerPlugin(sPluginName) Is Nothing Then
                        Return Nothing
                    End If
                    Return m.GetOtherInfo()
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes every occurrence of the signed-in JID's server followed by "_". For example, server
    ''' "srv" turns "srv_OT12" into "OT12". Nothing or empty gives an empty string, no JID leaves
    ''' the key unchanged, and an exception returns Nothing.
    ''' </summary>
    Private Shared Function ReplaceGroupChatKey(ByVal gKey As String) As String
        Try
            If String.IsNullOrEmpty(gKey) Then
                Return String.Empty
            End If

            If ExClient.Client().MyJid IsNot Nothing Then
                Return gKey.Replace(String.Format("{0}_", ExClient.Client().MyJid.Server), "")
            Else
                Return gKey
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#Region " Plugin Forms "
    Public Shared Function CheckPluginExists(ByVal name As String) As Boolean
        Try
            ' A Nothing name makes Hashtable.Contains throw, which is caught, so the result is
            ' False.
            Return PluginForms.Contains(name)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>A new office wall form (the server's Output Wall plug-in).</summary>
    Public Shared Function CreateWallPlugin() As OutputPlugin
        Return New OfficeWallApi()
    End Function

    Public Shared Function GetPlugin(ByVal name As String) As OutputPlugin
        Try
            ' A missing key gives Nothing from the Hashtable; a stored value that isn't an
            ' OutputPlugin makes DirectCast throw, which is swallowed, so the result is also
            ' Nothing.
            Return DirectCast(PluginForms.Item(name), OutputPlugin)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Sub AddPlugin(ByVal name As String, ByVal fPlugin As OutputPlugin)
        Try
            ' Only the table entry is replaced; the form stored earlier under this name is not
            ' closed here, so use ClosePlugin for that.
            If CheckPluginExists(name) Then
                PluginForms.Remove(name)
            End If

            PluginForms.Add(name, fPlugin)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemovePlugin(ByVal name As String)
        Try
            PluginForms.Remove(name)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub ClosePlugin(ByVal name As String)
        Try
            Dim fPlugin As OutputPlugin = DirectCast(PluginForms.Item(name), OutputPlugin)
            If fPlugin Is Nothing Then Exit Sub

            fPlugin.ToggleSystemTrayIcon(False)
            ' Removing before Close means the entry is gone even if Close or Dispose then throws,
            ' since the error is swallowed.
            PluginForms.Remove(name)
            fPlugin.Close()
            fPlugin.Dispose()
            fPlugin = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub ClearPlugins()
        Try
            ' Always closes the first remaining key and relies on ClosePlugin removing it,
            ' repeating until the table is empty.
            While PluginForms.Keys.Count > 0
                ClosePlugin(PluginForms.Keys(0))
            End While
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " Stand Alone Plugins "
    Public Shared Sub AddStandAlonePlugin(ByVal plugin As String)
        Try
            If Not CheckExistsStandAlonePlugin(plugin) Then
                _standAlonePlugins.Add(plugin)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub RemoveStandAlonePlugin(ByVal plugin As String)
        Try
            _standAlonePlugins.Remove(plugin)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function CheckExistsStandAlonePlugin(ByVal plugin As String) As Boolean
        Try
            ' Exact, case-sensitive match on the name; returns False if the call fails.
            Return _standAlonePlugins.Contains(plugin)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Sub ClearStandAlonePlugins()
        Try
            _standAlonePlugins.Clear()
        Catch ex As Exception
        End Try
    End Sub
#End Region

    Public Shared Function IsTaskPluginEnabled() As Boolean
        Try
            ' Each of these checks is true when the server reports the named plug-in; a logged
            ' exception falls through to False.
            Return ServerPluginServices.GetServerPlugin("Output Task") IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsVideoConferencePluginEnabled() As Boolean
        Try
            Return ServerPluginServices.GetServerPlugin("Video Conference Integration") IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsDrivePluginEnabled() As Boolean
        Try
            Return ServerPluginServices.GetServerPlugin("Output Drive") IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsMailPluginEnabled() As Boolean
        Try
            Return ServerPluginServices.GetServerPlugin("Output Mail") IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsOboPluginEnabled() As Boolean
        Try
            Dim sPlugin = ServerPluginServices.GetServerPlugin("Obo")
            ' Obo also needs IsVisible on the server plug-in, not just its presence.
            Return (sPlugin IsNot Nothing AndAlso sPlugin.IsVisible)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' After stripping the server prefix, "OT" or "OUT" means Task, "MT" means Meeting and "LE"
    ''' means Reminder; for example, "srv_MT5" becomes "MT5", which is "Meeting". Any other prefix,
    ''' or a Nothing or empty key, returns Nothing.
    ''' </summary>
    Public Shared Function GetPluginNameFromKey(ByVal key As String) As String
        Try
            key = ReplaceGroupChatKey(key)
            Dim pluginName As String
            If key.StartsWith("OT") OrElse key.StartsWith("OUT") Then
                pluginName = "Task"
            ElseIf key.StartsWith("MT") Then
                pluginName = "Meeting"
            ElseIf key.StartsWith("LE") Then
                pluginName = "Reminder"
            End If

            Return pluginName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsPluginGroupChat(ByVal key As String) As Boolean
        Try
            key = ReplaceGroupChatKey(key)
            ' Uses the same four prefixes as GetPluginNameFromKey, so the two stay in step when a
            ' prefix is added.
            Return key.StartsWith("OT") OrElse key.StartsWith("OUT") OrElse _
                key.StartsWith("MT") OrElse key.StartsWith("LE")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsMeetingGroupChat(ByVal key As String) As Boolean
        Try
            key = ReplaceGroupChatKey(key)
            Return key.StartsWith("MT")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class

''' <summary>
''' Filled by ExamineAssembly or by the peer-server entry in FindPlugins; roles not found stay
''' Nothing, and CreateInstance returns Nothing for an empty class name.
''' </summary>
Public Class PluginInfo
    Public Property AssemblyPath As String
    Public Property ListingClassName As String
    Public Property DetailClassName As String
    Public Property IModuleClassName As String
    Public Property IServerClassName As String
End Class
