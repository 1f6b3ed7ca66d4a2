' Implements the main server manager form's construction and its command handlers. These cover
' log-folder and certificate selection, the embedded extension forms, the license check, user-list
' paging and sorting, client update uploads, and the SSL status links. The constructor seeds
' shared fields that later handlers depend on: the paging index and total that LoadUsers reads,
' the ClientUpdates folder used by the upload helpers, and the _meLoad flag that keeps filter
' handlers quiet until it is set. LoadSSLStatusVariable fills IsWebBrowserSSL, which LoadSSLStatus
' then reads, so the first must run before the second to show current values.
Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.DirectoryServices.AccountManagement
Imports OM
Imports OM.OMCommon
Imports OM.OMLS
Imports OM.PluginService
Imports OM.FileReader
Imports OM.OMLSDB.DTO

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Public Sub New()
        ' Creates a 2-by-5 string table; CheckVersionLicense takes the service name to uninstall
        ' from element (1, 0).
        m_services = New String(1, 4) {}
        ' Refresh interval in milliseconds: 600000 ms is ten minutes.
        _refreshInterval = 600000
        ' A named mutex is visible to every process that opens the same name, so "LogMutex" can
        ' coordinate log writes across processes; it is created without being owned.
        mutexFile = New Mutex(False, "LogMutex")
        ' Update zips are kept in a ClientUpdates folder beside the executable; the upload,
        ' cleanup and unique-name helpers all use this path.
        _clientUpdatesPath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "ClientUpdates")
        ' While this stays False, the row-count and group filter handlers skip LoadUsers, so
        ' filling those combos does not trigger reloads.
        _meLoad = False
        ' Paging starts on page 1 with no known page total, and users are sorted by display name
        ' in ascending order.
        _UsersPageIndex = 1
        _UsersTotalPages = 0
        _UserSortName = "DisplayName"
        _UserSortOrder = "asc"
        InitializeComponent()
    End Sub

#Region " Show Security Advanced Settings "

    ''' <summary>
    ''' Runs the folder picker for the log path. The write probe is called with throwIfFails True,
    ''' so an unwritable folder raises into the Catch and the user sees why, although the chosen
    ''' path stays in the textbox.
    ''' </summary>
    Private Sub btnFileLogBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileLogBrowse.Click
        Try
            Dim dirBrowser As New FolderBrowserDialog
            dirBrowser.RootFolder = Environment.SpecialFolder.Desktop

            ' Starts the dialog on the current path when one is already entered.
            If txtFileLogPath.Text <> "" Then dirBrowser.SelectedPath = txtFileLogPath.Text

            dirBrowser.Description = "Select the directory to write Log"
            With dirBrowser
                If .ShowDialog = DialogResult.OK Then
                    txtFileLogPath.Text = .SelectedPath
                    IsDirectoryWritable(txtFileLogPath.Text, True)
                End If
            End With
            dirBrowser = Nothing
        Catch ex As Exception
            Dim errMsg As New System.Text.StringBuilder
            ' Replaces the framework's access-denied text with one that names the folder the user
            ' picked.
            If ex.Message.Contains("Access to the path") AndAlso ex.Message.Contains("is denied") Then
                errMsg.AppendFormat("Access to the path '{0}' is denied.", txtFileLogPath.Text)
            Else
                errMsg.Append(ex.Message)
            End If
            ' Appends the inner exception's full text, which includes its type and stack.
            If ex.InnerException IsNot Nothing Then
                errMsg.Append(ControlChars.NewLine).Append(ex.InnerException)
            End If
            MsgBox(errMsg.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Tests writability by creating a randomly named file with a 1-byte buffer and DeleteOnClose,
    ''' so leaving the Using block removes it again. Any failure, such as a missing folder or denied
    ''' access, returns False unless throwIfFails asks for the original exception to be rethrown.
    ''' </summary>
    Public Function IsDirectoryWritable(ByVal dirPath As String, Optional ByVal throwIfFails As Boolean = False) As Boolean
        Try
            Using fs As IO.FileStream = IO.File.Create(IO.Path.Combine(dirPath, IO.Path.GetRandomFileName()), 1, IO.FileOptions.DeleteOnClose)
                Return True
            End Using
        Catch
            If throwIfFails Then
                Throw
            Else
                Return False
            End If
        End Try
    End Function
    ''' <summary>
    ''' Shows the security settings dialog modally; only an OK result leads to the restart prompt.
    ''' The cursor is reset after the Try, so it is restored even when the dialog throws.
    ''' </summary>
    Private Sub lnkSecurityAdvanced_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSecurityAdvanced.LinkClicked
        Dim objSecuritySettings As New SecuritySettings
        Try
            Me.Cursor = Cursors.WaitCursor

            If objSecuritySettings.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                modCommon.ShowRestartMessage()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Me.Cursor = Cursors.Default
        objSecuritySettings = Nothing
    End Sub
    ''' <summary>
    ''' Lets the user pick a .pfx file and then asks for its password.
    ''' </summary>
    Private Sub lblCertificateBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCustomCertificateBrowse.Click
        Try
            Dim dlg As New OpenFileDialog
            dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            dlg.Title = "Select the Custom Certificate file"
            dlg.Filter = "PFX Files (*.pfx)|*.pfx"
            dlg.FilterIndex = 1
            dlg.Multiselect = False

            If dlg.ShowDialog = DialogResult.OK Then
                ' The full path goes in Tag because GetCustomCertificatePassword and the
                ' certificate check read it from there; Text shows only the file name.
                txtCustomCertificate.Tag = dlg.FileName
                txtCustomCertificate.Text = Path.GetFileName(dlg.FileName)
                GetCustomCertificatePassword()
            End If

            dlg = Nothing
        Catch ex As Exception
            Dim errMsg As New System.Text.StringBuilder
            errMsg.Append(ex.Message)
            If ex.InnerException IsNot Nothing Then
                errMsg.Append(ControlChars.NewLine).Append(ex.InnerException)
            End If
            MsgBox(errMsg.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Prompts for the certificate password. If CheckCertificate rejects it, the method calls
    ''' itself to ask again, so it repeats until the password is accepted or the user enters
    ''' nothing. InputBox returns an empty string on Cancel, which ends the loop and leaves
    ''' _customCertificatePassword empty. Errors are logged rather than shown.
    ''' </summary>
    Private Sub GetCustomCertificatePassword()
        Try
            _customCertificatePassword = InputBox("Enter the password", "Custom Certificate - Server Manager")
            If Not String.IsNullOrEmpty(_customCertificatePassword) Then
                If Not CertificateHelper.CheckCertificate(txtCustomCertificate.Tag, _customCertificatePassword) Then GetCustomCertificatePassword()
            End If
        Catch ex As Exception
            Func.AppendFile("GetCustomCertificatePassword", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The certificate browse link is usable only while the custom-certificate option is selected.
    ''' </summary>
    Private Sub rdoCustomCertificate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoCustomCertificate.CheckedChanged
        lblCustomCertificateBrowse.Enabled = rdoCustomCertificate.Checked
    End Sub

    ''' <summary>
    ''' Closes and disposes the embedded CentralLog, StatusHistory and NotesList forms in the
    ''' extension panel; other controls are left in place.
    ''' </summary>
    Private Sub DisposeExtensionControls()
        Try
            If pnlExtension.Controls.Count > 0 Then
                ' Works on a copied array because closing and disposing a child removes it from
                ' pnlExtension.Controls, which would change the collection while it is being
                ' walked.
                Dim ctrls(pnlExtension.Controls.Count - 1) As Control
                pnlExtension.Controls.CopyTo(ctrls, 0)
                For Each ctrl As Control In ctrls
                    ' Matches exact runtime types, so a subclass of these forms would not be
                    ' closed here.
                    Select Case ctrl.GetType
                        Case GetType(CentralLog), GetType(StatusHistory), GetType(Forms.NotesList)
                            DirectCast(ctrl, Form).Close()
                            ctrl.Dispose()
                    End Select
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Code page 1252 maps every byte to exactly one character, so the string has the same length
    ''' as the byte array.
    ''' </summary>
    Public Shared Function BytesToString(ByVal bytes As Byte()) As String
        Return System.Text.Encoding.GetEncoding(1252).GetString(bytes)
    End Function
#Region "Menu Option"

    ''' <summary>
    ''' Hosts a new CentralLog form inside the extension panel as a child control that fills the
    ''' panel. Each click adds another instance; DisposeExtensionControls is what closes them.
    ''' </summary>
    Private Sub CentralLogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CentralLogToolStripMenuItem.Click
        resetButtons()
        If Not pnlExtension.Visible Then pnlExtension.Visible = True
        Dim objCentralLog As New CentralLog
        objCentralLog.TopLevel = False
        objCentralLog.Dock = DockStyle.Fill
        pnlExtension.Controls.Add(objCentralLog)
        objCentralLog.Show()
    End Sub

    Private Sub UserImportExportToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UserImportExportToolStripMenuItem.Click
        Dim objUserImportExport As New frmUserImportExport
        Try
            objUserImportExport.Text = "User Import Export"
            objUserImportExport.Show_Dialog(Me)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        objUserImportExport = Nothing
    End Sub

    ''' <summary>
    ''' Decides whether the server may run and sets the license status text, _isTrial and
    ''' _isExpired. With no key or no company name, it runs a 30-day trial tracked in two registry
    ''' values. A key starting with "OMP" goes to partial validation and any other key to the pro
    ''' validator. An expired trial or expired key still allows access with an expired status. When
    ''' access is denied, the service is stopped and uninstalled. An exception in the Try is only
    ''' logged, and the function then returns its default of False without stopping anything.
    ''' </summary>
    Private Function CheckVersionLicense() As Boolean
        Dim trialdt As Date
        Dim LongDt As Date
        Dim SstEncoded As String = ""
        Dim EatEncoded As String = ""
        Dim MyKey As String = txtLSRegID.Text
        Dim CompanyName As String = txtCompanyName.Text
        Dim RegistryKey As Microsoft.Win32.RegistryKey
        Dim AccessStart As Boolean = False
        Dim expired As Boolean
        Dim newkey As Boolean
        Dim daysleft As Integer
        Dim licenseValidation As ILSKeyValidation

        ' This call sits before the Try, so a failure here is not caught by this method's handler.
        gLS.GetDefaultCompany(COMPANY_ID)

        Try
            ' Clears any status left from an earlier check before evaluating again.
            SetLSLicenseKeyStatus(Me, String.Empty)
            'DO WE HAVE A KEY?
            If CompanyName = "" Then
                CompanyName = GetCompanyName()
            End If
            If String.IsNullOrEmpty(MyKey) Then
                MyKey = GetLSKey()
            End If

            ' A TRIAL key is validated on its own terms. If invalid, the method returns False at
            ' once, leaving the status that IsValidTrialKey set. If valid, the key is blanked so
            ' the registry trial branch below handles it.
            If Not String.IsNullOrEmpty(MyKey) AndAlso MyKey.StartsWith("TRIAL") Then
                If Not IsValidTrialKey(MyKey) Then
                    Return False
                Else
                    MyKey = String.Empty
                End If
            End If

            'SUPPORT FOR OLDER VERSIONS OF OM - CHECK FOR TRIAL IN THE REGISTRY.
            RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Sste")
            ' SST holds the encoded trial start date and EAT the encoded date of the last
            ' successful check; each value stays empty when its key is absent.
            If RegistryKey IsNot Nothing Then
                SstEncoded = RegistryKey.GetValue("SST", "")
            End If

            RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\DEat")
            If RegistryKey IsNot Nothing Then
                EatEncoded = RegistryKey.GetValue("EAT", "")
            End If

            If RegistryKey IsNot Nothing Then RegistryKey.Close()

            ' IF THERE IS NO KEY OR NO COMPANY WE WILL ASSUME TREAL 30
            If MyKey = "" Or CompanyName = "" Then
                newkey = True
                'IF there is no trial date then start it.
                If Len(SstEncoded) = 0 Then
                    RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Sste")
                    RegistryKey.SetValue("SST", KeyValidationFunc.Encode(Now))
                    RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                    RegistryKey.SetValue("EAT", KeyValidationFunc.Encode(Now))
                    trialdt = Now
                    LongDt = Now
                ElseIf EatEncoded = Nothing Or Len(SstEncoded) = 0 Then
                    expired = True
                Else
                    trialdt = KeyValidationFunc.Decode(SstEncoded)
                    LongDt = KeyValidationFunc.Decode(EatEncoded)
                    If Not IsDate(LongDt) Or Not IsDate(trialdt) Then
                        expired = True
                    Else
                        ' The trial expires if the last-check date is earlier than the start date,
                        ' or later than the current time.
                        If LongDt < trialdt Then expired = True 'THEY ROLLED BACK THE CLOCK
                        If LongDt > Now Then expired = True 'THEY ROLLED BACK THE CLOCK
                    End If
                End If
                If expired = False Then
                    'MAKE SURE WE STORE THE LATEST DATE IN DETA
                    'I KNOW ITS CRUDE BUT LETS WAIT AND SEE WHAT HAPPENS WITH THE ORIGNAL VERSION
                    RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\DEat")
                    ' Moves the last-check date forward to now on every successful check, so a
                    ' later clock set before this moment counts as expired.
                    RegistryKey.SetValue("EAT", KeyValidationFunc.Encode(Now))
                    ' Days left is the number of days from today to the start date plus 30.
                    ' Example: a start 10 days ago gives 20, a start today gives 30, and a start
                    ' 31 days ago gives -1, which expires the trial.
                    daysleft = CInt(DateDiff("d", Now.Date, DateAdd(DateInterval.Day, 30, trialdt.Date)))
                    If Val(daysleft) < 0 Then expired = True
                End If

                ' An expired trial still allows access, but under the "Free Plan" status.
                If expired Then
                    SetLSLicenseKeyStatus(Me, "Free Plan")
                    AccessStart = True
                ElseIf newkey = True Then
                    Dim status As String
                    ' Zero and one day get wording of their own; any other count is shown as a
                    ' number of days remaining.
                    Select Case daysleft
                        Case 0
                            status = "Trial Plan, Expires Today"
                        Case 1
                            status = "Trial Plan, Expires Tomorrow"
                        Case Else
                            status = String.Format("Trial Plan, {0} Days Remaining.", daysleft)
                    End Select
                    SetLSLicenseKeyStatus(Me, status)
                    AccessStart = True
                Else
                    SetLSLicenseKeyStatus(Me, "Invalid.")
                End If
            Else
                Try
                    ' The validator gets the trimmed build date from the resources before
                    ' validating, so its checks can use it.
                    If MyKey.StartsWith("OMP") Then
                        licenseValidation = New LSPartialKeyValidation
                    Else
                        licenseValidation = New LSProKeyValidation
                    End If

                    licenseValidation.BuildDate = My.Resources.BuildDate.Trim
                    ' A valid key hides the license status item and its separator. The validator's
                    ' alert message, if any, replaces the empty status.
                    If licenseValidation.IsRegistrationValid(CompanyName, MyKey) Then
                        ToolStripLSProStatus.Visible = False
                        ToolStripSeparator3.Visible = False
                        AccessStart = True
                        If Not String.IsNullOrEmpty(licenseValidation.AlertMessage) Then
                            SetLSLicenseKeyStatus(Me, licenseValidation.AlertMessage)
                        End If
                    Else
                        ' An invalid key denies access unless the validator reports it as expired,
                        ' in which case the server still runs in the expired state.
                        If licenseValidation.IsExpired Then
                            expired = True
                            AccessStart = True
                        End If
                        SetLSLicenseKeyStatus(Me, licenseValidation.ErrorMessage)
                    End If
                Catch ex As Exception
                    SetLSLicenseKeyStatus(Me, ex.Message)
                End Try
            End If

            _isTrial = newkey
            _isExpired = expired

            ' Denied access stops the service through the menu handler, passing Nothing for sender
            ' and arguments, then uninstalls the service named in m_services(1, 0).
            If AccessStart = False Then
                ToolStripLSProStatus.Visible = True
                ToolStripSeparator1.Visible = True
                mnuServiceStop_Click(Nothing, Nothing)
                Service.UninstallService(m_services(1, 0))
            ElseIf expired Then
                ToolStripSeparator1.Visible = True
            End If
            Return AccessStart
        Catch ex As Exception
            Func.AppendFile("CheckVersionLicense", ex)
        End Try
    End Function
    ''' <summary>
    ''' Checks a trial key with an empty company name. A rejection or exception sets the status text
    ''' and shows the license status item; exceptions are also logged.
    ''' </summary>
    Private Function IsValidTrialKey(ByVal trialKey As String) As Boolean
        Dim objLVKeyValidation As New LSTrialKeyValidation
        Dim isRegKeyValid As Boolean = True

        Try
            If Not objLVKeyValidation.IsRegistrationValid("", trialKey) Then
                SetLSLicenseKeyStatus(Me, objLVKeyValidation.ErrorMessage)
                isRegKeyValid = False
            End If
        Catch ex As Exception
            OM.OMCommon.Func.AppendFile("IsValidTrialKey", ex)
            SetLSLicenseKeyStatus(Me, ex.Message)
            isRegKeyValid = False
        End Try

        If Not isRegKeyValid Then
            ToolStripLSProStatus.Visible = True
            ToolStripSeparator1.Visible = True
        End If
        Return isRegKeyValid
    End Function
    ''' <summary>
    ''' Overwrites the saved screen password with an empty string in the application's VB settings
    ''' store, then disables the menu item.
    ''' </summary>
    Private Sub ClearPasswordToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearPasswordToolStripMenuItem.Click
        SaveSetting(Application.ProductName, "Screen", "Passw", String.Empty)
        ClearPasswordToolStripMenuItem.Enabled = False
    End Sub
    ''' <summary>
    ''' Shows the database settings dialog; only an OK result refreshes the database caption.
    ''' </summary>
    Private Sub lnkSwitchDatabase_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSwitchDatabase.LinkClicked
        Dim dbSettings As New frmDatabaseSettings
        Try
            Me.Cursor = Cursors.WaitCursor

            If dbSettings.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                SetDBCaption()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Me.Cursor = Cursors.Default
        dbSettings = Nothing
    End Sub
    ''' <summary>
    ''' These menu items reuse the toolbar button handlers with Nothing for sender and arguments, so
    ''' those handlers must not depend on either.
    ''' </summary>
    Private Sub ServicesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ServicesToolStripMenuItem.Click
        btnServices_Click(Nothing, Nothing)
    End Sub
    Private Sub GroupsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupsToolStripMenuItem.Click
        btnGroups_Click(Nothing, Nothing)
    End Sub
    Private Sub UsersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UsersToolStripMenuItem.Click
        btnUsers_Click(Nothing, Nothing)
    End Sub
    Private Sub LinkServerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkServerToolStripMenuItem.Click
        btnLinkServer_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' The LDAP host can be edited only while AD authentication is checked.
    ''' </summary>
    Private Sub chkADAuthentication_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkADAuthentication.CheckedChanged
        txtLDAPHostName.Enabled = chkADAuthentication.Checked
    End Sub
#End Region

    ''' <summary>
    ''' Treats a port as busy if a TCP socket cannot bind to it on every IPv4 address and listen.
    ''' Any exception counts, including access denied as well as address in use. The socket is
    ''' closed in Finally, so a successful test does not keep holding the port.
    ''' </summary>
    Private Function CheckPortNumberBusy(ByVal portNumber As Integer) As Boolean
        Dim isPortNumberBusy As Boolean
        Dim ServerSocket As Socket = Nothing
        Try
            ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ServerSocket.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, portNumber))
            ServerSocket.Listen(1)

        Catch ex As Exception
            isPortNumberBusy = True
        Finally
            If ServerSocket IsNot Nothing Then
                ServerSocket.Close()
                ServerSocket.Dispose()
            End If
        End Try
        Return isPortNumberBusy
    End Function

    ''' <summary>
    ''' Opens the help page in the default browser.
    ''' </summary>
    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContentsToolStripMenuItem.Click
        Diagnostics.Process.Start("http://support.vendor.example/configuring-server-using-server-manager/")
    End Sub

#Region "Users"

    ''' <summary>
    ''' Changing the row count or group filter returns to page 1 before reloading, but only once
    ''' _meLoad is set.
    ''' </summary>
    Private Sub cboUserRows_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboUserRows.SelectedValueChanged
        If _meLoad Then
            _UsersPageIndex = 1
            LoadUsers()
        End If
    End Sub
    Private Sub cboGroupName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboGroupName.SelectedIndexChanged
        If _meLoad Then
            _UsersPageIndex = 1
            LoadUsers()
        End If
    End Sub
    Private Sub lstView_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lstView.ColumnClick
        SortingListView(lstView, e)
    End Sub
    ''' <summary>
    ''' Sorts the list by the clicked column and marks the sorted header with "&gt; " for ascending
    ''' or "&lt; " for descending. Clicking the same ascending column switches to descending; any
    ''' other click sorts ascending. Example: clicking Name shows "&gt; Name", clicking it again
    ''' shows "&lt; Name", and clicking Email turns the header back into "Name" and shows "&gt;
    ''' Email".
    ''' </summary>
    Private Sub SortingListView(ByVal lst As ListView, ByVal e As System.Windows.Forms.ColumnClickEventArgs)
        Dim newSortingColumn As ColumnHeader = lst.Columns(e.Column)
        Dim newSortOrder As SortOrder

        If m_SortingColumn Is Nothing Then
            newSortOrder = SortOrder.Ascending
        Else
            If newSortingColumn.Equals(m_SortingColumn) Then
                If m_SortingColumn.Text.StartsWith("> ") Then
                    newSortOrder = SortOrder.Descending
                Else
                    newSortOrder = SortOrder.Ascending
                End If
            Else
                newSortOrder = SortOrder.Ascending
            End If
            ' Strips the two-character marker from the previous header; this relies on
            ' m_SortingColumn always carrying a marker, which holds because only this method sets
            ' it.
            m_SortingColumn.Text = m_SortingColumn.Text.Substring(2)
        End If

        m_SortingColumn = newSortingColumn
        If newSortOrder = SortOrder.Ascending Then
            m_SortingColumn.Text = "> " & m_SortingColumn.Text
        Else
            m_SortingColumn.Text = "< " & m_SortingColumn.Text
        End If

        ' A new comparer for the column and direction is assigned, and Sort re-orders the existing
        ' items without reloading them.
        lst.ListViewItemSorter = New ListViewComparer(e.Column, newSortOrder)
        lst.Sort()
    End Sub
    Private Sub txtUserDisplayName_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUserDisplayName.KeyDown
        ' Pressing Enter in the name filter searches from page 1.
        If e.KeyCode = Keys.Enter Then
            _UsersPageIndex = 1
            LoadUsers()
        End If
    End Sub
    Private Sub picFirst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picFirst.Click
        _UsersPageIndex = 1
        LoadUsers()
    End Sub
    ''' <summary>
    ''' Previous and next change the page index by one; LoadUsers reads the new index.
    ''' </summary>
    Private Sub picPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picPrevious.Click
        _UsersPageIndex -= 1
        LoadUsers()
    End Sub
    Private Sub picNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picNext.Click
        _UsersPageIndex += 1
        LoadUsers()
    End Sub
    ''' <summary>
    ''' Jumps to the page total recorded for the list, which is 0 from the constructor until it is
    ''' updated.
    ''' </summary>
    Private Sub picLast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picLast.Click
        _UsersPageIndex = _UsersTotalPages
        LoadUsers()
    End Sub
#End Region

#Region "Client Update"

    ''' <summary>
    ''' Upload is possible only when a file path is entered.
    ''' </summary>
    Private Sub txtUpdateClientPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUpdateClientPath.TextChanged
        btnUpdateClient.Enabled = Not String.IsNullOrEmpty(txtUpdateClientPath.Text)
    End Sub
    ''' <summary>
    ''' Deletes earlier zips for the same client from ClientUpdates. The client is the second
    ''' underscore-separated part of the file name. Example: for "Client_Desk_2.zip" the client is
    ''' "Desk", so "Client_Desk_1.zip" is removed and "Client_Web_1.zip" is kept. A file with only
    ''' two parts, such as "Client_Desk.zip", is never matched. The file named latestFile is removed
    ''' too unless deleteLatestFile is False. Errors are logged.
    ''' </summary>
    Private Sub DeletePrevUpdateFile(ByVal latestFile As String, Optional ByVal deleteLatestFile As Boolean = True)
        Try
            Dim latestParts As String() = Path.GetFileNameWithoutExtension(latestFile).Split("_"c)
            If latestParts.Length < 2 Then Exit Sub

            Dim fileParts As String()
            Dim clientName As String = latestParts(1)

            If Not Directory.Exists(_clientUpdatesPath) Then Exit Sub

            Dim dirInfo As New DirectoryInfo(_clientUpdatesPath)
            For Each updateFile As FileInfo In dirInfo.GetFiles("*.zip")
                fileParts = updateFile.Name.Split("_"c)
                ' Name comparisons are case-sensitive.
                If fileParts.Length > 2 AndAlso fileParts(1).Equals(clientName) Then
                    If Not updateFile.Name.Equals(latestFile) OrElse deleteLatestFile Then
                        updateFile.Delete()
                    End If
                End If
            Next
        Catch ex As Exception
            Func.AppendFile("DeletePrevUpdateFile", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a file name not yet used in ClientUpdates. If the name is taken, any trailing "(n)"
    ''' is stripped and counters 1, 2, ... are tried. Example: if "a.zip" and "a(1).zip" exist, the
    ''' result is "a(2).zip". After 50 attempts, a timestamp is used in place of the counter,
    ''' repeating until a free name is found.
    ''' </summary>
    Private Function GetExactFilename(ByVal filename As String) As String
        Dim counter As Short = 0
        Dim baseName, extension As String
        Dim newFileName As String = filename
        Dim folderPath As String = _clientUpdatesPath
        Dim fullPath As String = Path.Combine(folderPath, filename)

        baseName = Path.GetFileNameWithoutExtension(fullPath)
        extension = Path.GetExtension(fullPath)

        If File.Exists(fullPath) Then
            ' Only a "(digits)" suffix at the very end of the base name is removed, so "a(3)"
            ' restarts numbering from "a(1)".
            Dim nameMatch As Match = Regex.Match(baseName, "^(?<Filename>.*)\((?<Number>\d*)\)$", RegexOptions.IgnoreCase)
            If nameMatch.Success Then
                baseName = nameMatch.Groups("Filename").Value
            End If
            Do
                counter += 1
                If counter > 50 Then
                    newFileName = String.Format("{0}({1}){2}", baseName, Now.ToString("yyyyMMddhhmmss"), extension)
                Else
                    newFileName = String.Format("{0}({1}){2}", baseName, counter, extension)
                End If
            Loop While File.Exists(Path.Combine(folderPath, newFileName))
        End If

        filename = newFileName
        Return filename
    End Function
#End Region

    ''' <summary>
    ''' The search button starts the user list again from page 1.
    ''' </summary>
    Private Sub lblSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        _UsersPageIndex = 1
        LoadUsers()
    End Sub
    ''' <summary>
    ''' The button is disabled while saving to block repeat clicks, and is re-enabled after the Try
    ''' because any error is logged there.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Me.Cursor = Cursors.WaitCursor
        btnSave.Enabled = False
        Try
            If SaveSettings() Then
                modCommon.ShowRestartMessage()
            End If
        Catch ex As Exception
            Func.AppendFile("btnSave_Click", ex)
        End Try
        btnSave.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Same save flow, but a successful save restarts the service directly instead of asking the
    ''' user.
    ''' </summary>
    Private Sub btnLSSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLSSave.Click
        Me.Cursor = Cursors.WaitCursor
        btnLSSave.Enabled = False
        Try
            If SaveSettings() Then
                RestartLSservice()
            End If
        Catch ex As Exception
            Func.AppendFile("btnLSSave_Click", ex)
        End Try
        btnLSSave.Enabled = True
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub btnUpdateClientBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateClientBrowse.Click
        Dim dlg As New OpenFileDialog
        dlg.Filter = "Zip files(*.zip)|*.zip"
        If dlg.ShowDialog = DialogResult.OK Then
            txtUpdateClientPath.Text = dlg.FileName
        End If
        dlg = Nothing
    End Sub
    ''' <summary>
    ''' Uploads a client update. The source is checked first, then the folder is created if needed.
    ''' Older zips for the same client and any same-named file are removed, the zip is copied in,
    ''' its version is saved, and the web API is told the update's base name.
    ''' </summary>
    Private Sub btnUpdateClient_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateClient.Click
        Dim sourceFile As String = txtUpdateClientPath.Text
        Try
            btnUpdateClient.Enabled = False
            If String.IsNullOrEmpty(sourceFile) OrElse Not File.Exists(sourceFile) Then
                MsgBox("File is required!")
                txtUpdateClientPath.Focus()
                Exit Sub
            End If

            btnUpdateClient.Enabled = False
            Cursor.Current = Cursors.WaitCursor

            If Not Directory.Exists(_clientUpdatesPath) Then
                Directory.CreateDirectory(_clientUpdatesPath)
            End If

            Dim fileName As String = Path.GetFileName(sourceFile)
            Dim destinationFile As String = Path.Combine(_clientUpdatesPath, fileName)

            ' Errors while deleting are only logged. If the destination file remains, File.Copy
            ' without overwrite then throws, and the outer handler shows the error.
            Try
                DeletePrevUpdateFile(fileName, True)
                If File.Exists(destinationFile) Then
                    File.Delete(destinationFile)
                End If
            Catch ex As Exception
                Func.AppendFile("btnUpdateClient_Click-DeleteFile", ex)
            End Try

            File.Copy(sourceFile, destinationFile)
            SaveClientVersionFromFile(destinationFile)
            WebAPIClient.UpdateClient(Path.GetFileNameWithoutExtension(fileName))
        Catch ex As Exception
            Func.AppendFile("btnUpdateClient_Click", ex)
            MsgBox(ex.Message)
        Finally
            ' Finally also runs after the early Exit Sub. Clearing the path raises TextChanged,
            ' which disables the button again right after it is enabled here.
            btnUpdateClient.Enabled = True
            Cursor.Current = Cursors.Default
            txtUpdateClientPath.Text = String.Empty
        End Try
    End Sub

#Region "SSL"

    ''' <summary>
    ''' Loads the SSL flag from the company's "US" setting through CBool, where a missing or empty
    ''' value means False. The certificate comes from "ST"; when that setting is missing, the
    ''' previous WebBrowserSSLCertificate is kept.
    ''' </summary>
    Private Sub LoadSSLStatusVariable()
        Dim isSSL As Boolean
        Dim objSettings As OM.OMLSDB.DTO.Settings = gLS.GetSettings(COMPANY_ID, "US")
        If objSettings IsNot Nothing AndAlso Not String.IsNullOrEmpty(objSettings.Value) Then
            isSSL = CBool(objSettings.Value)
        End If
        IsWebBrowserSSL = isSSL

        objSettings = gLS.GetSettings(COMPANY_ID, "ST")
        If objSettings IsNot Nothing AndAlso Not String.IsNullOrEmpty(objSettings.Value) Then
            WebBrowserSSLCertificate = objSettings.Value
        End If
    End Sub
    ''' <summary>
    ''' Sets the disabled SSL look first, then replaces it when IsWebBrowserSSL is set. The links
    ''' keep a literal "[servername]" placeholder that RedirectUrl fills in. Example: with no
    ''' WebPort option the port is 14123, and with SSL enabled and no SSLWebPort option the links
    ''' use https on 14123.
    ''' </summary>
    Private Sub LoadSSLStatus()
        Dim webPort As Integer = CInt(ConfigOpt.GetOption("WebPort", CStr(14123)))
        Dim serverName As String = ""
        Dim protocol As String = "http"

        lblSSLStatus.Text = "SSL Disabled"
        picSSL.Image = My.Resources.lock_open
        lblSSLStatus.ForeColor = Color.Gray
        ResetSSLStatus()
        btnSSLConfigure.Text = "Enable"
        serverName = "servername"

        If IsWebBrowserSSL Then
            protocol = "https"
            lblSSLStatus.Text = "SSL Enabled"
            lblSSLStatus.ForeColor = Color.Green
            picSSL.Image = My.Resources.lock
            btnSSLConfigure.Text = "Disable"

            Dim objSettings As New OM.OMLSDB.DTO.Settings
            objSettings = gLS.GetSettings("SE")
            If objSettings IsNot Nothing AndAlso Not String.IsNullOrEmpty(objSettings.Value) Then
                ' A stored SSL error value is passed on so its status can be shown.
                SetSSLErrorStatus(objSettings.Value)
            End If
            webPort = CInt(ConfigOpt.GetOption("SSLWebPort", CStr(webPort)))
        End If

        lnkADMIN.Text = String.Format("{0}://[{1}]:{2}/admin/index.html", protocol, serverName, webPort)
        lnkOMBRO.Text = String.Format("{0}://[{1}]:{2}/ombro/index.html", protocol, serverName, webPort)
        RefreshStatusText()
    End Sub
    Private Sub RedirectUrl(ByVal url As String)
        Dim serverIP As String = "localhost"
        serverIP = ConfigOpt.GetOption("WebIP", serverIP)
        url = url.Replace("[servername]", serverIP)
        Diagnostics.Process.Start(url)
    End Sub
    ''' <summary>
    ''' Both links open their own displayed text, so the URL is whatever LoadSSLStatus last wrote.
    ''' </summary>
    Private Sub lnkADMIN_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkADMIN.LinkClicked
        Dim url As String = lnkADMIN.Text
        If Not String.IsNullOrEmpty(url) Then
            RedirectUrl(url)
        End If
    End Sub
    Private Sub lnkOMBRO_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkOMBRO.LinkClicked
        Dim url As String = lnkOMBRO.Text
        If Not String.IsNullOrEmpty(url) Then
            RedirectUrl(url)
        End If
    End Sub
#End Region
End Class
