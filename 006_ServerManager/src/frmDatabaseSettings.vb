' Lets the user choose the default database, SQL Server or MySQL, and edit the chosen provider's
' host, database, user and password, loading them from ConfigOpt on open and on reset. Each
' provider's test link and the save button first check the required fields. They then build a
' provider-specific connection string and try to open a connection through the shared
' CheckDBConnection. Save writes a provider's settings only after a connection with them succeeds,
' and then stores the type code "D", "S" or "M". Each text box's Tag holds the last loaded or
' saved value, so save can tell whether anything changed and whether to clear the cache, reconnect
' and ask for a restart.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Public Class frmDatabaseSettings

    Private Sub frmDatabaseSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadClientSettings()
    End Sub

    ''' <summary>
    ''' Each radio handler calls this first, so at most the checked radio's group ends up enabled;
    ''' choosing the default leaves both groups disabled.
    ''' </summary>
    Private Sub DisableDBGroupPanel()
        gbSQLServer.Enabled = False
        gbMySQLServer.Enabled = False
    End Sub

    Private Sub rdoSQLServer_CheckedChanged(sender As Object, e As EventArgs) Handles rdoSQLServer.CheckedChanged
        DisableDBGroupPanel()
        gbSQLServer.Enabled = rdoSQLServer.Checked
        ' The handler also fires for the radio that is being unchecked, so focus moves only for
        ' the one that became checked.
        If rdoSQLServer.Checked Then txtSQLConn.Focus()
    End Sub

    Private Sub rdoDefaultServer_CheckedChanged(sender As Object, e As EventArgs) Handles rdoDefaultServer.CheckedChanged
        DisableDBGroupPanel()
    End Sub

    Private Sub rdoMySQLServer_CheckedChanged(sender As Object, e As EventArgs) Handles rdoMySQLServer.CheckedChanged
        DisableDBGroupPanel()
        gbMySQLServer.Enabled = rdoMySQLServer.Checked
        If rdoMySQLServer.Checked Then txtMySQLServer.Focus()
    End Sub

    Private Sub lblTestConnection_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblTestConnection.LinkClicked
        ' The link is disabled while the test runs and is re-enabled afterwards, whether or not
        ' validation passed.
        lblTestConnection.Enabled = False
        If ValidateDBConfig() Then
            CheckDBConnection(txtSQLConn.Text, txtDatabase.Text, txtUsername.Text, txtPassw.Text, True)
        End If
        lblTestConnection.Tag = ""
        lblTestConnection.Enabled = True
    End Sub

    Private Sub lblMySQLTestConnection_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblMySQLTestConnection.LinkClicked
        lblMySQLTestConnection.Enabled = False
        If ValidateMySQLDBConfig() Then
            CheckMySQLDBConnection(txtMySQLServer.Text, txtMySQLDatabase.Text, txtMySQLUsername.Text, txtMySQLPassword.Text, True)
        End If
        lblMySQLTestConnection.Enabled = True
    End Sub

    ''' <summary>
    ''' Checks server, database and user name in that order, treating whitespace-only text as blank;
    ''' it shows a message and focuses the first blank field. The password may be empty. When a
    ''' check fails no Return runs, so the function yields False by default.
    ''' </summary>
    Private Function ValidateDBConfig() As Boolean
        If Trim(txtSQLConn.Text).Length = 0 Then
            MsgBox("SQL Server is required!")
            txtSQLConn.Focus()
        ElseIf Trim(txtDatabase.Text).Length = 0 Then
            MsgBox("Database is required!")
            txtDatabase.Focus()
        ElseIf Trim(txtUsername.Text).Length = 0 Then
            MsgBox("Username is required!")
            txtUsername.Focus()
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same rules as ValidateDBConfig, applied to the MySQL fields.
    ''' </summary>
    Private Function ValidateMySQLDBConfig() As Boolean
        If Trim(txtMySQLServer.Text).Length = 0 Then
            MsgBox("MySQL Server is required!")
            txtMySQLServer.Focus()
        ElseIf Trim(txtMySQLDatabase.Text).Length = 0 Then
            MsgBox("MySQL Database is required!")
            txtMySQLDatabase.Focus()
        ElseIf Trim(txtMySQLUsername.Text).Length = 0 Then
            MsgBox("MySQL Username is required!")
            txtMySQLUsername.Focus()
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' IntegratedSecurity is off so the given user and password are used for login, and multiple
    ''' active result sets are allowed on the connection.
    ''' </summary>
    Private Function SqlServerConnectionString(HostName As String, DataBase As String, UserName As String, PassWord As String) As String
        Dim csb As New SqlConnectionStringBuilder
        With csb
            .DataSource = HostName
            .InitialCatalog = DataBase
            .UserID = UserName
            .Password = PassWord
            .IntegratedSecurity = False
            .MultipleActiveResultSets = True
        End With
        Return csb.ToString
    End Function

    Private Function MySQLServerConnectionString(HostName As String, DataBase As String, UserName As String, PassWord As String) As String
        Dim csb As New MySqlConnectionStringBuilder
        ' A host of "db1:3307" gives server "db1" and port "3307". A host with no colon sets only
        ' the server, so the provider's default port applies. Text after a second colon is
        ' ignored.
        Dim parts As String() = HostName.Split(":"c)
        csb.Add("server", parts(0))
        If parts.Length > 1 Then
            csb.Add("port", parts(1))
        End If
        csb.Add("database", DataBase)
        csb.Add("uid", UserName)
        csb.Add("PASSWORD", PassWord)
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' SQL Server overload: builds the string from the form fields and passes type "S" to the
    ''' shared checker.
    ''' </summary>
    Public Function CheckDBConnection(sqlConn As String, dbName As String, uName As String, passW As String, isShowSuccessMessage As Boolean) As Boolean
        Return CheckDBConnection("S", SqlServerConnectionString(sqlConn, dbName, uName, passW), isShowSuccessMessage)
    End Function

    ''' <summary>
    ''' MySQL overload: the host may carry a ":port" suffix, and type "M" is passed to the shared
    ''' checker.
    ''' </summary>
    Public Function CheckMySQLDBConnection(sqlConn As String, dbName As String, uName As String, passW As String, isShowSuccessMessage As Boolean) As Boolean
        Return CheckDBConnection("M", MySQLServerConnectionString(sqlConn, dbName, uName, passW), isShowSuccessMessage)
    End Function

    ''' <summary>
    ''' Opens and closes a single connection, using MySQL for "M" and SQL Server for any other code.
    ''' Returns True only if Open succeeded. The success message appears only when asked for, while
    ''' failure messages are always shown.
    ''' </summary>
    Public Function CheckDBConnection(dbType As String, connectionString As String, isShowSuccessMessage As Boolean) As Boolean
        Try
            Dim sqlErr As String = String.Empty
            Dim isSuceeded As Boolean
            Try
                If dbType.Equals("M") Then
                    Using sqlConn As New MySqlConnection(connectionString)
                        sqlConn.Open()
                        isSuceeded = True
                        sqlConn.Close()
                    End Using
                Else
                    Using sqlConn As New SqlConnection(connectionString)
                        sqlConn.Open()
                        isSuceeded = True
                        sqlConn.Close()
                    End Using
                End If
            Catch sqlExcept As SqlException
                ' Only SqlException is handled here. A MySQL failure or any other error reaches
                ' the outer Catch, which shows the message as critical, adding the inner message
                ' when there is one. The function then returns False by default.
                Select Case sqlExcept.Number
                    Case 4060 ' invalid database
                        sqlErr = "Invalid Database"
                    Case 18456 ' login failed, invalid username, password
                        sqlErr = "Login Failed"
                    Case Else
                        sqlErr = sqlExcept.Message
                End Select
            End Try

            ' When a SqlException was caught, sqlErr holds either a short text for the two known
            ' numbers or the exception's own message.
            If isSuceeded Then
                If isShowSuccessMessage Then
                    MsgBox("Test Connection Succeeded.", MsgBoxStyle.Information, "Server Manager")
                End If
            ElseIf Not String.IsNullOrEmpty(sqlErr) Then
                MsgBox(sqlErr, MsgBoxStyle.Information, "Server Manager")
            End If
            Return isSuceeded
        Catch ex As Exception
            Dim errMsg = ex.Message
            If ex.InnerException IsNot Nothing Then errMsg &= vbCrLf & ex.InnerException.Message
            MsgBox(errMsg, MsgBoxStyle.Critical, "Server Manager")
        End Try
    End Function

    ''' <summary>
    ''' Fills the form from stored options and copies each value into its box's Tag, which save uses
    ''' as the baseline for change detection. Passwords are stored encrypted and are decrypted here
    ''' with the same key that save uses to encrypt them.
    ''' </summary>
    Private Sub LoadClientSettings()
        'db-related
        rdoDefaultServer.Checked = False
        ' All radios are cleared first so that a known type code leaves exactly one checked, while
        ' an unknown code leaves none checked. Setting Checked fires the CheckedChanged handlers,
        ' which enable the matching group.
        rdoSQLServer.Checked = False
        rdoMySQLServer.Checked = False

        Select Case ConfigOpt.GetOption("DatabaseType", "D")
            Case "D"
                rdoDefaultServer.Checked = True
            Case "S"
                rdoSQLServer.Checked = True
            Case "M"
                rdoMySQLServer.Checked = True
        End Select

        txtSQLConn.Text = ConfigOpt.GetOption("SQLConnection", "")
        txtSQLConn.Tag = txtSQLConn.Text

        txtDatabase.Text = ConfigOpt.GetOption("Database", "")
        txtDatabase.Tag = txtDatabase.Text

        txtUsername.Text = ConfigOpt.GetOption("Username", "")
        txtUsername.Tag = txtUsername.Text

        txtPassw.Text = DecryptStr(ConfigOpt.GetOption("Passw", ""), "OM")
        txtPassw.Tag = txtPassw.Text

        txtMySQLServer.Text = ConfigOpt.GetOption("MySQLConnection", "")
        txtMySQLServer.Tag = txtMySQLServer.Text

        txtMySQLDatabase.Text = ConfigOpt.GetOption("MySQLDatabase", "")
        txtMySQLDatabase.Tag = txtMySQLDatabase.Text

        txtMySQLUsername.Text = ConfigOpt.GetOption("MySQLUsername", "")
        txtMySQLUsername.Tag = txtMySQLUsername.Text

        txtMySQLPassword.Text = DecryptStr(ConfigOpt.GetOption("MySQLPassw", ""), "OM")
        txtMySQLPassword.Tag = txtMySQLPassword.Text
    End Sub

    ''' <summary>
    ''' Every Exit Sub below still runs the Finally block, which re-enables the button and stores
    ''' the options. The form closes only when isSaveSuceeded is True.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim isSaveSuceeded As Boolean
        Dim isSqlChanged As Boolean

        Try
            btnSave.Enabled = False

            Dim dbType As String = "D"
            ' The type stored before this save, compared later to detect a switch of provider.
            Dim currentDbType = ConfigOpt.GetOption("DatabaseType", "D")
            If rdoSQLServer.Checked Then dbType = "S"
            If rdoMySQLServer.Checked Then dbType = "M"

            Select Case dbType
                Case "S"
                    If Not ValidateDBConfig() Then Exit Sub

                    ' A changed type, or any box whose text differs from its Tag, marks the
                    ' settings as changed. Once one difference is found, the remaining comparisons
                    ' are skipped.
                    If currentDbType <> dbType Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtSQLConn.Text <> txtSQLConn.Tag Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtDatabase.Text <> txtDatabase.Tag Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtUsername.Text <> txtUsername.Tag Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtPassw.Text <> txtPassw.Tag Then isSqlChanged = True

                    ' Settings are written only after a connection with them opens. On failure the
                    ' old options stay, the checker shows the error, and the form stays open.
                    isSaveSuceeded = CheckDBConnection(txtSQLConn.Text, txtDatabase.Text, txtUsername.Text, txtPassw.Text, False)
                    If Not isSaveSuceeded Then Exit Sub

                    ConfigOpt.SetOption("SQLConnection", txtSQLConn.Text)
                    ConfigOpt.SetOption("Database", txtDatabase.Text)
                    ConfigOpt.SetOption("Username", txtUsername.Text)
                    ConfigOpt.SetOption("Passw", EncryptStr(txtPassw.Text, "OM"))
                    ' Tags take the saved values, so saving again without edits counts as
                    ' unchanged.
                    txtSQLConn.Tag = txtSQLConn.Text
                    txtDatabase.Tag = txtDatabase.Text
                    txtUsername.Tag = txtUsername.Text
                    txtPassw.Tag = txtPassw.Text
                Case "M"
                    If Not ValidateMySQLDBConfig() Then Exit Sub

                    If currentDbType <> dbType Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtMySQLServer.Text <> txtMySQLServer.Tag Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtMySQLDatabase.Text <> txtMySQLDatabase.Tag Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtMySQLUsername.Text <> txtMySQLUsername.Tag Then isSqlChanged = True
                    If Not isSqlChanged AndAlso txtMySQLPassword.Text <> txtMySQLPassword.Tag Then isSqlChanged = True

                    isSaveSuceeded = CheckMySQLDBConnection(txtMySQLServer.Text, txtMySQLDatabase.Text, txtMySQLUsername.Text, txtMySQLPassword.Text, False)
                    If Not isSaveSuceeded Then Exit Sub

                    ConfigOpt.SetOption("MySQLConnection", txtMySQLServer.Text)
                    ConfigOpt.SetOption("MySQLDatabase", txtMySQLDatabase.Text)
                    ConfigOpt.SetOption("MySQLUsername", txtMySQLUsername.Text)
                    ConfigOpt.SetOption("MySQLPassw", EncryptStr(txtMySQLPassword.Text, "OM"))
                    txtMySQLServer.Tag = txtMySQLServer.Text
                    txtMySQLDatabase.Tag = txtMySQLDatabase.Text
                    txtMySQLUsername.Tag = txtMySQLUsername.Text
                    txtMySQLPassword.Tag = txtMySQLPassword.Text
                ' The default type has no fields to validate or test, so it always counts as
                ' saved.
                Case Else
                    isSaveSuceeded = True
            End Select

            ' The type code is stored on every path that reaches here, including the default.
            ConfigOpt.SetOption("DatabaseType", dbType)
            ConfigOpt.Store()

            ' A change of database type, or of the chosen provider's connection settings, clears
            ' the cache, reconnects and asks for a restart.
            If currentDbType <> dbType OrElse isSqlChanged Then
                ClearDbCompiledModelCache()
                OpenDBConnection()
                ShowRestartMessage()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            btnSave.Enabled = True
            ' Store runs again here so that it also happens after an early Exit Sub or an
            ' exception.
            ConfigOpt.Store()

            If isSaveSuceeded Then
                DialogResult = DialogResult.OK
                Me.Close()
            End If
        End Try
    End Sub

    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnReset.Click
        ' Reloads the stored options, discarding unsaved edits and resetting every Tag baseline.
        LoadClientSettings()
    End Sub

    Private Sub btnCancel1_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
