Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient
Imports OM.OMLSDB.DAL

''' <summary>The program's shared state: the server database, the company and the data folders.</summary>
Public Module modCommon

    Public gLS As LSRepository
    Public COMPANY_ID As Long
    Public PHOTO_PATH As String
    Public PHOTO_SMALL_PATH As String
    Public OFFLINE_PATH As String
    Public PLUGIN_PATH As String
    Public TEMP_PATH As String = Path.GetTempPath()

    Public Sub CreateDir(dir As String)
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
    End Sub

    ''' <summary>
    ''' Opens the server database the DatabaseType option names: D the built-in SQLite file
    ''' OMLS.db3 in the application folder, S SQL Server, M MySQL/MariaDB.
    ''' </summary>
    Public Sub OpenDBConnection()
        Try
            Select Case ConfigOpt.GetOption("DatabaseType", "D")
                Case "S"
                    Dim csb As New SqlConnectionStringBuilder With {
                        .DataSource = ConfigOpt.GetOption("SQLConnection", ""),
                        .InitialCatalog = ConfigOpt.GetOption("Database", ""),
                        .UserID = ConfigOpt.GetOption("Username", ""),
                        .Password = DecryptStr(ConfigOpt.GetOption("Passw", ""), "OM"),
                        .IntegratedSecurity = False,
                        .MultipleActiveResultSets = True}
                    gLS = New LSRepository("S", csb.ToString())
                Case "M"
                    Dim csb As New MySqlConnectionStringBuilder
                    Dim parts As String() = ConfigOpt.GetOption("MySQLConnection", "").Split(":"c)
                    csb.Add("server", parts(0))
                    If parts.Length > 1 Then csb.Add("port", parts(1))
                    csb.Add("database", ConfigOpt.GetOption("MySQLDatabase", ""))
                    csb.Add("uid", ConfigOpt.GetOption("MySQLUsername", ""))
                    csb.Add("PASSWORD", DecryptStr(ConfigOpt.GetOption("MySQLPassw", ""), "OM"))
                    gLS = New LSRepository("M", csb.ConnectionString)
                Case Else
                    gLS = New LSRepository("D", Path.Combine(My.Application.Info.DirectoryPath, "OMLS.db3"))
            End Select
        Catch ex As Exception
            Func.AppendFile("OpenDBConnection", ex)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Server Manager")
        End Try
    End Sub

    ''' <summary>Closes the current database connection before another is opened.</summary>
    Public Sub ClearDbCompiledModelCache()
        If gLS IsNot Nothing Then gLS.Close()
        gLS = Nothing
    End Sub

    Public Sub ShowRestartMessage()
        MsgBox("Please restart Server Manager for the changes to take effect.", MsgBoxStyle.Information, "Server Manager")
    End Sub

    Public Function ToVersionString(v As Version) As String
        Return v.ToString()
    End Function

    ''' <summary>Makes the embedded browser render as the newest installed engine (per-user feature key).</summary>
    Public Sub WebBrowserVersionEmulation()
        Try
            Using key = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
                key.SetValue(Path.GetFileName(Application.ExecutablePath), 11001, RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
            Func.AppendFile("WebBrowserVersionEmulation", ex)
        End Try
    End Sub

    Public Sub ControlDoubleBuffered(ctl As Control, enabled As Boolean)
        GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(ctl, enabled, Nothing)
    End Sub

End Module
