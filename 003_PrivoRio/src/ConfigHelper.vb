' Reads and updates the client's XML configuration file, which is found through
' ConfigMaster.GetPath and parsed with the MSXML DOM through late binding. It also translates
' stored option codes to and from their display text. The parameterless Read takes credentials
' from the registry and passes them to the three-argument Read. That overload overlays the file's
' values, resolves the server list, splits its first entry into host and port, and sets the shared
' IS_SAVE_PASSW_ONLY flag and iACCESS_TOKEN store. ReadAll copies option nodes into a ConfigOpt as
' raw strings, while Save and DeleteNodes edit the file in place.
Imports OM.Common

''' <summary>
''' All members are Shared, so the class is used without an instance.
''' </summary>
Friend NotInheritable Class ConfigHelper
    Inherits ConfigMaster

    ''' <summary>
    ''' Returns a ConfigOpt with server, port and credentials. A non-empty serverIP argument
    ''' overrides the file's Linkserver, but a Username or Passw node in the file replaces the
    ''' passed uName and passw even when the node is empty. Any exception is logged and the partly
    ''' filled config is returned, and iACCESS_TOKEN is then not reassigned by this call.
    ''' </summary>
    Public Shared Function Read(ByVal uName As String, ByVal passw As String, ByVal serverIP As String) As ConfigOpt
        Dim config As New ConfigOpt
        Dim serverIPport() As String
        Dim serverIP_val As String = String.Empty
        Dim server_val As String = String.Empty
        ' Default port, kept when the first server entry carries no port.
        Dim port_val As Integer = 14121
        ' Stays False unless the file has a non-empty TagStoreFile node, and selects the
        ' file-based access token over the registry one at the end.
        Dim bUseFileAccessToken As Boolean

        Try
            ' Reset before reading so that a file without TagPassw leaves the shared flag False
            ' instead of a value from an earlier call.
            IS_SAVE_PASSW_ONLY = False
            If System.IO.File.Exists(ConfigMaster.GetPath) Then
                Dim xmlMyDoc As Object = CreateObject("Msxml2.DOMDocument")
                xmlMyDoc.Load(ConfigMaster.GetPath)
                Dim root As Object = xmlMyDoc.selectSingleNode("ConfigOpt")
                If root IsNot Nothing Then
                    Dim nodeMyData As Object = root.selectSingleNode("Linkserver")
                    If nodeMyData IsNot Nothing Then serverIP_val = nodeMyData.Text
                    nodeMyData = root.selectSingleNode("Username")
                    If nodeMyData IsNot Nothing Then uName = nodeMyData.text
                    nodeMyData = root.selectSingleNode("Passw")
                    If nodeMyData IsNot Nothing Then passw = nodeMyData.text
                    nodeMyData = root.selectSingleNode("TagStoreFile")
                    ' Empty TagStoreFile text is skipped, so the False default stays rather than
                    ' being passed to Func.CStrToBoolean.
                    If nodeMyData IsNot Nothing AndAlso Not String.IsNullOrEmpty(nodeMyData.text) Then bUseFileAccessToken = Func.CStrToBoolean(nodeMyData.text)

                    nodeMyData = root.selectSingleNode("TagPassw")
                    If nodeMyData IsNot Nothing AndAlso Not String.IsNullOrEmpty(nodeMyData.text) Then IS_SAVE_PASSW_ONLY = Func.CStrToBoolean(nodeMyData.text)

                    Dim val As String = ReadNode(root, "KeepSignedIn")
                    ' The file's KeepSignedIn is copied to the registry only while the registry
                    ' SavePassword value is still empty, so a choice already stored there is kept.
                    ' CBool throws on text it cannot convert, which ends the read through the
                    ' Catch.
                    If Not String.IsNullOrEmpty(val) AndAlso String.IsNullOrEmpty(CStr(RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword))) Then
                        RegistryHelper.SaveKeepMeSignedIn(CBool(val))
                    End If
                End If
            End If
            ' Server list priority is the explicit argument, then the file's Linkserver. After
            ' that comes the built-in pair when HaveProductName is False, otherwise the registry
            ' value and finally the ReadSettings result. If all are empty, the split below yields
            ' an empty host.
            If Not String.IsNullOrEmpty(serverIP) Then
                serverIP_val = serverIP
            ElseIf String.IsNullOrEmpty(serverIP_val) Then
                If Not HaveProductName() Then
                    serverIP_val = "ns1.messaging.example;ns2.messaging.example"
                Else
                    serverIP_val = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP, serverIP_val).ToString()
                    If String.IsNullOrEmpty(serverIP_val) Then
                        Dim opt = frmMain.ReadSettings(True)
                        If opt IsNot Nothing AndAlso Not String.IsNullOrEmpty(opt.ServerIP) Then
                            serverIP_val = opt.ServerIP
                        End If
                    End If
                End If
            End If

            Dim lkSplits = serverIP_val.Split(";"c)
            serverIPport = lkSplits(0).Split(":"c)
            server_val = serverIPport(0)
            If serverIPport.Length = 2 Then
                ' CInt throws on a non-numeric port, which sends control to the Catch and returns
                ' a config without any server fields set.
                port_val = CInt(serverIPport(1))
            ElseIf serverIPport.Length > 2 Then
                If lkSplits(0).Contains("]") Then
                    port_val = CInt(serverIPport(serverIPport.Length - 1))
                    server_val = String.Join(":", serverIPport, 0, serverIPport.Length - 1)
                Else
                    server_val = lkSplits(0)
                End If
            End If

            config.LinkserverIPs = serverIP_val
            config.LinkserverIP = server_val
            config.LinkserverPort = port_val
            config.UserName = uName
            config.Password = passw

            ' The token store is replaced on every read that gets this far, so iACCESS_TOKEN
            ' reflects the TagStoreFile setting from the latest Read.
            If bUseFileAccessToken Then
                iACCESS_TOKEN = New FileAccessToken
            Else
                iACCESS_TOKEN = New RegistryAccessToken
            End If
        Catch ex As Exception
            Func.LogData("ConfigHelper-Read", ex)
        End Try
        Return config
    End Function

    ''' <summary>
    ''' Loads each listed option as raw node text, which is empty for missing nodes. When the file
    ''' does not exist, config is never assigned and Nothing is returned. Linkserver is stored
    ''' unsplit, so it can hold the whole ';' list.
    ''' </summary>
    Public Shared Function ReadAll() As ConfigOpt
        Dim config As ConfigOpt
        Dim serverIP As String = String.Empty
        Dim uName As String = String.Empty

        Try
            If System.IO.File.Exists(ConfigMaster.GetPath) Then
                config = New ConfigOpt
                Dim xmlMyDoc As Object = CreateObject("Msxml2.DOMDocument")
                xmlMyDoc.Load(ConfigMaster.GetPath)
                Dim root As Object = xmlMyDoc.selectSingleNode("ConfigOpt")
                If root IsNot Nothing Then
                    config.LinkserverIP = ReadNode(root, "Linkserver")
                    config.UserName = ReadNode(root, "Username")
                    config.Password = ReadNode(root, "Passw")
                    config.ProfilePicture = ReadNode(root, "ProfilePicture")
                    config.FavoritesTab = ReadNode(root, "FavoritesTab")
                    config.RecentTab = ReadNode(root, "RecentTab")
                    config.WindowView = ReadNode(root, "WindowView")
                    config.ChatView = ReadNode(root, "ChatView")
                    config.ConfirmExit = ReadNode(root, "ConfirmExit")
                    config.WindowsStartup = ReadNode(root, "WindowsStartup")
                    config.SpellChecker = ReadNode(root, "SpellChecker")
                    config.SingleClickChat = ReadNode(root, "SingleClickChat")
                    config.ShowIdle = ReadNode(root, "ShowIdle")
                    config.IdleInterval = ReadNode(root, "IdleInterval")
                    config.StatusNotification = ReadNode(root, "StatusNotification")
                    config.OfflineUsersGroup = ReadNode(root, "OfflineUsersGroup")
                    config.SignOutAll = ReadNode(root, "SignOutAll")
                    config.DefaultLanguage = ReadNode(root, "DefaultLanguage")
                    config.MinimizeIdle = ReadNode(root, "MinimizeIdle")
                    config.HistoryDefault = ReadNode(root, "HistoryDefault")
                    config.NewChatPopup = ReadNode(root, "NewChatPopup")
                    config.NewMessagePopup = ReadNode(root, "NewMessagePopup")
                    config.AutoCopyText = ReadNode(root, "AutoCopyText")
                    config.ConvertNetworkPath = ReadNode(root, "ConvertNetworkPath")
                    config.LeaveGroupChat = ReadNode(root, "LeaveGroupChat")
                    config.IncludeOfflineUsersGroup = ReadNode(root, "IncludeOfflineUsersGroup")
                    config.AutoSwitchNewTab = ReadNode(root, "AutoSwitchNewTab")
                    config.AutoFileDownload = ReadNode(root, "AutoFileDownload")
                    config.MsgNotifyBottom = ReadNode(root, "MsgNotifyBottom")
                    config.RDColor = ReadNode(root, "RDColor")
                    config.RDInterval = ReadNode(root, "RDInterval")
                    config.RDShareCursor = ReadNode(root, "RDShareCursor")
                    config.RDAllowControl = ReadNode(root, "RDAllowControl")
                    config.DuplexMode = ReadNode(root, "DuplexMode")
                    config.EchoCancellation = ReadNode(root, "EchoCancellation")
                    config.SoundLogin = ReadNode(root, "SoundLogin")
                    config.SoundLogout = ReadNode(root, "SoundLogout")
                    config.SoundMessage = ReadNode(root, "SoundMessage")
                    config.SoundRing = ReadNode(root, "SoundRing")
                    config.SoundBuzz = ReadNode(root, "SoundBuzz")
                    config.ShowToolbar = ReadNode(root, "ShowToolbar")
                    config.ShowUserPopupMessage = ReadNode(root, "ShowUserPopupMessage")
                    config.IsDebug = ReadNode(root, "Debug")
                    config.MultipleClient = ReadNode(root, "MultipleClient")
                    config.DarkMode = ReadNode(root, "DarkMode")
                    config.KeepSignedIn = ReadNode(root, "KeepSignedIn")
                    config.ArabicFontFamily = ReadNode(root, "FontFamily")

                End If
            End If
        Catch ex As Exception
            Func.LogData("ConfigHelper-ReadAll", ex)
        End Try
        Return config
    End Function

    ''' <summary>
    ''' Returns the text of the named child of Lroot, or an empty string when that child is absent,
    ''' so callers never receive Nothing for a missing node.
    ''' </summary>
    Private Shared Function ReadNode(ByVal Lroot As Object, ByVal text As String) As String
        Dim val As String = String.Empty

        Dim LnodeMyData As Object = Lroot.selectSingleNode(text)
        If LnodeMyData IsNot Nothing Then val = LnodeMyData.text
        Return val
    End Function

    ''' <summary>
    ''' Passes the registry username and the decrypted password to the main overload with an empty
    ''' server, so the server comes from the file, registry or defaults. An empty stored password
    ''' skips Func.Decrypt and leaves passw empty.
    ''' </summary>
    Public Shared Function Read() As ConfigOpt
        Dim passw As String = String.Empty, uName, storedPassw As String

        uName = CStr(RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverUsername))
        storedPassw = CStr(RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword))
        If Not String.IsNullOrEmpty(storedPassw) Then passw = Func.Decrypt(storedPassw, "PASSWORD_KEY_PLACEHOLDER")
        Return Read(uName, passw, "")
    End Function

    ''' <summary>
    ''' Writes serverIP into an existing Linkserver node only when the text differs, so an unchanged
    ''' value causes no disk write. A missing file or missing node is left as is and nothing is
    ''' created. Exceptions are logged.
    ''' </summary>
    Public Shared Sub Save(ByVal serverIP As String)
        Try
            Dim CONFIG_NAME As String = ConfigMaster.GetPath
            If Not System.IO.File.Exists(CONFIG_NAME) Then Exit Sub
            Dim xmlMyDoc As Object = CreateObject("Msxml2.DOMDocument")
            xmlMyDoc.Load(ConfigMaster.GetPath)
            Dim root As Object = xmlMyDoc.selectSingleNode("ConfigOpt")
            If root IsNot Nothing Then
                Dim nodeMyData As Object = root.selectSingleNode("Linkserver")
                If nodeMyData IsNot Nothing AndAlso nodeMyData.Text <> serverIP Then
                    nodeMyData.Text = serverIP
                    xmlMyDoc.Save(CONFIG_NAME)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' For each XPath in nodes, removes the first matching child of the root and ignores names that
    ''' match nothing. The file is then saved once, even if nothing was removed. Exceptions are
    ''' discarded without logging.
    ''' </summary>
    Public Shared Sub DeleteNodes(ByVal nodes As String())
        Try
            Dim CONFIG_NAME As String = ConfigMaster.GetPath
            If Not System.IO.File.Exists(CONFIG_NAME) Then Exit Sub
            Dim xmlMyDoc As Object = CreateObject("Msxml2.DOMDocument")
            xmlMyDoc.Load(ConfigMaster.GetPath)
            Dim root As Object = xmlMyDoc.selectSingleNode("ConfigOpt")
            If root IsNot Nothing Then
                For Each nodeText In nodes
                    Dim xmNode As Object = root.selectSingleNode(nodeText)
                    If xmNode IsNot Nothing Then root.removeChild(xmNode)
                Next
                xmlMyDoc.Save(CONFIG_NAME)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the Boolean comparison as text, so "compact" in any letter case gives "True" and
    ''' every other value gives "False".
    ''' </summary>
    Public Shared Function ConvertChatViewToDisplay(ByVal val As String) As String
        Dim ret As String
        val = val.ToUpper
        ret = val = "COMPACT"
        Return ret
    End Function

    ''' <summary>
    ''' Maps a saved history code to its label and is the inverse of ConvertChatHistoryToConfigSave.
    ''' Matching is case-sensitive, and an unknown code returns Nothing.
    ''' </summary>
    Public Shared Function ConvertChatHistoryToDisplay(ByVal val As String) As String
        Dim ret As String
        Select Case val
            Case "NONE"
                ret = "None"
            Case "TODAY"
                ret = "Today"
            Case "YESTERDAY"
                ret = "From Yesterday"
            Case "3"
                ret = "Last 3 Days"
            Case "7"
                ret = "Last 7 Days"
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Labels must match the display strings exactly, or Nothing is returned.
    ''' </summary>
    Public Shared Function ConvertChatHistoryToConfigSave(ByVal val As String) As String
        Dim ret As String
        Select Case val
            Case "None"
                ret = "NONE"
            Case "Today"
                ret = "TODAY"
            Case "From Yesterday"
                ret = "YESTERDAY"
            Case "Last 3 Days"
                ret = "3"
            Case "Last 7 Days"
                ret = "7"
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Codes are matched after ToUpper, so "top" also gives "Always on Top". Unknown codes return
    ''' Nothing.
    ''' </summary>
    Public Shared Function ConvertChatPopupToDisplay(ByVal val As String) As String
        Dim ret As String
        Select Case val.ToUpper
            Case "TOP"
                ret = "Always on Top"
            Case "MINIMIZE"
                ret = "In Minimized State"
            Case "NON-DISTURB"
                ret = "Non-Disturb Display"
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Exact-label inverse of ConvertChatPopupToDisplay, and any other text returns Nothing.
    ''' </summary>
    Public Shared Function ConvertChatPopupToConfigSave(ByVal val As String) As String
        Dim ret As String
        Select Case val
            Case "Always on Top"
                ret = "TOP"
            Case "In Minimized State"
                ret = "MINIMIZE"
            Case "Non-Disturb Display"
                ret = "NON-DISTURB"
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Maps a saved RDColor value of 16, 24 or 32 to 0, 1 or 2. Any other number passes through
    ''' unchanged, and text that fails to parse leaves ret at 0 from TryParse.
    ''' </summary>
    Public Shared Function ConvertRDColorToDisplay(ByVal val As String) As Short
        Dim ret As Short
        Short.TryParse(val, ret)

        Select Case ret
            Case 16
                ret = 0
            Case 24
                ret = 1
            Case 32
                ret = 2
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Inverse of ConvertRDColorToDisplay, turning 0, 1 or 2 into 16, 24 or 32. Unparsable text
    ''' gives 0 and so maps to 16, while other numbers such as 8 are returned as they are.
    ''' </summary>
    Public Shared Function ConvertRDColorToConfigSave(ByVal val As String) As Short
        Dim ret As Short
        Short.TryParse(val, ret)

        Select Case ret
            Case 0
                ret = 16
            Case 1
                ret = 24
            Case 2
                ret = 32
        End Select
        Return ret
    End Function


End Class
