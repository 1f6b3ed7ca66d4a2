Imports OM
Imports System.IO
Imports System.Media
Imports System.Net
Imports LINQtoCSV
Imports System.Threading
Imports OM.OMLS
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Concurrent
Imports OM.OMLSDB
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.FileReader
Imports System.ServiceProcess
Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Classes"

    Private Class ArgType
        Public Const UNINSTALL As String = "uninstall"
        Public Const CLIENT_UPDATE As String = "cu"
    End Class

#End Region

#Region "Updates"
    'SSL
    Private Sub btnSSLConfigure_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles btnSSLConfigure.LinkClicked
        Try
            Dim isSaveSettings As Boolean = False
            If btnSSLConfigure.Text = "Disable" Then
                If MsgBox("Are you sure to disable SSL?", MsgBoxStyle.OkCancel, "Chatdesk - Manager") = MsgBoxResult.Ok Then
                    IsWebBrowserSSL = False
                    WebBrowserSSLCertificate = String.Empty
                    isSaveSettings = True
                End If
            Else
                Dim frmSSLSetting As New frmSSLSetting
                If rdoCustomCertificate.Checked = True Then
                    frmSSLSetting.IsCustomCertificate = rdoCustomCertificate.Checked
                    Dim certificatePath As String
                    If txtCustomCertificate.Tag IsNot Nothing Then
                        certificatePath = txtCustomCertificate.Tag
                        CertificateHelper.ImportCert(StoreLocation.LocalMachine, StoreName.My, certificatePath, _customCertificatePassword)
                    Else
                        certificatePath = Path.Combine(My.Application.Info.DirectoryPath, txtCustomCertificate.Text)
                    End If
                    frmSSLSetting.CustomCertificateFile = certificatePath
                    frmSSLSetting.CustomCertificatePassw = _customCertificatePassword
                End If

                frmSSLSetting.ShowInTaskbar = False
                frmSSLSetting.StartPosition = FormStartPosition.CenterScreen
                frmSSLSetting.ShowDialog()
                If Not frmSSLSetting.IsCancel Then
                    IsWebBrowserSSL = IIf(String.IsNullOrEmpty(frmSSLSetting.cboCertificates.SelectedValue), False, True)
                    WebBrowserSSLCertificate = frmSSLSetting.cboCertificates.SelectedValue
                    isSaveSettings = True
                End If
            End If
            If isSaveSettings Then
                SaveWebBrowserSSLSetting()
                mnuServiceStop_Click(Nothing, Nothing)
                mnuServiceStart_Click(Nothing, Nothing)
            End If
            LoadSSLStatus()
        Catch ex As Exception
            Func.AppendFile("btnSSLConfigure_LinkClicked", ex)
        End Try
    End Sub

    Private Sub lblSSLStatus_Click(sender As Object, e As EventArgs) Handles lblSSLStatus.Click
        If lblSSLStatus.ForeColor = Color.Red Then
            MsgBox(lblSSLStatus.Tag)
        End If

    End Sub

    Private Sub PluginsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PluginsToolStripMenuItem.Click
        btnAPI_Click(Nothing, Nothing)
    End Sub

    Private Sub ChatRoomToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChatRoomToolStripMenuItem.Click
        btnChatRoom_Click(Nothing, Nothing)
    End Sub

    Private Sub StatusHistoryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StatusHistoryToolStripMenuItem.Click
        resetButtons()
        If pnlExtension.Visible = False Then pnlExtension.Visible = True
        Dim f As New StatusHistory
        f.TopLevel = False
        f.Dock = System.Windows.Forms.DockStyle.Fill
        pnlExtension.Controls.Add(f)
        f.Show()
    End Sub

    Private Sub UserLogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UserLogToolStripMenuItem.Click
        Dim frm As New UserLog()
        frm.ShowDialog()
    End Sub

    Private Sub NotesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NotesToolStripMenuItem.Click
        resetButtons()
        If pnlExtension.Visible = False Then pnlExtension.Visible = True
        Dim f As New NotesList
        f.TopLevel = False
        f.Dock = System.Windows.Forms.DockStyle.Fill
        pnlExtension.Controls.Add(f)
        f.Show()

    End Sub

    Private Sub picServerNotes_Click(sender As Object, e As EventArgs) Handles picServerNotes.Click
        Dim uri As String = "http://www.chatvendor.example/release-notes/server/"
        If Not String.IsNullOrEmpty(picServerNotes.Tag) Then
            uri = picServerNotes.Tag
        End If
        System.Diagnostics.Process.Start(uri)
    End Sub

    Private Sub picClientNotes_Click(sender As Object, e As EventArgs) Handles picClientNotes.Click
        Dim uri As String = "http://www.chatvendor.example/release-notes/windows/"
        If Not String.IsNullOrEmpty(picClientNotes.Tag) Then
            uri = picClientNotes.Tag
        End If
        System.Diagnostics.Process.Start(uri)
    End Sub

    Private Sub btnDownloadServer_Click(sender As Object, e As EventArgs) Handles btnDownloadServer.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            btnDownloadServer.Enabled = False
            Dim tempDir As String = Path.Combine(My.Application.Info.DirectoryPath, "Temp")
            CreateDir(tempDir)
            Dim destPath As String = Path.Combine(tempDir, Path.GetFileName(btnDownloadServer.Tag))
            If File.Exists(destPath) Then
                File.Delete(destPath)
            End If
            Using Client As New WebClient()
                Client.DownloadFile(btnDownloadServer.Tag, destPath)
            End Using
            If File.Exists(destPath) Then
                Dim extractFolderPath As String = Path.GetDirectoryName(destPath)
                Dim fileNameOnly As String = Path.GetFileNameWithoutExtension(Path.GetFileName(destPath))
                Dim fzip As New FastZip
                Dim setupPath As String = Path.Combine(extractFolderPath, String.Format("{0}.exe", fileNameOnly))
                If File.Exists(setupPath) Then File.Delete(setupPath)
                If Not File.Exists(destPath) Then Exit Sub
                fzip.ExtractZip(destPath, extractFolderPath, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)
                Process.Start(setupPath)
                Application.Exit()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Func.AppendFile("btnDownloadServer_Click", ex)
        End Try
        Me.Cursor = Cursors.Default
        btnDownloadServer.Enabled = True
    End Sub

    Private Sub btnDownloadClient_Click(sender As Object, e As EventArgs) Handles btnDownloadClient.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            btnDownloadClient.Enabled = False

            CreateDir(_clientUpdatesPath)
            Dim destPath As String = Path.Combine(_clientUpdatesPath, Path.GetFileName(btnDownloadClient.Tag))
            If Not File.Exists(destPath) Then
                DeletePrevUpdateFile(Path.GetFileName(destPath), False)
                Using Client As New WebClient()
                    Client.DownloadFile(btnDownloadClient.Tag, destPath)
                End Using
            End If

            If File.Exists(destPath) Then
                SaveClientVersionFromFile(destPath)

                WebAPIClient.UpdateClient(Path.GetFileNameWithoutExtension(destPath))
                btnDownloadClient.Text = "Push Client To All"
                ToggleClientFeaturesControls(False)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Func.AppendFile("btnDownloadClient_Click", ex)
        End Try
        Me.Cursor = Cursors.Default
        btnDownloadClient.Enabled = True

    End Sub

    Private Sub SaveClientVersionFromFile(destPath As String)
        Dim clientVersion As Version = GetClientVersionFromFile(Path.GetFileNameWithoutExtension(destPath))
        If clientVersion IsNot Nothing Then
            SaveSettingValue("CV", clientVersion.ToString())
            lblClientVersionValue.Text = clientVersion.ToString()
        End If
    End Sub

    Private Sub lnkUpdate_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkUpdate.LinkClicked
        Try
            EnableUpdateClientLink(False)
            ToggleServerFeaturesControls(False)
            ToggleClientFeaturesControls(False)
            Application.DoEvents()
            Threading.ThreadPool.QueueUserWorkItem(Sub() BeginInvokeCheckUpdates())
        Catch ex As Exception
            Func.AppendFile("lnkUpdate_LinkClicked", ex)
        End Try
    End Sub

    Private Sub EnableUpdateClientLink(ByVal val As Boolean)
        If Not val Then
            Me.Cursor = Cursors.WaitCursor
        Else
            Me.Cursor = Cursors.Default
        End If
        lnkUpdate.Enabled = val
        picCheckUpdates.Visible = Not val
    End Sub

    Private Sub UpdateServerFeatures(ByVal version As String, ByVal downloadPath As String, ByVal notesPath As String)
        ToggleServerFeaturesControls(True)
        lblServerFeatures.Text = String.Format("Server Version {0} available", version)
        btnDownloadServer.Tag = downloadPath
        picServerNotes.Tag = notesPath
    End Sub

    Private Sub UpdateClientFeatures(ByVal isLatestServer As Boolean, ByVal version As String, ByVal downloadPath As String, ByVal notesPath As String)
        ToggleClientFeaturesControls(True)
        lblClientFeatures.Text = String.Format("Client Version {0} available", version)
        btnDownloadClient.Tag = downloadPath
        picClientNotes.Tag = notesPath

        Dim destPath As String = Path.Combine(_clientUpdatesPath, Path.GetFileName(btnDownloadClient.Tag))
        If Not isLatestServer AndAlso File.Exists(destPath) Then
            btnDownloadClient.Text = "Push Client To All"
        Else
            btnDownloadClient.Text = "Download && Push Client"
        End If

        If isLatestServer Then
            btnDownloadClient.Enabled = False
        Else
            btnDownloadClient.Enabled = True
        End If

    End Sub

    Private Sub LoadVersions()
        Try
            lblServerVersionValue.Text = ToVersionString(My.Application.Info.Version)
            lblClientVersionValue.Text = GetVersion("CV").ToString()
            Dim serverVer As String = ConfigOpt.GetOption("ServerVersion", "")
            Dim clientVer As String = ConfigOpt.GetOption("ClientVersion", "")
            If Not String.IsNullOrEmpty(serverVer) Then lblServerVersionValue.Text = serverVer
            If Not String.IsNullOrEmpty(clientVer) Then lblClientVersionValue.Text = clientVer
            Dim isLatestServer As Boolean
            Dim updateVersion As Version = GetVersion("SV")
            Dim downloadPath As String
            Dim notesPath As String

            If OnlineServerClientVersion.IsLatestVersion(updateVersion, New Version(lblServerVersionValue.Text)) Then
                isLatestServer = True
                downloadPath = GetSettingValue("SD")
                notesPath = GetSettingValue("SN")
                If Not String.IsNullOrEmpty(downloadPath) Then
                    UpdateServerFeatures(updateVersion.ToString(), downloadPath, notesPath)
                End If
            End If

            updateVersion = GetVersion("OV")
            Dim clientVersion As Version = New Version(lblClientVersionValue.Text)
            If OnlineServerClientVersion.IsLatestVersion(updateVersion, clientVersion) Then
                downloadPath = GetSettingValue("CP")
                notesPath = GetSettingValue("CN")
                If Not String.IsNullOrEmpty(downloadPath) Then
                    UpdateClientFeatures(isLatestServer, updateVersion.ToString(), downloadPath, notesPath)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile("LoadVersions", ex)
        End Try
    End Sub

    Private Sub ShowPushClientButton()
        Dim downloadPath As String = GetSettingValue("CP")
        If Not String.IsNullOrEmpty(downloadPath) Then
            If File.Exists(Path.Combine(_clientUpdatesPath, Path.GetFileName(downloadPath))) Then
                btnDownloadClient.Text = "Push Client To All"
                btnDownloadClient.Visible = True
            End If
        End If
    End Sub

    Private Sub LoadVersions(versions As ClientServerVersionResponse, isLatestServer As Boolean, isLatestClient As Boolean)
        Try
            If isLatestServer Then
                UpdateServerFeatures(versions.ServerVersion, versions.ServerPath, versions.Server_Notes_Path)
            Else
                lblServerFeatures.Visible = True
                lblServerFeatures.Text = "You are using the latest version"
            End If

            If isLatestClient Then
                UpdateClientFeatures(isLatestServer, versions.ClientVersion, versions.ClientPath, versions.Client_Notes_Path)
            Else
                If isLatestServer Then
                    lblClientFeatures.Visible = True
                    lblClientFeatures.Text = "You are using the latest version"
                End If
            End If
        Catch ex As Exception
            Func.AppendFile("LoadVersions2", ex)
        End Try
    End Sub

    Private Function GetClientVersionFromFile(fileName As String) As Version
        Try
            Dim names As String() = fileName.Split("_"c)
            If names.Length < 2 Then
                Return Nothing
            End If
            If Not names(1).Equals("wpatch") Then
                Return Nothing
            End If
            Return New Version(names(2))
        Catch ex As Exception
            Func.AppendFile("IsLatestVersion", ex)
        End Try
    End Function

    Private Function GetVersion(type As String) As Version
        Try
            Dim versionValue As String = String.Empty
            Dim setting As OMLSDB.DTO.Settings
            setting = gLS.GetSettings(COMPANY_ID, type)
            If setting Is Nothing Then
                SaveSettingValue(type, ToVersionString(My.Application.Info.Version))
                versionValue = ToVersionString(My.Application.Info.Version)
            Else
                versionValue = setting.Value
            End If

            Return New Version(versionValue)
        Catch ex As Exception
            Func.AppendFile("GetClientVersion", ex)
            Return New Version(ToVersionString(My.Application.Info.Version))
        End Try
    End Function

    Private Sub SaveSettingValue(type As String, version As String)
        Try
            Dim setting As New OMLSDB.DTO.Settings() With {.Type = type, .Value = version, .CompanyID = COMPANY_ID}
            gLS.SaveSettings(setting)
        Catch ex As Exception
            Func.AppendFile("SaveClientVersion", ex)
        End Try
    End Sub

    Private Function GetSettingValue(type As String) As String
        Try
            Dim settingValue As String = String.Empty
            Dim setting As OMLSDB.DTO.Settings
            setting = gLS.GetSettings(COMPANY_ID, type)
            If setting IsNot Nothing Then
                settingValue = setting.Value
            End If
            Return settingValue
        Catch ex As Exception
            Func.AppendFile("SaveClientVersion", ex)
        End Try
    End Function

    Private Sub BeginInvokeCheckUpdates()
        Try
            CheckUpdates()
        Catch ex As Exception
            Func.AppendFile("UpdateStatus", ex)
        End Try
    End Sub

    Private Sub CheckUpdates()
        Try
            OnlineServerClientVersion.VersionsUrl = ConfigOpt.GetOption("VersionsUrl", OnlineServerClientVersion.VersionsUrl)
            Dim currentVersion = OnlineServerClientVersion.GetVersions(GetCompanyName(), GetLSKey())
            Dim serverVersion = New Version(lblServerVersionValue.Text)
            Dim clientVersion = New Version(lblClientVersionValue.Text)
            Dim isLatestServer As Boolean
            Dim isLatestClient As Boolean
            isLatestServer = OnlineServerClientVersion.IsLatestVersion(New Version(currentVersion.ServerVersion), serverVersion)
            isLatestClient = OnlineServerClientVersion.IsLatestVersion(New Version(currentVersion.ClientVersion), clientVersion)
            If isLatestServer Then
                SaveSettingValue("SV", currentVersion.ServerVersion)
                SaveSettingValue("SD", currentVersion.ServerPath)
                SaveSettingValue("SN", currentVersion.Server_Notes_Path)
            End If
            If isLatestClient Then
                SaveSettingValue("OV", currentVersion.ClientVersion)
                SaveSettingValue("CP", currentVersion.ClientPath)
                SaveSettingValue("CN", currentVersion.Client_Notes_Path)
            End If
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 LoadVersions(currentVersion, isLatestServer, isLatestClient)
                                             End Sub))
        Catch ex As Exception
            MsgBox(ex.Message)
            Func.AppendFile("CheckUpdates", ex)
        End Try
        Me.BeginInvoke(New MethodInvoker(Sub()
                                             EnableUpdateClientLink(True)
                                         End Sub))
    End Sub

    Private Sub ToggleServerFeaturesControls(ByVal val As Boolean)
        lblServerFeatures.Visible = val
        btnDownloadServer.Visible = val
        picServerNotes.Visible = val
    End Sub

    Private Sub ToggleClientFeaturesControls(ByVal val As Boolean)
        lblClientFeatures.Visible = val
        btnDownloadClient.Visible = val
        picClientNotes.Visible = val
    End Sub

    Private Sub chkUpdateNotification_CheckedChanged(sender As Object, e As EventArgs) Handles chkUpdateNotification.CheckedChanged
        Try
            ConfigOpt.SetOption("UpdateNotification", chkUpdateNotification.Checked)
            ConfigOpt.Store()
        Catch ex As Exception
            Func.AppendFile("chkUpdateNotification_CheckedChanged", ex)
        End Try
    End Sub

    Private Sub LoadUpdateNotification()
        chkUpdateNotification.Checked = ConfigOpt.GetOption("UpdateNotification", "True")
    End Sub

#End Region

    Private Sub Main_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        SaveWindowSize(Me.Width, Me.Height, Me.Location)
    End Sub

    Public Sub SaveWindowSize(W As Short, H As Short, L As Point)
        Try
            If MAIN_LOCATIONX.Equals(CStr(L.X)) = False Then
                MAIN_LOCATIONX = L.X
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationX, MAIN_LOCATIONX)
            End If
            If MAIN_LOCATIONY.Equals(CStr(L.Y)) = False Then
                MAIN_LOCATIONY = L.Y
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationY, MAIN_LOCATIONY)
            End If
            If MAIN_HEIGHT.Equals(CStr(H)) = False Then
                MAIN_HEIGHT = H
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainHeight, MAIN_HEIGHT)
            End If
            If MAIN_WIDTH.Equals(CStr(W)) = False Then
                MAIN_WIDTH = W
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainWidth, MAIN_WIDTH)
            End If
        Catch ex As Exception
            Func.AppendFile("SaveWindowSize", ex)
        End Try
    End Sub

    Public Sub SetWindowSize()
        Try
            Dim W As Short
            Dim H As Short
            Integer.TryParse(MAIN_WIDTH, W)
            If W < 896 Then W = 896
            Integer.TryParse(MAIN_HEIGHT, H)
            If H < 786 Then H = 786
            If W < Me.MinimumSize.Width Then
                Me.MinimumSize = New Size(896, 786)
            End If
            Me.Size = New Size(W, H)
            Dim P As New Point(MAIN_LOCATIONX, MAIN_LOCATIONY)
            Dim SW As Short = SystemVirtualScreenWidth()
            Dim SH As Short = SystemVirtualScreenHeight()
            If P.X + Me.Width > SW Then P.X = SW - Me.Width
            If P.Y + Me.Height > SH Then P.Y = SH - Me.Height
            Dim Rect As New Rectangle(P.X, P.Y, SW, SH)
            If IsValidWindowPosition(P.X, P.Y, SW, SH) = False Then
                If P.X < 0 Then P.X = 0
                If P.Y < 0 Then P.Y = 0
            End If
            Me.Location = P
        Catch ex As Exception
            Func.AppendFile("SetWindowSize", ex)
        End Try
    End Sub

    Public Function SystemVirtualScreenWidth() As Long
        Return SystemInformation.VirtualScreen.Width
    End Function

    Public Function SystemVirtualScreenHeight() As Long
        Return SystemInformation.VirtualScreen.Height
    End Function

    Public Function IsValidWindowPosition(X As Integer, Y As Integer, W As Integer, H As Integer) As Boolean
        Dim Rect As New Rectangle(X, Y, W, H)
        Return IsValidWindowPosition(Rect)
    End Function

    Public Function IsValidWindowPosition(rect As Rectangle) As Boolean
        For Each S As Screen In Screen.AllScreens
            If S.Bounds.IntersectsWith(rect) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub chkBrowserVersion_CheckedChanged(sender As Object, e As EventArgs) Handles chkBrowserVersion.CheckedChanged
        lnkADMIN.Enabled = chkBrowserVersion.Checked
        lnkOMBRO.Enabled = chkBrowserVersion.Checked
        btnSSLConfigure.Enabled = chkBrowserVersion.Checked
    End Sub

#Region "Update License"

    Private Sub lnkPurchaseLicense_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkPurchase.LinkClicked
        System.Diagnostics.Process.Start(GetPurchaseURL())
    End Sub

    Private Sub lnkUpgrade_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkUpgrade.LinkClicked
        System.Diagnostics.Process.Start(GetUpgradeURL(txtCompanyName.Text, txtLSRegID.Text))
    End Sub

    Private Sub lblUpdatePurchase_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblUpdatePurchase.LinkClicked
        If Not String.IsNullOrEmpty(lblUpdatePurchase.Tag) Then
            System.Diagnostics.Process.Start(lblUpdatePurchase.Tag)
        End If
    End Sub

    Private Function GetPurchaseURL() As String
        Return "http://www.chatvendor.example/office-chat-purchase/"
    End Function

    Private Function GetUpgradeURL(companyname As String, regKey As String) As String
        Return String.Format("http://www.chatvendor.example/buynow/?upgrade=1&CompanyName={0}&Licensekey={1}", companyname.Trim(), regKey.Trim())
    End Function

    Private Sub ShowUpdatePurchaseLink()
        Try
            lblUpdatePurchase.Visible = True
            If _isExpired OrElse _isTrial Then
                lblUpdatePurchase.Text = "Purchase License"
                lblUpdatePurchase.Tag = GetPurchaseURL()
            Else
                Dim companyname As String = GetCompanyName()
                Dim licensekey As String = GetLSKey()
                If Not String.IsNullOrEmpty(licensekey) Then
                    Dim keyValidation As ILSKeyValidation
                    If licensekey.StartsWith("OMP") Then
                        keyValidation = New LSPartialKeyValidation()
                        lblUpdatePurchase.Text = "Renew Subscription"
                    Else
                        keyValidation = New LSProKeyValidation()
                        lblUpdatePurchase.Text = "Renew Update"
                    End If
                    Dim expireDate As Date = keyValidation.GetExpireDate(licensekey)
                    If CShort(DateDiff(DateInterval.Day, Now.Date, expireDate)) > 45 Then
                        lblUpdatePurchase.Visible = False
                    End If

                    lblUpdatePurchase.Tag = GetUpgradeURL(companyname, licensekey)
                Else
                    lblUpdatePurchase.Text = "Purchase License"
                    lblUpdatePurchase.Tag = GetPurchaseURL()
                End If
            End If
        Catch ex As Exception
            Func.AppendFile("ChangeUpdatePurchaseCaption: ", ex)
        End Try
    End Sub

#End Region

    Private Function HaveSelectedItems() As Boolean
        Dim haveItems As Boolean = True
        If lstView.Items.Count = 0 Then
            haveItems = False
        Else
            If lstView.SelectedItems.Count = 0 Then
                haveItems = False
            End If
        End If
        Return haveItems
    End Function

End Class
