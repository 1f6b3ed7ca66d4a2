Imports OM.Common

''' <summary>
''' Flat values are read from the key under HKCU\SOFTWARE\vb and vba program settings named by
''' PRODUCT_EXE_NAME. Sectioned values go through GetSetting and SaveSetting under the
''' RegistryKeyword.PRIVORIO app name.
''' </summary>
Friend NotInheritable Class RegistryHelper

    Private Shared ReadOnly _currentUserRegKey As String = "SOFTWARE\vb and vba program settings"
    Private Shared ReadOnly _privorioRegKey As String = "SOFTWARE\vb and vba program settings\" & PRODUCT_EXE_NAME
    Private Shared ReadOnly _currentVersionRegKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"

    ''' <summary>
    ''' Migration errors are logged and never reach the caller. After the first successful run the
    ''' flat values are deleted, so later runs copy nothing.
    ''' </summary>
    Public Shared Sub Init()
        Try
            MoveToSectionRegistry()
        Catch ex As Exception
            OM.Common.Func.LogData("RegistryHelper-Init: ", ex)
        End Try
    End Sub

#Region "FUNCTIONS"

    ''' <summary>
    ''' Every value is read before any write or delete. Values that are False, zero or empty are not
    ''' copied, but they are still deleted.
    ''' </summary>
    Private Shared Sub MoveToSectionRegistry()
        Try
            'Get value

            Dim savePassword As Boolean = CBool(ExGetValue(RegistryKeyword.SavePassword, False))
            ''server
            Dim linkserverUsername As String = CStr(GetValue(RegistryKeyword.LinkserverUsername))
            Dim linkserverPassword As String = CStr(GetValue(RegistryKeyword.LinkserverPassword))
            Dim linkserverIp As String = CStr(GetValue(RegistryKeyword.LinkserverIP))
            ''connect to own servv
            Dim previous_OutputMes As Long = CLng(ExGetValue(RegistryKeyword.Previous_PrivoRio, 0))
            ''screen
            Dim mainWidth As String = CStr(GetValue(RegistryKeyword.MainWidth))
            Dim mainHeight As String = CStr(GetValue(RegistryKeyword.MainHeight))
            Dim defaultLocationX As String = CStr(GetValue(RegistryKeyword.MainLocationX))
            Dim defaultLocationY As String = CStr(GetValue(RegistryKeyword.MainLocationY))
            Dim defaultViewWidth As String = CStr(GetValue(RegistryKeyword.DefaultViewWidth))
            ''Setting
            Dim userID As Long = CLng(ExGetValue(RegistryKeyword.UserID, 0))
            Dim showTools As Boolean = CBool(ExGetValue(RegistryKeyword.ShowTools, False))
            ' move to Section Registry
            If savePassword Then
                ' Section values are stored as strings, so True is saved as "True" and read back
                ' with CBool.
                SetValue("Security", RegistryKeyword.SavePassword, savePassword)
            End If
            ''server
            If Not String.IsNullOrEmpty(linkserverUsername) Then
                SetValue("Security", RegistryKeyword.LinkserverUsername, linkserverUsername)
            End If
            If Not String.IsNullOrEmpty(linkserverPassword) Then
                SetValue("Security", RegistryKeyword.LinkserverPassword, linkserverPassword)
            End If
            If Not String.IsNullOrEmpty(linkserverIp) Then
                SetValue("Security", RegistryKeyword.LinkserverIP, linkserverIp)
            End If
            ''connect to own servv
            If previous_OutputMes > 0 Then
                SetValue("Previous", RegistryKeyword.Previous_PrivoRio, previous_OutputMes)
            End If
            ''screen
            If Not String.IsNullOrEmpty(mainWidth) Then
                SetValue("Screen", RegistryKeyword.MainWidth, mainWidth)
            End If
            If Not String.IsNullOrEmpty(mainHeight) Then
                SetValue("Screen", RegistryKeyword.MainHeight, mainHeight)
            End If
            If Not String.IsNullOrEmpty(defaultLocationX) Then
                SetValue("Screen", RegistryKeyword.MainLocationX, defaultLocationX)
            End If
            If Not String.IsNullOrEmpty(defaultLocationY) Then
                SetValue("Screen", RegistryKeyword.MainLocationY, defaultLocationY)
            End If
            If Not String.IsNullOrEmpty(defaultViewWidth) Then
                SetValue("Screen", RegistryKeyword.DefaultViewWidth, defaultViewWidth)
            End If
            ''Setting
            If userID > 0 Then
                SetValue("Settings", RegistryKeyword.UserID, userID)
            End If
            If showTools Then
                SetValue("Settings", RegistryKeyword.ShowTools, showTools)
            End If

            'Delete Value'
            DeleteValue(RegistryKeyword.SavePassword)
            ''server
            DeleteValue(RegistryKeyword.LinkserverUsername)
            DeleteValue(RegistryKeyword.LinkserverPassword)
            DeleteValue(RegistryKeyword.LinkserverIP)
            ''connect to own servv
            DeleteValue(RegistryKeyword.Previous_PrivoRio)
            ''screen
            DeleteValue(RegistryKeyword.MainWidth)
            DeleteValue(RegistryKeyword.MainHeight)
            DeleteValue(RegistryKeyword.MainLocationX)
            DeleteValue(RegistryKeyword.MainLocationY)
            DeleteValue(RegistryKeyword.DefaultViewWidth)
            ''Setting
            DeleteValue(RegistryKeyword.UserID)
            DeleteValue(RegistryKeyword.ShowTools)
        Catch ex As Exception
            OM.Common.Func.LogData("RegistryHelper-Init: ", ex)
        End Try

    End Sub

#Region "Default registry key"

    ''' <summary>
    ''' The key is opened for writing even though it is only read. If the key is missing, the call
    ''' fails inside Try and the function returns Nothing.
    ''' </summary>
    Public Shared Function GetValue(ByVal registryEnum As RegistryEnum, ByVal name As String) As Object
        Try
            Dim regKey As String = GetRegistryKey(registryEnum)
            Using regBase = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKey, True)
                Return regBase.GetValue(name)
            End Using
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function GetValue(ByVal name As String) As Object
        Try
            Using regBase = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(_privorioRegKey, True)
                Return regBase.GetValue(name)
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' A missing value gives "", not Nothing.
    ''' </summary>
    Public Shared Function GetValue(ByVal regSection As String, ByVal name As String) As Object
        Try
            Return GetSetting(RegistryKeyword.PRIVORIO, regSection, name, "").ToString
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Extend registry key"

    Public Shared Function ExGetValue(ByVal name As String, ByVal defaultValue As Object) As Object
        Try
            Using regBase = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(_privorioRegKey, True)
                Return regBase.GetValue(name, defaultValue)
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The default goes through CStr, so a Boolean default of True becomes "True", which CBool can
    ''' parse back.
    ''' </summary>
    Public Shared Function GetValue(ByVal regSection As String, ByVal name As String, ByVal defaultValue As Object) As Object
        Try
            Return GetSetting(RegistryKeyword.PRIVORIO, regSection, name, CStr(defaultValue)).ToString
        Catch ex As Exception

        End Try
    End Function

#End Region

#End Region

#Region "Modify registry"

    ''' <summary>
    ''' Does not create the key. If it is missing, the write is skipped without any error.
    ''' </summary>
    Public Shared Function SetValue(ByVal registryEnum As RegistryEnum, ByVal name As String, ByVal value As Object) As Object
        Try
            Dim regKey As String = GetRegistryKey(registryEnum)
            Using regBase = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKey, True)
                regBase.SetValue(name, value)
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' A value of Nothing is skipped, so no empty string is saved in its place.
    ''' </summary>
    Public Shared Sub SetValue(ByVal regSection As String, ByVal name As String, ByVal value As Object)
        Try
            If value Is Nothing Then
                Return
            End If
            SaveSetting(RegistryKeyword.PRIVORIO, regSection, name, CStr(value))
        Catch ex As Exception

        End Try
    End Sub

#Region "Delete"

    Public Shared Sub DeleteValue(ByVal registryEnum As RegistryEnum, ByVal name As String, Optional throwOnMissingValue As Boolean = False)
        Try
            Dim regKey As String = GetRegistryKey(registryEnum)
            Using regBase = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(regKey, True)
                regBase.DeleteValue(name, throwOnMissingValue)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub DeleteValue(ByVal name As String)
        Try
            Using regBase = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(_privorioRegKey, True)
                regBase.DeleteValue(name, False)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub DeleteValue(ByVal regSection As String, ByVal name As String)
        Try
            DeleteSetting(RegistryKeyword.PRIVORIO, regSection, name)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#End Region

#Region "PRIVATE FUNCTIONS"

    ''' <summary>
    ''' Every value except CurrentVersion maps to the application key. CurrentVersion is the
    ''' per-user Run key that Windows reads at sign-in.
    ''' </summary>
    Private Shared Function GetRegistryKey(ByVal registryEnum As RegistryEnum) As String
        Dim regKey As String
        Select Case registryEnum
            Case RegistryEnum.CurrentVersion
                regKey = _currentVersionRegKey
            Case Else
                regKey = _privorioRegKey
        End Select

        Return regKey
    End Function

    Public Shared Sub WebBrowserVersionEmulation()
        Try
            Call InternetExplorerBrowserEmulation.SetBrowserEmulationVersion()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "SECTION Security"

    'ShowForgotPassword'
    Public Shared Sub SaveShowForgotPassword(ByVal val As Boolean)
        Try
            SetValue("Security", RegistryKeyword.ShowForgotPassword, val)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Defaults to True, so the option is shown until it is saved otherwise.
    ''' </summary>
    Public Shared Function GetShowForgotPassword() As Boolean
        Try
            Dim val As Boolean = CBool(GetValue("Security", RegistryKeyword.ShowForgotPassword, True))
            Return val
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    'Dark theme'
    Public Shared Sub SetDarkTheme(ByVal val As Boolean)
        Try
            SetValue("Security", RegistryKeyword.DarkTheme, val)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to False, so the light theme is used until it is saved otherwise.
    ''' </summary>
    Public Shared Function GetDarkTheme() As Boolean
        Try
            Dim val As Boolean = CBool(GetValue("Security", RegistryKeyword.DarkTheme, False))
            Return val
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    'User ID'
    Public Shared Function GetUserID() As Long
        Try
            Dim userID As Long
            ' TryParse leaves 0 when the value is missing or not a number, so 0 means no stored
            ' user.
            Long.TryParse(CStr(GetValue("Settings", RegistryKeyword.UserID)), userID)
            Return userID
        Catch ex As Exception

        End Try
    End Function

    'No_Need_AuthCode'
    Public Shared Function GetAuthCodeFromReg(ByVal userName As String) As Boolean
        Try
            ' One flag per user name, e.g. "u1" is stored as "NONEEDAUTHCODE_u1".
            Dim keyName As String = GetAuthCodeRegKey(userName)
            Return CBool(GetValue(RegistrySection.Security, keyName, False))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Shared Function GetAuthCodeRegKey(ByVal userName As String) As String
        Return String.Format("NONEEDAUTHCODE_{0}", userName)
    End Function

    'KeepMeSignedIn'
    Public Shared Sub SaveKeepMeSignedIn(ByVal val As Boolean)
        Try
            ' Keep me signed in shares the SavePassword value that the migration moves.
            SetValue("Security", RegistryKeyword.SavePassword, val)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    'Disable Signout'
    Public Shared Function GetDisableSignoutSettings() As Boolean
        Try
            Dim val As Boolean
            val = CBool(GetValue(RegistrySection.Settings, RegistryKeyword.DisableSignout, False))
            Return val
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    Public Shared Sub SetDisableSignoutSettings(ByVal val As Boolean)
        Try
            SetValue(RegistrySection.Settings, RegistryKeyword.DisableSignout, val)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class

''' <summary>
''' These must equal the section strings passed as literals elsewhere in this file. Changing only
''' one side splits the stored data.
''' </summary>
Friend NotInheritable Class RegistrySection
    Public Const Security As String = "Security"
    Public Const Previous As String = "Previous"
    Public Const Screen As String = "Screen"
    Public Const Settings As String = "Settings"
End Class
