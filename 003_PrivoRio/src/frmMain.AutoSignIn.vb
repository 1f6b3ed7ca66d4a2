' Implements the plugin host callbacks, letting plugins read the AI and Obo switches, build an
' auth message, open the log viewer and push Obo chat changes into the main window's user grid. At
' startup, DirectConnection decides whether to sign in without the login form. It weighs the
' link-server config, registry flags, a stored access token, command-line arguments and the
' current Active Directory identity, then fills the shared _xClient and calls Connect. The AD
' helpers swallow their errors and return Nothing, so a machine with no reachable domain just
' skips the AD path. ReadSettings turns a settings.xml beside the executable into a SettingsOption
' and, unless read-only, applies it and deletes the file. Every method catches its own exceptions,
' so callers get a default such as False or Nothing instead of an exception.
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows
Imports OM.Plugin
Imports VB = Microsoft.VisualBasic
Imports System.Xml
Imports System.Drawing
Imports OM.Client
Imports OM.User
Imports OM.OMDB
Imports OM.RD
Imports OM.File.DuiLib

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "IPluginHost Implementation"
    Public Function IsAIAssistantsAllowed() As Boolean Implements IPluginHost.IsAIAssistantsAllowed
        Try
            Return ALLOW_AI_ASSISTANTS
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function GetCustomAuthMessage() As String Implements IPluginHost.GetCustomAuthMessage
        Try
            ' Builds the message from whatever credentials _xClient holds at the moment, so it
            ' reflects the last values set by DirectConnection or the login form; on an exception
            ' the function returns Nothing.
            Return New SaslHandler().CustomAuthMessage(_xClient.Username, _xClient.Password, _xClient.AccessKey, _xClient.ADName, True, _xClient.DeviceID, _xClient.KerberosSpn)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Both dates default to the same value and, with an empty messageID, are passed unchanged to
    ''' OpenViewLogForm, which decides how an unset range is treated.
    ''' </summary>
    Public Sub OpenViewLog(Optional ByVal startDate As Date = #12/30/1899#, Optional ByVal endDate As Date = #12/30/1899#, Optional ByVal messageID As String = "") Implements IPluginHost.OpenViewLog
        Try
            Actions.OpenViewLogForm(Nothing, "", "", False, False, False, False, startDate, endDate, messageID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetOboStatus(isConnected As Boolean) Implements IPluginHost.SetOboStatus
        Try
            Console.WriteLine($"*** SetOboStatus: {isConnected}")
            ' The flag is stored before the tab lookups, so it is recorded even when no Obo chat
            ' tab is open.
            IS_OBO_CONNECTED = isConnected

            Dim arg = ICHAT_TABS.GetExtendsArg(OM.Plugin.Func.GetPluginGroupChatKey("Obo", ""))
            If arg Is Nothing Then Exit Sub
            Dim chatForm = ICHAT_TABS.GetChatForm(OM.Plugin.Func.GetPluginGroupChatKey("Obo", ""))
            If chatForm Is Nothing Then Exit Sub
            ' BeginInvoke queues the updates onto the form's UI thread and returns at once, so
            ' exceptions inside the lambda are not caught by this Try. The lambda reads
            ' chatForm.IsConnectedToOBO rather than the isConnected argument.
            BeginInvoke(New MethodInvoker(Sub()
                                              arg.UpdateStatus(chatForm.IsConnectedToOBO, True)
                                              chatForm.UpdateOboStatus()
                                              chatForm.ToggleBroadcastMode(arg.BroadcastMode)
                                          End Sub))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Function IsOboEnabled() As Boolean Implements IPluginHost.IsOboEnabled
        Try
            Return PluginServices.IsOboPluginEnabled()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Sub UpdatePlugin(pluginName As String, key As String) Implements IPluginHost.UpdatePlugin
        Try
            Select Case pluginName
                Case "Obo"
                    ' Under the Obo plugin, a key for which IsOboChat is false is handled as an AI
                    ' chat entry in the user list.
                    If Not OM.Plugin.Func.IsOboChat(key) Then
                        frmUsers.RefreshAIChats()
                    End If
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub UpdatePluginItem(pluginName As String, key As String) Implements IPluginHost.UpdatePluginItem
        Try
            Select Case pluginName
                Case "Obo"
                    If OM.Plugin.Func.IsOboChat(key) Then Exit Sub
                    If frmUsers.dgvFilterUsers.Visible Then HideSearch(False, True, False, False)

                    Dim aIChatId As Long
                    ' The key is lowercased before its id is extracted; a non-numeric id makes
                    ' TryParse leave aIChatId at 0, which the next check rejects, so the grid is
                    ' left untouched.
                    Long.TryParse(OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", key.ToLower), aIChatId)

                    If aIChatId > 0 Then
                        ' Nothing means the database has no such chat, and the grid row is then
                        ' left as it is.
                        Dim aiChat = OMDB.GetAIChat(aIChatId)
                        If aiChat IsNot Nothing Then
                            frmUsers.UpdateAiChatInGrid(key, aiChat.AIChatName, aiChat.ServerUrl, aiChat.ProviderName, aiChat.ModelName)
                        End If
                    End If
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DeletePluginItem(pluginName As String, key As String) Implements IPluginHost.DeletePluginItem
        Try
            Select Case pluginName
                Case "Obo"
                    ' Only AI chat keys are removed from the grid; Obo chat keys are ignored here.
                    If Not OM.Plugin.Func.IsOboChat(key) Then
                        If frmUsers.dgvFilterUsers.Visible Then HideSearch(False, True, False, False)
                        frmUsers.DeleteAIChatInGrid(key)
                    End If
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Returns True when it starts an automatic sign-in and False when the login form must be used
    ''' instead, including when any step throws.
    ''' </summary>
    Public Function DirectConnection() As Boolean
        Try
            Dim cfg = ConfigHelper.Read()
            ' With neither a link-server list nor a single link-server address configured, auto
            ' sign-in is never attempted.
            If String.IsNullOrEmpty(cfg.LinkserverIPs) AndAlso String.IsNullOrEmpty(cfg.LinkserverIP) Then Return False
            Dim passwd As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword)
            Dim token As String = IACCESS_TOKEN.GetToken
            Dim winauth As Boolean = RegistryHelper.GetValue("Security", RegistryKeyword.WinAuth, False)
            Dim savePasswd As Boolean = RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False)
            Dim isADUser As Boolean
            Dim hasADAccount As Boolean
            ' Index 0 is skipped; any later argument merely containing "uname" counts, so
            ' "-uname=x" and "username=x" both set isADUser.
            If _args IsNot Nothing AndAlso _args.Length > 1 Then
                For i As Integer = 1 To _args.Length - 1
                    If _args(i).Contains("uname") Then
                        isADUser = True
                    End If
                Next
            End If

            ' AD detection runs only when no access token is stored.
            If String.IsNullOrEmpty(token) Then
                Dim domainName As String = GetADDomainName()
                If Not String.IsNullOrEmpty(domainName) Then
                    Dim userInfo = GetADCurrentUser()
                    Dim userName As String
                    If userInfo IsNot Nothing Then
                        Dim userDomain As String = userInfo.Item1
                        Dim fqdnDomain As String = GetADFQDNFromNetbiosDomain(userDomain)
                        ' Yields "controller^NETBIOS^FQDN"; if the FQDN lookup fails it
                        ' concatenates as empty, leaving "controller^NETBIOS^".
                        domainName &= "^" & userDomain & "^" & fqdnDomain
                        userName = userInfo.Item2
                    Else
                        ' Without a parsed identity, domainName stays as the bare controller name.
                        userName = System.Environment.UserName
                    End If

                    ' AD sign-in is taken only when no user is configured or the configured user
                    ' matches, so a differently named saved user keeps priority. Updating
                    ' cfg.UserName keeps the later assignment from cfg consistent.
                    If String.IsNullOrEmpty(cfg.UserName) OrElse cfg.UserName = userName Then
                        _xClient.ADName = domainName
                        _xClient.Username = userName
                        cfg.UserName = userName
                        hasADAccount = True
                    End If
                End If
            End If

            ' Example: a stored token with "save password" off and no Windows auth, AD match or
            ' uname argument fails every branch and returns False.
            If winauth OrElse hasADAccount OrElse isADUser OrElse (savePasswd AndAlso (Not String.IsNullOrEmpty(passwd) OrElse Not String.IsNullOrEmpty(token))) Then
                LoadForms(FrmType.AutoSignIn, True, False)
                ' For an AD account without a saved password, two-way authentication is required
                ' unless the registry holds an auth code for that user.
                If hasADAccount AndAlso Not savePasswd Then _xClient.NeedTwoWayAuthentication = Not RegistryHelper.GetAuthCodeFromReg(cfg.UserName)
                _xClient.ServerIPs = cfg.LinkserverIPs
                _xClient.ServerIP = cfg.LinkserverIP
                _xClient.ServerPort = cfg.LinkserverPort
                _xClient.Username = cfg.UserName
                _xClient.IsWinAuth = winauth
                ExClient.Client().IsKeepMeSignedIn = savePasswd
                Actions.AssignDeviceInfo()
                If String.IsNullOrEmpty(_xClient.Displayname) Then SetCurrentUserName(_xClient.Username)
                ' Config values are assigned first so that command-line arguments below can
                ' override them.
                _xClient.Password = cfg.Password
                If _args IsNot Nothing AndAlso _args.Length > 1 Then
                    For i As Integer = 1 To _args.Length - 1
                        If _args(i).Contains("uname") Then
                            ' The value is the text after the first "=" up to any second "="; an
                            ' argument with no "=" throws here and the call returns False without
                            ' connecting. An argument containing both words is read as a user name
                            ' only.
                            _xClient.Username = _args(i).Split("="c)(1).Trim
                        ElseIf _args(i).Contains("passw") Then
                            _xClient.Password = _args(i).Split("="c)(1).Trim
                        End If
                    Next
                End If
                ' True is returned once Connect returns, whether or not the server accepts the
                ' credentials.
                _xClient.Connect()
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("DirectConnection", ex)
        End Try
    End Function

    Private Function GetADDomain() As Domain
        Try
            ' When the user's domain name equals the machine name the account is local, so no
            ' domain lookup is made.
            If Not Environment.UserDomainName.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                Return Domain.GetCurrentDomain()
            End If
        Catch
        End Try
        Return Nothing
    End Function

    Private Function GetADDomainName() As String
        Try
            If Not Environment.UserDomainName.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                ' Uses the computer's domain, not the user's, and returns the name of a domain
                ' controller rather than the domain; if none is found the exception is swallowed
                ' and Nothing is returned.
                Dim xDomain = Domain.GetComputerDomain()
                Dim controller = DomainController.FindOne(
                                    New DirectoryServices.ActiveDirectory.DirectoryContext(DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, xDomain.Name))
                If controller IsNot Nothing Then
                    Return controller.Name
                End If
            End If
        Catch
        End Try
        Return Nothing
    End Function

    Private Function GetADFQDNFromNetbiosDomain(netbiosDomain As String) As String
        Try
            ' Domain.GetDomain resolves a NetBIOS name such as the one from GetADCurrentUser to
            ' the domain's DNS name.
            Dim context = New DirectoryServices.ActiveDirectory.DirectoryContext(DirectoryServices.ActiveDirectory.DirectoryContextType.Domain, netbiosDomain)
            Dim adDomain = Domain.GetDomain(context)
            Return adDomain.Name
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retrieves the current logged-in user's domain and username.
    ''' </summary>
    ''' <returns>A Tuple containing the domain and username, or Nothing in case of error.</returns>
    Private Function GetADCurrentUser() As Tuple(Of String, String)
        Try
            Dim fullUsername As String = System.Security.Principal.WindowsIdentity.GetCurrent().Name
            Dim parts As String() = fullUsername.Split("\"c)
            Dim userDomain As String = parts(0)
            Dim username As String = parts(1)
            Return Tuple.Create(userDomain, username)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the file is missing, has no myXML element or fails to parse; otherwise
    ''' returns the parsed options.
    ''' </summary>
    Public Function ReadSettings(isReadOnly As Boolean) As SettingsOption
        Try

            Dim xDoc As New XmlDataDocument
            Dim XMLnodes As XmlNodeList
            Dim xNode As XmlNode
            Dim sValue As String
            Dim sName As String
            Dim sdata As String
            Dim SettingsPath As String
            Dim settings As New SettingsOption

            SettingsPath = Path.Combine(My.Application.Info.DirectoryPath, "settings.xml")
            If Not File.Exists(SettingsPath) Then
                Exit Function
            End If
            ' Clearing the resolver stops the loader from fetching external entities or DTDs named
            ' in the file.
            xDoc.XmlResolver = Nothing
            xDoc.Load(SettingsPath)
            XMLnodes = xDoc.GetElementsByTagName("myXML")

            ' XMLnodes(0) is Nothing when no myXML element exists, which throws and ends the call
            ' with Nothing.
            For a As Integer = 0 To XMLnodes(0).ChildNodes.Count - 1
                xNode = XMLnodes(0).ChildNodes.Item(a)
                sValue = xNode.InnerText.Trim
                sdata = xNode.Name
                ' Element names are matched case-insensitively; unknown names are ignored, and a
                ' repeated element overwrites the earlier value.
                sName = sdata.ToUpper
                Select Case sName

                    Case "HIDEPHOTO"
                        settings.HidePhoto = sValue
                    Case "WINDOWVIEW"
                        settings.WindowView = sValue
                    Case "FAVOURITEUSERS"
                        settings.FavouriteUsers = sValue
                    Case "AUTOCOPY"
                        settings.AutoCopy = sValue
                    Case "CHATIDLE"
                        settings.ChatIdle = sValue
                    Case "BOTTOM"
                        settings.Bottom = sValue
                    Case "MSGNOTIFYBOTTOM"
                        settings.MsgNotifyBottom = sValue
                    Case "POPUP"
                        settings.Popup = sValue
                    Case "CHATHISTORY"
                        settings.ChatHistory = sValue
                    Case "NETWORKPATH"
                        settings.NetworkPath = sValue
                    Case "COLORMODE"
                        settings.ColorMode = sValue
                    Case "SHARECURSOR"
                        settings.ShareCursor = sValue
                    Case "CONTROLDESKTOP"
                        settings.ControlDesktop = sValue
                    Case "UPDATEINTERVAL"
                        settings.UpdateInterval = sValue
                    Case "DUPLEX"
                        settings.Duplex = sValue
                    Case "ECHOCANCEL"
                        settings.EchoCancel = sValue
                    Case "GENEXIT"
                        settings.ConfirmationExit = sValue
                    Case "SPELLCHECK"
                        settings.SpellCheck = sValue
                    Case "CLICKCHAT"
                        settings.ClickChat = sValue
                    Case "STATUSPOPUP"
                        settings.StatusPopup = sValue
                    Case "STARTUP"
                        settings.LoadStartup = sValue
                    Case "IDLE"
                        ' IDLE and CHATIDLE both set ChatIdle, so whichever comes later in the
                        ' file wins.
                        settings.ChatIdle = sValue
                    Case "IDLEMINUTE"
                        settings.IdleMinute = sValue
                    Case "LANGUAGE"
                        settings.Language = sValue

                    Case "OFFLINEUSER"
                        settings.OfflineUser = sValue

                    Case "SERVERIP"
                        settings.ServerIP = sValue

                End Select
            Next

            ' Applying and then deleting the file makes this a one-time import: later calls find
            ' no file and return Nothing, while a read-only call leaves the file in place.
            If Not isReadOnly Then
                If Not String.IsNullOrEmpty(settings.ServerIP) Then
                    ConfigHelper.Save(settings.ServerIP)
                End If
                UserSettings.SetSettingsOptions(settings)
                OM.Common.Func.DeleteFile(SettingsPath)
            End If

            ' The result is assigned only after every step succeeded, so a failure during apply or
            ' delete still returns Nothing.
            ReadSettings = settings
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

#End Region


End Class
