' Runs the user list and the server-settings panel of the main form. The user part deletes
' selected users in three places (the list view, gLS and WebAPIClient), opens a per-user log view,
' and resets sort, paging and row count before users are loaded. The settings part fills the panel
' from three stores: ConfigOpt options, a registry value under HKLM, and gLS settings rows keyed
' by company and a short type code. SaveSettings validates the form, writes the same stores back,
' and then refreshes the registration labels. The Tag of several text boxes holds the last loaded
' or saved value, so a save can tell which fields changed.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Imports System.Net.Sockets

Imports System.Xml.Serialization

Imports System.Data.Entity
Imports Microsoft.Win32
Imports OM
Imports OM.OMLSDB
Imports OM.OMLSDB.DTO
Imports OM.Plugin
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "User List"
    ''' <summary>
    ''' Rows whose ImageKey is "ADMIN" are skipped, so they stay in the list and are never deleted.
    ''' The user DTOs are fetched before DeleteUser runs, so their keys are read while the records
    ''' still exist.
    ''' </summary>
    Private Sub mnuUserDelete_Click(sender As Object, e As EventArgs) Handles mnuUserDelete.Click
        If lstView.Items.Count = 0 OrElse lstView.SelectedItems.Count = 0 Then Return

        Try
            If MsgBox("Are you sure to delete this item(s) ?", MsgBoxStyle.YesNo, "Delete") = MsgBoxResult.Yes Then
                Dim aryIDs As New List(Of Long)
                For Each itm As ListViewItem In lstView.SelectedItems
                    If itm.ImageKey.Equals("ADMIN") Then Continue For

                    aryIDs.Add(CType(itm.Tag, Long))
                    itm.Remove()
                Next

                If aryIDs.Count > 0 Then
                    Dim userIDs = aryIDs.Select(Function(u) u.ToString()).ToArray()
                    Dim dtos = gLS.GetUserList(userIDs)
                    gLS.DeleteUser(aryIDs)

                    Dim sb As New System.Text.StringBuilder()
                    Dim userKey As String
                    For Each userDto In dtos
                        userKey = userDto.UserKey
                        ' A user with no UserKey is sent as its ID followed by "@ ". For example,
                        ' ID 42 becomes "42@ ".
                        If String.IsNullOrEmpty(userKey) Then
                            userKey = String.Format("{0}@ ", userDto.UserID)
                        End If

                        ' Keys are joined with "^" and the trailing caret is removed afterwards.
                        ' For example, "a" and "42@ " become "a^42@ ".
                        sb.Append(userKey).Append("^")
                    Next

                    If sb.Length > 0 Then
                        sb.Remove(sb.Length - 1, 1)
                        WebAPIClient.DeleteUser(sb.ToString())
                    End If
                End If

                ' Runs after any confirmed delete, even when every selected row was an admin row
                ' and nothing was removed.
                DispCount()
            End If
        Catch excp As Exception
            MsgBox(excp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the central log for the first selected item only, using its Tag as the ID.
    ''' </summary>
    Private Sub mnuUserLog_Click(sender As Object, e As EventArgs) Handles mnuUserLog.Click
        If Not HaveSelectedItems() Then Return
        resetButtons()

        If Not pnlExtension.Visible Then pnlExtension.Visible = True

        Dim History = New CentralLog(CType(lstView.SelectedItems(0).Tag, Long), False)

        ' A Form must stop being top-level before it can be added to another control's Controls
        ' collection. Otherwise WinForms throws instead of embedding it in pnlExtension.
        History.TopLevel = False
        History.Dock = DockStyle.Fill
        pnlExtension.Controls.Add(History)
        History.Show()

    End Sub

    ''' <summary>
    ''' Inserts a placeholder with GroupID 0 at index 0, so the combo starts on "-- Select --". If
    ''' loading fails, the error is logged and the combo keeps whatever binding it had before.
    ''' </summary>
    Private Sub LoadGroupComboBox()
        Try
            Dim dtos = gLS.GetGroups(COMPANY_ID)

            dtos.Insert(0, New Group() With {.GroupID = 0, .GroupName = "-- Select --"})

            cboGroupName.DisplayMember = "GroupName"
            cboGroupName.ValueMember = "GroupId"
            cboGroupName.DataSource = dtos
        Catch ex As Exception
            Func.AppendFile("LoadGroupComboBox", ex)
        End Try
    End Sub
#End Region


#Region "Display User List"
    ''' <summary>
    ''' The panel reset comes first so that LoadUsers starts from page 1, the default sort and 50
    ''' rows.
    ''' </summary>
    Private Sub btnUsers_Click(sender As Object, e As EventArgs) Handles btnUsers.Click
        ResetUserPanel()
        LoadGroupComboBox()

        LoadUsers()
    End Sub

    ''' <summary>
    ''' Reuses the Users button path to show and reset the panel, then opens new-user entry on top
    ''' of it.
    ''' </summary>
    Private Sub mnuFileNewUser_Click(sender As Object, e As EventArgs) Handles mnuFileNewUser.Click
        btnUsers_Click(Nothing, Nothing)
        mnuUserNew_Click(Nothing, Nothing)
    End Sub

    Private Sub ResetUserPanel()
        resetButtons()

        pnlSearchUsers.Visible = True
        pnlUsers.Controls.Add(pnlSearchUsers)

        _UserSortName = "DisplayName"
        _UserSortOrder = "asc"

        _UsersPageIndex = 1
        _UsersTotalPages = 0

        ' _meLoad is lowered only while the row count is set to 50 and raised again right after.
        ' Code that checks the flag can then tell this change apart from one the user makes.
        _meLoad = False
        cboUserRows.Text = 50
        _meLoad = True

        btnUsers.Image = My.Resources.user
        lblBtnUsers.ForeColor = Color.White
        lstView.MultiSelect = True

        If Not lstView.Visible Then lstView.Visible = True
        If Not pnlUsers.Visible Then pnlUsers.Visible = True
    End Sub
#End Region

#Region "LS"
    ''' <summary>
    ''' The wait cursor covers LoadData. The default cursor comes back after the modal dialog closes
    ''' or an exception is shown.
    ''' </summary>
    Private Sub btnClientSettings_Click(sender As Object, e As EventArgs) Handles btnClientSettings.Click
        Dim frm As New frmClientSettings
        Try
            Cursor = Cursors.WaitCursor
            frm.Text = "Client Settings"
            With frm
                .LoadData()
                .ShowDialog(Me)
            End With
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Cursor = Cursors.Default
        frm = Nothing
    End Sub

    ''' <summary>
    ''' Appends one line to cs.log in the current working directory, which can differ from the
    ''' application folder. mutexFile serialises writers. Any write error is swallowed after closing
    ''' the writer.
    ''' </summary>
    Public Sub AppendFile(s As String)
        Dim sFile As String = CurDir() + "\cs.log"

        Dim sw As StreamWriter = Nothing

        Try
            mutexFile.WaitOne()

            Dim fs As New FileStream(sFile, FileMode.Append, FileAccess.Write)
            sw = New StreamWriter(fs)
            sw.BaseStream.Seek(0, SeekOrigin.End)
            ' Each line is the current time, the product name, a colon and the message.
            sw.WriteLine(Now & My.Application.Info.ProductName & ":" & s)
            sw.Close()
        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
        Finally
            mutexFile.ReleaseMutex()
        End Try
    End Sub


    ''' <summary>
    ''' The company name is stored encrypted in ConfigOpt. It is decrypted with the same key string
    ''' that SaveSettings uses to encrypt it.
    ''' </summary>
    Private Function GetCompanyName() As String
        Return DecryptStr(ConfigOpt.GetOption("CompanyName", ""), "SALT_PLACEHOLDER")
    End Function

    ''' <summary>
    ''' The registration ID is read first from the decrypted KSL registry value. Only when that is
    ''' empty does it fall back to the default company's LinkserverRegistrationID. If neither is
    ''' set, the result is an empty string.
    ''' </summary>
    Private Function GetLSKey() As String
        Dim ls As String = String.Empty

        Using key = Registry.LocalMachine.OpenSubKey("Software\Microsoft\KiSL")
            If key IsNot Nothing Then
                ls = DecryptStr(CType(key.GetValue("KSL", ""), String), "SALT_PLACEHOLDER")
                key.Close()
            End If
        End Using

        If String.IsNullOrEmpty(ls) Then
            Dim ent As Company = gLS.GetDefaultCompany(COMPANY_ID)
            If ent IsNot Nothing AndAlso Not String.IsNullOrEmpty(ent.LinkserverRegistrationID) Then
                ls = ent.LinkserverRegistrationID
            End If
        End If

        Return ls
    End Function

    ''' <summary>
    ''' Chooses a validator by prefix: "TRIAL" uses the trial validator and counts as inactive,
    ''' "OMP" uses the partial validator, and anything else uses the pro validator. With no ID, a
    ''' status text containing "Free Plan" counts as expired and any other text counts as inactive.
    ''' </summary>
    Private Sub SetRegistrationInfo()
        Try
            Dim baseKeyGen As ILSKeyValidation

            Dim regInfos As String = String.Empty
            Dim expired As Boolean
            Dim inactive As Boolean

            If Not String.IsNullOrEmpty(txtLSRegID.Text) Then
                Dim keys = txtLSRegID.Text

                If keys.StartsWith("TRIAL") Then
                    baseKeyGen = New LSTrialKeyValidation()
                    inactive = True
                ElseIf keys.StartsWith("OMP") Then
                    baseKeyGen = New LSPartialKeyValidation()
                Else
                    baseKeyGen = New LSProKeyValidation()
                End If

                regInfos = baseKeyGen.GetRegistrationInfo(keys)
                expired = baseKeyGen.CheckExpired(keys)
            Else
                If ToolStripLSProStatus.Text.Contains("Free Plan") Then
                    expired = True
                Else
                    inactive = True
                End If
            End If

            If regInfos.Length > 0 Then

                lblRegistrationInfo.Text = regInfos
                If Not lblRegistrationInfo.Visible Then lblRegistrationInfo.Visible = True
            Else
                If lblRegistrationInfo.Visible Then lblRegistrationInfo.Visible = False
            End If


            ' Both links are hidden first and then exactly one is shown. Expired or inactive shows
            ' Purchase; otherwise Upgrade shows. For example, a non-expired "OMP" key shows
            ' Upgrade.
            lnkPurchase.Visible = False
            lnkUpgrade.Visible = False

            If expired OrElse inactive Then
                lnkPurchase.Visible = True
                SetPurchaseUpgradePosition(lnkPurchase)
            Else
                lnkUpgrade.Visible = True
                SetPurchaseUpgradePosition(lnkUpgrade)
            End If
        Catch ex As Exception
            Func.AppendFile("SetRegistrationInfo", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Places the link 3 pixels below the registration label when the label is visible. Otherwise
    ''' the link takes the label's own Y position.
    ''' </summary>
    Private Sub SetPurchaseUpgradePosition(lbl As Label)
        If lblRegistrationInfo.Visible Then
            lbl.Location = New Point(lbl.Location.X, lblRegistrationInfo.Location.Y + lblRegistrationInfo.Height + 3)
        Else
            lbl.Location = New Point(lbl.Location.X, lblRegistrationInfo.Location.Y)
        End If
    End Sub

    ''' <summary>
    ''' Fills the settings panel. It must run before SaveSettings, because the Tags set here are the
    ''' baselines that SaveSettings compares against.
    ''' </summary>
    Private Sub LoadLS()
        If Not pnlLS.Visible Then pnlLS.Visible = True

        Dim d = My.Application.Info.DirectoryPath

        lstView.Tag = "LS"

        txtLSRegID.Text = GetLSKey()
        ' Keeps the loaded ID so SaveSettings can detect a changed registration ID.
        txtLSRegID.Tag = txtLSRegID.Text

        txtCompanyName.Text = GetCompanyName()
        SetRegistrationInfo()
        chkLog.Checked = CBool(ConfigOpt.GetOption("ChatLog", "False"))
        chkBrowserVersion.Checked = CBool(ConfigOpt.GetOption("BrowserVersion", "False"))

        If ConfigOpt.GetOption("Certificate", "D") = "C" Then
            rdoCustomCertificate.Checked = True
        Else
            rdoDefaultCertificate.Checked = True
        End If

        txtCustomCertificate.Text = ConfigOpt.GetOption("CustomCertificate", "")
        _customCertificatePassword = DecryptStr(ConfigOpt.GetOption("CustomCertificatePassw", ""), "SALT_PLACEHOLDER")

        ' Custom-certificate mode is turned off when the stored file is not found under the
        ' application folder.
        If rdoCustomCertificate.Checked AndAlso Not File.Exists(Path.Combine(d, txtCustomCertificate.Text)) Then
            rdoCustomCertificate.Checked = False
        End If


        LoadSSLStatusVariable()
        LoadSSLStatus()

        Dim LDAPHOSTNAME = ConfigOpt.GetOption("LDAPHOSTNAME", "")

        chkADAuthentication.Checked = False
        txtLDAPHostName.Text = String.Empty
        ' AD authentication is shown as on exactly when an LDAP host name is stored.
        If Not String.IsNullOrEmpty(LDAPHOSTNAME) Then
            chkADAuthentication.Checked = True
            txtLDAPHostName.Text = LDAPHOSTNAME
        End If

        ' The "LP" row holds the chat history log path and the "SP" row holds the file log path.
        ' Each value is copied into Tag for change detection on save.
        Dim setting = gLS.GetSettings(COMPANY_ID, "LP")
        If setting IsNot Nothing Then
            txtLogPath.Text = setting.Value
            txtLogPath.Tag = setting.Value
        Else
            txtLogPath.Text = String.Empty
            txtLogPath.Tag = String.Empty

        End If

        setting = gLS.GetSettings(COMPANY_ID, "SP")
        If setting IsNot Nothing Then
            txtFileLogPath.Text = setting.Value
            txtFileLogPath.Tag = setting.Value
        Else
            txtFileLogPath.Text = String.Empty
            txtFileLogPath.Tag = String.Empty
        End If


        ' Chat logging cannot appear enabled without a stored path.
        If String.IsNullOrEmpty(txtLogPath.Text) Then chkLog.Checked = False


        ' A stored file log path selects the server option; an empty one selects P2P.
        If Not String.IsNullOrEmpty(txtFileLogPath.Text) Then
            rdoFileServer.Checked = True
        Else
            rdoFileP2P.Checked = True
        End If

        ' Proxy Server


        Dim proxy = ConfigOpt.GetOption("Proxy", "")

        ' Proxy End

        SetDBCaption()

        txtCompanyName.Focus()

        DispCount()
    End Sub

    ''' <summary>
    ''' Maps the DatabaseType code: "D" (also the default when unset) is SQLite, "C" is Compact
    ''' Edition, "M" is MySQL, and any other code is shown as SQL Server.
    ''' </summary>
    Private Sub SetDBCaption()
        Dim dbType As String
        dbType = ConfigOpt.GetOption("DatabaseType", "D")

        Dim dbCaption As String
        dbCaption = "Current Database: "
        Select Case dbType
            Case "D"
                dbCaption &= "SQLite"
            Case "C"
                dbCaption &= "Microsoft SQL Compact Edition"
            Case "M"
                dbCaption &= "MySQL Server"
            Case Else
                dbCaption &= "Microsoft SQL Server"
        End Select

        lblDatabase.Text = dbCaption
        ' The switch link is moved to the label's right edge, so it follows the caption's width.
        lnkSwitchDatabase.Left = lblDatabase.Left + lblDatabase.Width
    End Sub

    ''' <summary>
    ''' Returns False on any validation failure, on a failed license check, or after an exception,
    ''' because the function then ends without returning a value. True comes back only after every
    ''' store has been written.
    ''' </summary>
    Private Function SaveSettings() As Boolean

        Try
            Dim d = My.Application.Info.DirectoryPath

            ' The company name is required only when a registration ID has been entered.
            If Trim(txtLSRegID.Text).Length > 0 AndAlso Trim(txtCompanyName.Text).Length = 0 Then
                MsgBox("Company Name is required!")
                txtCompanyName.Focus()
                Return False
            End If

            If chkLog.Checked Then
                If Not Directory.Exists(txtLogPath.Text) Then
                    MsgBox("Please provide a valid chat history log storage path")
                    txtLogPath.Focus()
                    Return False
                End If

                ' The warning appears only when a previous path existed, the path changed, and the
                ' new folder already has subfolders. A folder holding only files at its top level
                ' does not trigger it.
                If Not String.IsNullOrEmpty(txtLogPath.Tag) AndAlso Not txtLogPath.Text.Equals(txtLogPath.Tag) AndAlso Directory.Exists(txtLogPath.Text) AndAlso Directory.GetDirectories(txtLogPath.Text, "*", SearchOption.AllDirectories).Length > 0 Then
                    If MsgBox("The Chat History Log Storage Path is not empty. Do you want to continue?", MsgBoxStyle.YesNo, "Server Manager") = MsgBoxResult.No Then
                        Return False
                    End If
                End If
            End If

            If rdoFileServer.Checked Then
                If String.IsNullOrEmpty(txtFileLogPath.Text) Then
                    MsgBox("Folder path is required!")
                    txtFileLogPath.Focus()
                    Return False
                End If

                If Not Directory.Exists(txtFileLogPath.Text) Then
                    MsgBox("Please provide a valid folder path!")
                    txtFileLogPath.Focus()
                    Return False
                End If

                If Not String.IsNullOrEmpty(txtFileLogPath.Tag) AndAlso Not txtFileLogPath.Text.Equals(txtFileLogPath.Tag) AndAlso Directory.Exists(txtFileLogPath.Text) AndAlso Directory.GetDirectories(txtFileLogPath.Text, "*", SearchOption.AllDirectories).Length > 0 Then
                    If MsgBox("The File Log Storage Path is not empty. Do you want to continue?", MsgBoxStyle.YesNo, "Server Manager") = MsgBoxResult.No Then
                        Return False
                    End If
                End If
            End If

            If rdoCustomCertificate.Checked Then
                If String.IsNullOrEmpty(txtCustomCertificate.Text) Then
                    MsgBox("Custom Certificate is required!")
                    Return False
                End If

                ' A non-Nothing Tag holds a newly chosen certificate file. The existence check and
                ' the certificate check run only for that new file, not for the one already saved.
                If txtCustomCertificate.Tag IsNot Nothing AndAlso Not File.Exists(txtCustomCertificate.Tag) Then
                    MsgBox("Custom Certificate File is not exists!")
                    txtCustomCertificate.Focus()
                    Return False
                End If

                If String.IsNullOrEmpty(_customCertificatePassword) Then
                    MsgBox("Custom Certificate Password is required!")
                    Return False
                End If

                ' validate certificate before save settings when certificate is changed
                If txtCustomCertificate.Tag IsNot Nothing AndAlso Not CertificateHelper.CheckCertificate(txtCustomCertificate.Tag, _customCertificatePassword) Then
                    txtCustomCertificate.Focus()
                    Return False
                End If
            End If

            ConfigOpt.Reload()

            ' Notes are moved only when a chat log path is set for the first time, meaning the
            ' previous Tag was empty. The Tag is updated here even if a later step returns False.
            If String.IsNullOrEmpty(txtLogPath.Tag) AndAlso Not String.IsNullOrEmpty(txtLogPath.Text) Then MoveNotesRevisionHistory()
            txtLogPath.Tag = txtLogPath.Text

            Dim LDAPHOSTNAME = String.Empty
            If chkADAuthentication.Checked AndAlso Not String.IsNullOrEmpty(txtLDAPHostName.Text) Then LDAPHOSTNAME = txtLDAPHostName.Text.Trim()

            ConfigOpt.SetOption("LDAPHOSTNAME", LDAPHOSTNAME)

            ' This registry write happens before the license check, so it occurs even when that
            ' check then fails.
            If txtLSRegID.Text <> txtLSRegID.Tag Then
                Registry.LocalMachine.CreateSubKey("Software\Este").SetValue("EST", "")
            End If

            ' On a failed license check, the registration ID, company name and other options below
            ' are not written and False is returned.
            If Not CheckVersionLicense() Then
                lblRegistrationInfo.Text = ""
                If Trim(txtLSRegID.Text).Length = 0 Then
                    MsgBox("Server Registration ID is required!")
                    txtLSRegID.Focus()
                End If
                Return False
            End If

            Dim keyR = Registry.LocalMachine.CreateSubKey("Software\Microsoft\KiSL")
            keyR.SetValue("KSL", EncryptStr(txtLSRegID.Text, "SALT_PLACEHOLDER"))
            keyR.Close()
            txtLSRegID.Tag = txtLSRegID.Text

            ConfigOpt.SetOption("CompanyName", EncryptStr(txtCompanyName.Text, "SALT_PLACEHOLDER"))
            ConfigOpt.SetOption("ChatLog", CStr(chkLog.Checked))
            ConfigOpt.SetOption("BrowserVersion", CStr(chkBrowserVersion.Checked))
            ' "C" and "D" match the values LoadLS reads back.
            ConfigOpt.SetOption("Certificate", IIf(rdoCustomCertificate.Checked, "C", "D"))
            ConfigOpt.SetOption("CustomCertificate", txtCustomCertificate.Text)
            ConfigOpt.SetOption("CustomCertificatePassw", EncryptStr(_customCertificatePassword, "SALT_PLACEHOLDER"))

            ' Copies the newly chosen certificate into the application folder. A file named
            ' server.pfx is renamed to customserver.pfx. Any existing file at the destination is
            ' deleted first, and the copy is then imported into the LocalMachine personal store.
            If txtCustomCertificate.Tag IsNot Nothing Then
                If File.Exists(txtCustomCertificate.Tag) Then
                    Dim filename As String = Path.GetFileName(txtCustomCertificate.Tag)
                    If filename = "server.pfx" Then
                        filename = "customserver.pfx"
                    End If

                    Dim dest As String = Path.Combine(d, filename)

                    If txtCustomCertificate.Tag <> dest Then
                        If File.Exists(dest) Then File.Delete(dest)
                        My.Computer.FileSystem.CopyFile(txtCustomCertificate.Tag, dest)
                        CertificateHelper.ImportCert(StoreLocation.LocalMachine, StoreName.My, dest, _customCertificatePassword)
                    End If

                End If
                ' Clearing the Tag stops the next save from copying and importing the same file
                ' again.
                txtCustomCertificate.Tag = Nothing
            End If

            ' Store runs only after all SetOption calls, so the options are persisted together.
            ConfigOpt.Store()

            SetRegistrationInfo()

            ResetTBButtons()

            ' AddCompany's result replaces COMPANY_ID. The settings rows below are saved under
            ' that ID, so this step must come first.
            If Not String.IsNullOrEmpty(txtCompanyName.Text) Then
                COMPANY_ID = gLS.AddCompany(New Company() With {
                                            .CompanyID = COMPANY_ID,
                                            .CompanyName = txtCompanyName.Text,
                                            .LinkserverRegistrationID = txtLSRegID.Text
                                            })
            End If

            Dim ent As New Settings
            With ent
                .CompanyID = COMPANY_ID
                .Type = "LP"
                ' An empty "LP" value is saved when chat logging is off, which makes LoadLS show
                ' logging as off next time.
                If chkLog.Checked Then
                    .Value = txtLogPath.Text
                Else
                    .Value = String.Empty
                End If
            End With

            gLS.SaveSettings(ent)

            ent = New Settings
            With ent
                .CompanyID = COMPANY_ID
                .Type = "SP"
                If rdoFileServer.Checked Then
                    .Value = txtFileLogPath.Text
                Else
                    .Value = String.Empty
                End If
            End With

            gLS.SaveSettings(ent)

            SaveWebBrowserSSLSetting()

            Return True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Moves OFFLINE_PATH\&lt;company&gt;\Notes to &lt;log path&gt;\&lt;company&gt;\Notes. For
    ''' example, with company 3 and log path D:\Logs the notes go to D:\Logs\3\Notes. Nothing is
    ''' done when there is no source folder.
    ''' </summary>
    Private Sub MoveNotesRevisionHistory()
        Try
            Dim src = Path.Combine(OFFLINE_PATH, COMPANY_ID.ToString(), "Notes")
            If Not Directory.Exists(src) Then Return

            Dim dest = Path.Combine(txtLogPath.Text, COMPANY_ID.ToString(), "Notes")
            MoveDirectory(src, dest)
        Catch ex As Exception
            Func.AppendFile("MoveNotesRevisionHistory", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves every file under source to the same relative place under target, overwriting existing
    ''' files, then deletes the source tree. Folders that contain no files are not recreated.
    ''' </summary>
    Public Shared Sub MoveDirectory(source As String, target As String)
        Try
            ' Trailing backslashes and spaces are trimmed so the prefix matches GetDirectoryName
            ' output, which has none. For example, source "C:\a\" becomes "C:\a", and folder
            ' "C:\a\x" maps to target folder "D:\b\x".
            Dim sourcePath As String = source.TrimEnd("\"c, " "c)
            Dim targetPath As String = target.TrimEnd("\"c, " "c)

            Dim files = Directory.EnumerateFiles(sourcePath, "*", SearchOption.AllDirectories).GroupBy(Function(s) Path.GetDirectoryName(s))

            For Each folder In files
                Dim targetFolder = folder.Key.Replace(sourcePath, targetPath)
                Directory.CreateDirectory(targetFolder)

                For Each sourceFile In folder
                    Dim targetFile = Path.Combine(targetFolder, Path.GetFileName(sourceFile))
                    If File.Exists(targetFile) Then File.Delete(targetFile)
                    File.Move(sourceFile, targetFile)
                Next
            Next

            ' If any move fails first, the exception is logged and the source tree is left in
            ' place.
            Directory.Delete(source, True)
        Catch ex As Exception
            Func.AppendFile("MoveNotesRevisionHistory", ex)
        End Try

    End Sub


#End Region
    ''' <summary>
    ''' Saves the certificate value as "ST" and the SSL flag as "US" (stored as "True" or "False").
    ''' It then clears the stored SSL error text.
    ''' </summary>
    Private Sub SaveWebBrowserSSLSetting()
        Try
            Dim st As New Settings
            With st
                .CompanyID = COMPANY_ID
                .Type = "ST"
                .Value = WebBrowserSSLCertificate
            End With
            gLS.SaveSettings(st)

            st = New Settings
            With st
                .CompanyID = COMPANY_ID
                .Type = "US"
                .Value = CStr(IsWebBrowserSSL)
            End With
            gLS.SaveSettings(st)

            SaveSSLError("")

        Catch ex As Exception
            Func.AppendFile("SaveWebBrowserSSLSetting", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The "SE" row holds the last SSL error text; an empty value means there is no error.
    ''' </summary>
    Private Sub SaveSSLError(err As String)
        Try
            Dim st As New Settings
            With st
                .CompanyID = COMPANY_ID
                .Type = "SE"
                .Value = err
            End With
            gLS.SaveSettings(st)

        Catch ex As Exception
            Func.AppendFile("SaveSSLError", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty "SE" row when the lookup returns Nothing, so a later read finds a row.
    ''' </summary>
    Private Sub CheckSSLError()
        Try
            Dim st As New Settings
            st = gLS.GetSettings("SE")
            If st Is Nothing Then
                SaveSSLError("")
            End If
        Catch ex As Exception
            Func.AppendFile("CheckSSLError", ex)
        End Try
    End Sub

#Region "Settings"
    ''' <summary>
    ''' The path box and browse button are usable only while chat logging is on.
    ''' </summary>
    Private Sub chkLog_CheckedChanged(sender As Object, e As EventArgs) Handles chkLog.CheckedChanged
        txtLogPath.Enabled = chkLog.Checked
        btnLogBrowse.Enabled = chkLog.Checked
    End Sub

    ''' <summary>
    ''' The folder path and its browse button are usable only while the server option is selected.
    ''' </summary>
    Private Sub chkSaveFile_CheckedChanged(sender As Object, e As EventArgs) Handles rdoFileServer.CheckedChanged
        txtFileLogPath.Enabled = rdoFileServer.Checked
        btnFileLogBrowse.Enabled = rdoFileServer.Checked
    End Sub

    ''' <summary>
    ''' The folder dialog opens at the current path when one is set. A newly picked folder is passed
    ''' to IsDirectoryWritable, and an exception from that call lands in the handler below.
    ''' </summary>
    Private Sub btnLogBrowse_Click(sender As Object, e As EventArgs) Handles btnLogBrowse.Click
        Try
            Dim fileDlg As FolderBrowserDialog
            fileDlg = New FolderBrowserDialog

            fileDlg.RootFolder = Environment.SpecialFolder.Desktop

            If txtLogPath.Text <> "" Then
                fileDlg.SelectedPath = txtLogPath.Text
            End If

            fileDlg.Description = "Select the directory to write Log"

            If fileDlg.ShowDialog = DialogResult.OK Then
                txtLogPath.Text = fileDlg.SelectedPath
                IsDirectoryWritable(txtLogPath.Text, True)
            End If

            fileDlg = Nothing

        Catch ex As Exception
            Dim msg As New StringBuilder
            ' An access-denied message is rewritten to name the chosen path, and any inner
            ' exception text is appended on a new line.
            If ex.Message.Contains("Access to the path") AndAlso ex.Message.Contains("is denied") Then
                msg.AppendFormat("Access to the path '{0}' is denied.", txtLogPath.Text)
            Else
                msg.Append(ex.Message)
            End If
            If ex.InnerException IsNot Nothing Then msg.Append(vbNewLine).Append(ex.InnerException.ToString())
            MsgBox(msg.ToString())
        End Try
    End Sub

#End Region

End Class
