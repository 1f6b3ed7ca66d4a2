' Handles "Obo" plugin callbacks by refreshing or removing AI chat rows in the users grid. At
' startup it decides whether to sign in to the link server automatically, using saved credentials,
' the Windows/AD identity or command-line arguments, and it imports settings from a settings.xml
' next to the executable. DirectConnection reads config and registry values and may resolve AD
' details through GetADDomainName, GetADCurrentUser and GetADFQDNFromNetbiosDomain. It fills the
' shared _xClient fields, loads the ChatBot layout and calls Connect last. ReadSettings maps XML
' elements onto a SettingsOption and, unless read-only, applies them and deletes the file.
Imports System.Xml
Imports System.Net.Mail
Imports OM
Imports OM.Client
Imports OM.Common
Imports OM.Common.CommonConstants
Imports OM.User
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Plugin
Imports OM.RD
Imports OM.File
Imports System.Web.Script.Serialization
Imports System.ComponentModel
Imports OM.Snip
Imports OM.DragDrop
Imports OM.ChatCommands
Imports OM.Constants
Imports System.Management
Imports OM.User.UserManager
Imports System.Data.Entity.SqlServer
Imports System.Security
Imports System.Security.Principal
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

#Region "Plugins"

    ''' <summary>
    ''' Only the "Obo" plugin name is acted on; other names fall through and do nothing. Keys for
    ''' which IsOboChat is true are ignored, and any exception is logged rather than rethrown.
    ''' </summary>
    Public Sub UpdatePluginItem(pluginName As String, key As String) Implements IPluginHost.UpdatePluginItem
        Try
            Select Case pluginName
                Case "Obo"
                    If IsOboChat(key) Then Return
                    If frmUsers.dgvFilterUsers.Visible Then HideSearch(False, True, False, False)
                    Dim aiChatId As Long
                    ' The id comes from the lowercased key. If that part is not numeric, TryParse
                    ' leaves aiChatId at 0 and nothing is updated.
                    Long.TryParse(GetKeyFromPluginGroupChatKey("Obo", key.ToLower()), aiChatId)
                    If aiChatId > 0 Then
                        Dim aiChat As AIChat = Modcommon.OMDB.GetAIChat(aiChatId)
                        If aiChat IsNot Nothing Then
                            ' The grid row is matched by the original key, not the lowercased one
                            ' used for parsing.
                            frmUsers.UpdateAiChatInGrid(key, aiChat.AIChatName, aiChat.ServerUrl, aiChat.ProviderName, aiChat.ModelName)
                        End If
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors UpdatePluginItem: it uses the same plugin-name and IsOboChat filters and hides the
    ''' search grid before the row is removed.
    ''' </summary>
    Public Sub DeletePluginItem(pluginName As String, key As String) Implements IPluginHost.DeletePluginItem
        Try
            Select Case pluginName
                Case "Obo"
                    If (IsOboChat(key)) Then Return
                    If frmUsers.dgvFilterUsers.Visible Then HideSearch(False, True, False, False)
                    frmUsers.DeleteAIChatInGrid(key)
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Access Control"
    ''' <summary>
    ''' Returns True only after Connect has been called. It returns False when no link server
    ''' address is configured or no auto-login condition holds; on an exception the error is logged
    ''' and the Boolean default False is returned.
    ''' </summary>
    Public Function DirectConnection() As Boolean
        Try
            Dim cfg = ConfigHelper.Read
            If String.IsNullOrEmpty(cfg.LinkserverIPs) AndAlso String.IsNullOrEmpty(cfg.LinkserverIP) Then Return False

            Dim password As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword)
            Dim authCode = Modcommon.IACCESS_TOKEN.GetToken()
            Dim isWinAuth As Boolean = RegistryHelper.GetValue("Security", RegistryKeyword.WinAuth, False)
            Dim isKeepMeSignedIn As Boolean = RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False)
            Dim uNameExist As Boolean = False
            Dim foundADAccount As Boolean = False
            ' Index 0 is skipped. Any later argument merely containing "uname" counts, so
            ' "--uname=x" qualifies.
            If _args IsNot Nothing AndAlso _args.Length > 1 Then
                For c As Integer = 1 To _args.Length - 1
                    If (_args(c).Contains("uname")) Then uNameExist = True
                Next
            End If

            ' The AD lookup runs only when there is no stored access token.
            If String.IsNullOrEmpty(authCode) Then
                Dim adDomainName = Me.GetADDomainName()
                If Not String.IsNullOrEmpty(adDomainName) Then
                    Dim userInfo = GetADCurrentUser()
                    Dim userName As String
                    If userInfo IsNot Nothing Then
                        Dim netbiosDomain = userInfo.Item1
                        Dim fqdnDomain = GetADFQDNFromNetbiosDomain(netbiosDomain)
                        ' Combines the results into "controller^NETBIOS^fqdn". If the FQDN lookup
                        ' failed, the last segment is empty.
                        adDomainName = $"{adDomainName}^{netbiosDomain}^{fqdnDomain}"
                        userName = userInfo.Item2
                    Else
                        userName = Environment.UserName
                    End If

                    ' An AD identity is adopted only when no user name is configured or it
                    ' matches. A different saved user is left untouched and foundADAccount stays
                    ' False.
                    If String.IsNullOrEmpty(cfg.UserName) OrElse cfg.UserName = userName Then
                        _xClient.ADName = adDomainName
                        _xClient.Username = userName
                        cfg.UserName = userName
                        foundADAccount = True
                    End If
                End If
            End If

            ' Auto-login needs Windows auth, an adopted AD account, a uname argument, or "keep me
            ' signed in" together with a saved password or token.
            If isWinAuth OrElse foundADAccount OrElse uNameExist OrElse (isKeepMeSignedIn AndAlso (Not String.IsNullOrEmpty(password) OrElse Not String.IsNullOrEmpty(authCode))) Then
                Me.LoadForms(UILayout.ChatBot, True, False)

                ' Two-way authentication is required for an AD login without keep-signed-in,
                ' unless the registry already holds an auth code for this user.
                If foundADAccount AndAlso Not isKeepMeSignedIn Then _xClient.NeedTwoWayAuthentication = Not RegistryHelper.GetAuthCodeFromReg(cfg.UserName)
                _xClient.ServerIPs = cfg.LinkserverIPs
                _xClient.ServerIP = cfg.LinkserverIP
                _xClient.ServerPort = cfg.LinkserverPort
                _xClient.Username = cfg.UserName
                _xClient.IsWinAuth = isWinAuth
                ExClient.Client.IsKeepMeSignedIn = isKeepMeSignedIn

                Actions.AssignDeviceInfo()
                If String.IsNullOrEmpty(_xClient.Displayname) Then Me.SetCurrentUserName(_xClient.Username)
                ' The configured password is the default; the arguments below may override both it
                ' and the user name.
                _xClient.Password = cfg.Password

                ' "uname=alice" sets Username to "alice". Only the text between the first and
                ' second '=' is kept. An argument without '=' throws, which the outer Catch turns
                ' into False. Because "uname" is tested first, an argument containing both words
                ' sets the user name.
                If _args IsNot Nothing AndAlso _args.Length > 1 Then
                    For c As Integer = 1 To _args.Length - 1
                        If (_args(c).Contains("uname")) Then
                            _xClient.Username = _args(c).Split("="c)(1).Trim
                        ElseIf _args(c).Contains("passw") Then
                            _xClient.Password = _args(c).Split("="c)(1).Trim
                        End If
                    Next
                End If

                ' Connect runs last so that every server, user and auth field is already set on
                ' _xClient.
                _xClient.Connect()
                Return True
            End If

            Return False
        Catch ex As Exception
            LogData("DirectConnection", ex)
        End Try
    End Function

    ''' <summary>
    ''' When the user's domain name equals the machine name, the account is local and Nothing is
    ''' returned. Lookup errors are swallowed and also give Nothing.
    ''' </summary>
    Private Function GetADDomain() As Domain
        Try
            If Not Environment.UserDomainName.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                Return Domain.GetCurrentDomain()
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the name of a domain controller found for the computer's domain, not the domain name
    ''' itself. It returns Nothing for local accounts, when no controller is found, or on any error.
    ''' </summary>
    Private Function GetADDomainName() As String
        Try
            Dim computerDomain As Domain
            If Not Environment.UserDomainName.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                computerDomain = Domain.GetComputerDomain()

                Dim dc = DomainController.FindOne(New DirectoryContext(DirectoryContextType.Domain, computerDomain.Name))
                If dc IsNot Nothing Then
                    Return dc.Name
                End If
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a NetBIOS domain such as "CORP" to its DNS name. Failures are written to the
    ''' console and give Nothing.
    ''' </summary>
    Private Function GetADFQDNFromNetbiosDomain(netbiosDomain As String) As String
        Try
            Dim adDomain = Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, netbiosDomain))
            Return adDomain.Name
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function GetADCurrentUser() As Tuple(Of String, String)
        Try
            Dim currentUser = WindowsIdentity.GetCurrent()
            Dim parts = currentUser.Name.Split("\"c)

            Dim netbiosDomain As String = parts(0)
            Dim username As String = parts(1)
            Return Tuple.Create(netbiosDomain, username)
        Catch ex As Exception
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns Nothing when the file is missing or any step throws.
    ''' </summary>
    Public Function ReadSettings(isReadOnly As Boolean) As SettingsOption
        Try
            Dim xml As XmlDataDocument = New XmlDataDocument
            Dim xmlnode As XmlNodeList
            Dim settings As New SettingsOption
            Dim value As String

            Dim xmlPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "settings.xml")
            If Not IO.File.Exists(xmlPath) Then Return Nothing

            xml.Load(xmlPath)
            ' Only the first "myXML" element is read. If it is absent, xmlnode(0) throws and the
            ' method returns Nothing.
            xmlnode = xml.GetElementsByTagName("myXML")
            For i As Integer = 0 To xmlnode(0).ChildNodes.Count - 1
                value = xmlnode(0).ChildNodes.Item(i).InnerText.Trim
                ' Tag names are matched case-insensitively, and unknown tags are ignored. A
                ' repeated tag overwrites the earlier value.
                Select Case xmlnode(0).ChildNodes.Item(i).Name.ToUpper
                    Case "HIDEPHOTO"
                        settings.HidePhoto = value
                    Case "WINDOWVIEW"
                        settings.WindowView = value
                    Case "FAVOURITEUSERS"
                        settings.FavouriteUsers = value
                    Case "AUTOCOPY"
                        settings.AutoCopy = value
                    Case "CHATIDLE"
                        settings.ChatIdle = value
                    Case "BOTTOM"
                        settings.Bottom = value
                    Case "MSGNOTIFYBOTTOM"
                        settings.MsgNotifyBottom = value
                    Case "POPUP"
                        settings.Popup = value
                    Case "CHATHISTORY"
                        settings.ChatHistory = value
                    Case "NETWORKPATH"
                        settings.NetworkPath = value
                    Case "COLORMODE"
                        settings.ColorMode = value
                    Case "SHARECURSOR"
                        settings.ShareCursor = value
                    Case "CONTROLDESKTOP"
                        settings.ControlDesktop = value
                    Case "UPDATEINTERVAL"
                        settings.UpdateInterval = value
                    Case "DUPLEX"
                        settings.Duplex = value
                    Case "ECHOCANCEL"
                        settings.EchoCancel = value
                    Case "GENEXIT"
                        settings.ConfirmationExit = value
                    Case "SPELLCHECK"
                        settings.SpellCheck = value
                    Case "CLICKCHAT"
                        settings.ClickChat = value
                    Case "STATUSPOPUP"
                        settings.StatusPopup = value
                    Case "STARTUP"
                        settings.LoadStartup = value
                    Case "IDLE"
                        ' CHATIDLE and IDLE both set ChatIdle, so whichever appears later in the
                        ' file wins.
                        settings.ChatIdle = value
                    Case "IDLEMINUTE"
                        settings.IdleMinute = value
                    Case "LANGUAGE"
                        settings.Language = value
                    Case "OFFLINEUSER"
                        settings.OfflineUser = value
                    Case "SERVERIP"
                        settings.ServerIP = value
                End Select
            Next

            ' With isReadOnly False, the server IP is saved to config, the options are applied and
            ' the XML is deleted. Later calls then return Nothing. Passing True inspects the file
            ' without consuming it.
            If Not isReadOnly Then
                If Not String.IsNullOrEmpty(settings.ServerIP) Then ConfigHelper.Save(settings.ServerIP)
                UserSettings.SetSettingsOptions(settings)

                DeleteFile(xmlPath)
            End If

            Return settings
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
