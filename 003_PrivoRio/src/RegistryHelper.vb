' Wraps the application's HKEY_CURRENT_USER registry access in two layouts. One holds flat values
' read directly under the product key through RegistryKey. The other holds section-based values
' stored through VB's GetSetting, SaveSetting and DeleteSetting, which keep them under the same
' "vb and vba program settings" root in per-section subkeys. Init runs MoveToSectionRegistry,
' which copies the flat values into sections and then deletes the flat copies. The typed helpers
' at the end all use the section layout; they store values as strings and turn them back with
' CBool or Long.TryParse. Most accessors catch registry errors, so failures come back as Nothing,
' False or 0 rather than as exceptions.
Imports Microsoft.Win32
Imports OM.Common

Friend NotInheritable Class RegistryHelper
    Private Shared _currentUserRegKey As String = "SOFTWARE\vb and vba program settings"
    ''' <summary>
    ''' The key that holds the flat values. The migration reads values directly under it and then
    ''' deletes them.
    ''' </summary>
    Private Shared _privorioRegKey As String = "SOFTWARE\vb and vba program settings\" & PRODUCT_EXE_NAME
    ''' <summary>
    ''' The Windows Run key, whose values list programs started at logon. GetRegistryKey returns it
    ''' for RegistryEnum.CurrentVersion.
    ''' </summary>
    Private Shared _currentVersionRegKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"

    Public Shared Sub Init()
        Try
            MoveToSectionRegistry()
        Catch ex As Exception
            LogData("RegistryHelper-Init: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each flat value is written to its section only if it holds something: a non-empty string, a
    ''' positive number or True. Absent values read as empty, 0 or False and are skipped, so a
    ''' stored False or 0 is not carried over. Once the flat values are gone, a later run finds only
    ''' defaults and writes nothing.
    ''' </summary>
    Private Shared Sub MoveToSectionRegistry()
        Try
            ' ExGetValue supplies False or 0 when a value is absent, so the Boolean and Long
            ' locals start from a usable default.
            Dim savePassword As Boolean = ExGetValue(RegistryKeyword.SavePassword, False)
            Dim existingUsername As String = GetValue(RegistryKeyword.LinkserverUsername)
            Dim existingPassword As String = GetValue(RegistryKeyword.LinkserverPassword)
            Dim existingIP As String = GetValue(RegistryKeyword.LinkserverIP)
            Dim previous_privorio As Long = ExGetValue(RegistryKeyword.Previous_PrivoRio, 0)
            Dim mainWidth As String = GetValue(RegistryKeyword.MainWidth)
            Dim mainHeight As String = GetValue(RegistryKeyword.MainHeight)
            Dim mainLocationX As String = GetValue(RegistryKeyword.MainLocationX)
            Dim mainLocationY As String = GetValue(RegistryKeyword.MainLocationY)
            Dim defaultViewWidth As String = GetValue(RegistryKeyword.DefaultViewWidth)
            Dim userID As Long = ExGetValue(RegistryKeyword.UserID, 0)
            Dim showTools As Boolean = ExGetValue(RegistryKeyword.ShowTools, False)
            If (savePassword) Then
                SetValue(RegistrySection.Security, RegistryKeyword.SavePassword, savePassword)
            End If

            If (Not String.IsNullOrEmpty(existingUsername)) Then
                SetValue(RegistrySection.Security, RegistryKeyword.LinkserverUsername, existingUsername)
            End If

            If (Not String.IsNullOrEmpty(existingPassword)) Then
                SetValue(RegistrySection.Security, RegistryKeyword.LinkserverPassword, existingPassword)
            End If

            If (Not String.IsNullOrEmpty(existingIP)) Then
                SetValue(RegistrySection.Security, RegistryKeyword.LinkserverIP, existingIP)
            End If

            If (previous_privorio > 0) Then
                SetValue(RegistrySection.Previous, RegistryKeyword.Previous_PrivoRio, previous_privorio)
            End If

            If (Not String.IsNullOrEmpty(mainWidth)) Then
                SetValue(RegistrySection.Screen, RegistryKeyword.MainWidth, mainWidth)
            End If

            If (Not String.IsNullOrEmpty(mainHeight)) Then
                SetValue(RegistrySection.Screen, RegistryKeyword.MainHeight, mainHeight)
            End If

            If (Not String.IsNullOrEmpty(mainLocationX)) Then
                SetValue(RegistrySection.Screen, RegistryKeyword.MainLocationX, mainLocationX)
            End If

            If (Not String.IsNullOrEmpty(mainLocationY)) Then
                SetValue(RegistrySection.Screen, RegistryKeyword.MainLocationY, mainLocationY)
            End If

            If (Not String.IsNullOrEmpty(defaultViewWidth)) Then
                SetValue(RegistrySection.Screen, RegistryKeyword.DefaultViewWidth, defaultViewWidth)
            End If

            If (userID > 0) Then
                SetValue(RegistrySection.Settings, RegistryKeyword.UserID, userID)
            End If

            If (showTools) Then
                SetValue(RegistrySection.Settings, RegistryKeyword.ShowTools, showTools)
            End If

            ' The deletes come after every read and copy, so no value is removed before it has
            ' been moved. DeleteValue ignores missing names.
            DeleteValue(RegistryKeyword.SavePassword)
            DeleteValue(RegistryKeyword.LinkserverUsername)
            DeleteValue(RegistryKeyword.LinkserverPassword)
            DeleteValue(RegistryKeyword.LinkserverIP)
            DeleteValue(RegistryKeyword.Previous_PrivoRio)
            DeleteValue(RegistryKeyword.MainWidth)
            DeleteValue(RegistryKeyword.MainHeight)
            DeleteValue(RegistryKeyword.MainLocationX)
            DeleteValue(RegistryKeyword.MainLocationY)
            DeleteValue(RegistryKeyword.DefaultViewWidth)
            DeleteValue(RegistryKeyword.UserID)
            DeleteValue(RegistryKeyword.ShowTools)
        Catch ex As Exception
            LogData("RegistryHelper-Init: ", ex)
        End Try
    End Sub

#Region "Registry Explorer"
    ''' <summary>
    ''' OpenSubKey returns Nothing when the key does not exist. The following call then throws, and
    ''' the catch leaves the result as Nothing. The key is opened writable even though it is only
    ''' read.
    ''' </summary>
    Public Shared Function GetValue(registryEnum As RegistryEnum, name As String) As Object
        Dim returnObject As Object

        Try
            Dim regKey As String = GetRegistryKey(registryEnum)
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(regKey, True)
                returnObject = key.GetValue(name)
                Return returnObject
            End Using
        Catch ex As Exception
        End Try

        Return returnObject
    End Function

    ''' <summary>
    ''' Reads a flat value directly under the product key, giving Nothing when the key or the value
    ''' is missing.
    ''' </summary>
    Public Shared Function GetValue(name As String) As Object
        Dim returnValue As Object
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(_privorioRegKey, True)
                returnValue = key.GetValue(name)
                Return returnValue
            End Using
        Catch ex As Exception
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' GetSetting returns its default "" for a missing value, so this overload gives an empty
    ''' string rather than Nothing for an absent setting.
    ''' </summary>
    Public Shared Function GetValue(regSection As String, name As String) As Object
        Dim returnValue As Object

        Try
            returnValue = GetSetting(RegistryKeyword.PRIVORIO, regSection, name, "").ToString
        Catch ex As Exception
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' RegistryKey.GetValue returns defaultValue when the name is absent. If the key itself is
    ''' missing, the result is Nothing, not the default.
    ''' </summary>
    Public Shared Function ExGetValue(name As String, defaultValue As Object) As Object
        Dim returnValue As Object

        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(_privorioRegKey, True)
                returnValue = key.GetValue(name, defaultValue)
                Return returnValue
            End Using
        Catch ex As Exception
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' The default passes through GetSetting as a string, so True comes back as "True". With
    ''' nothing stored, GetShowForgotPassword therefore gets "True", and CBool turns it into True.
    ''' </summary>
    Public Shared Function GetValue(regSection As String, name As String, defaultValue As Object) As Object
        Dim returnValue As Object

        Try
            returnValue = GetSetting(RegistryKeyword.PRIVORIO, regSection, name, defaultValue).ToString
        Catch ex As Exception
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Writes to the product key or, for RegistryEnum.CurrentVersion, to the Run key. The key has
    ''' to exist already, since OpenSubKey does not create it.
    ''' </summary>
    Public Shared Function SetValue(registryEnum As RegistryEnum, name As String, value As Object) As Object
        Try
            Dim regKey As String = GetRegistryKey(registryEnum)
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(regKey, True)
                key.SetValue(name, value)
            End Using
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' A Nothing value is skipped rather than stored. Any other value is saved through SaveSetting
    ''' as text.
    ''' </summary>
    Public Shared Sub SetValue(regSection As String, name As String, value As Object)
        Try
            If (value Is Nothing) Then
                Return
            End If

            SaveSetting(RegistryKeyword.PRIVORIO, regSection, name, value)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With throwOnMissingValue False, a missing value is a no-op. With True, the resulting
    ''' exception is still caught here.
    ''' </summary>
    Public Shared Sub DeleteValue(registryEnum As RegistryEnum, name As String, Optional throwOnMissingValue As Boolean = False)
        Try
            Dim regKey As String = GetRegistryKey(registryEnum)
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(regKey, True)
                key.DeleteValue(name, throwOnMissingValue)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub DeleteValue(name As String)
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(_privorioRegKey, True)
                key.DeleteValue(name, False)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes one setting from a section of the section layout. Any error it raises is absorbed.
    ''' </summary>
    Public Shared Sub DeleteValue(regSection As String, name As String)
        Try
            DeleteSetting(RegistryKeyword.PRIVORIO, regSection, name)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only RegistryEnum.CurrentVersion maps to the Run key; every other value falls back to the
    ''' product key.
    ''' </summary>
    Private Shared Function GetRegistryKey(registryEnum As RegistryEnum) As String
        Select Case registryEnum
            Case RegistryEnum.CurrentVersion
                Return _currentVersionRegKey
            Case Else
                Return _privorioRegKey
        End Select
    End Function

    ''' <summary>
    ''' Reads through the late-bound Windows Script Host shell object, so Value is a full registry
    ''' path in the form RegRead accepts. On Error Resume Next makes any failure return Nothing.
    ''' </summary>
    Public Shared Function ReadKey(Value As String) As String
        On Error Resume Next

        Dim WSHShell = CreateObject("wscript.shell")
        Return WSHShell.regread(Value)
    End Function
#End Region

    ''' <summary>
    ''' Any exception from setting the browser emulation version is ignored.
    ''' </summary>
    Public Shared Sub WebBrowserVersionEmulation()
        Try
            InternetExplorerBrowserEmulation.SetBrowserEmulationVersion()
        Catch ex As Exception
        End Try
    End Sub

#Region "Security"
    Public Shared Sub SaveShowForgotPassword(val As Boolean)
        Try
            SetValue(RegistrySection.Security, RegistryKeyword.ShowForgotPassword, val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to True when nothing is stored.
    ''' </summary>
    Public Shared Function GetShowForgotPassword() As Boolean
        Try
            Return CBool(GetValue(RegistrySection.Security, RegistryKeyword.ShowForgotPassword, True))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub SetDarkTheme(val As Boolean)
        Try
            SetValue(RegistrySection.Security, RegistryKeyword.DarkTheme, val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetDarkTheme() As Boolean
        Try
            Return CBool(GetValue(RegistrySection.Security, RegistryKeyword.DarkTheme, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The stored string goes through Long.TryParse, so a missing or non-numeric setting returns 0.
    ''' </summary>
    Public Shared Function GetUserID() As Long
        Try
            Dim userID As Long
            Long.TryParse(GetValue(RegistrySection.Settings, RegistryKeyword.UserID), userID)

            Return userID
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Reads the per-user flag stored under the name built by GetAuthCodeRegKey. A missing flag
    ''' means False.
    ''' </summary>
    Public Shared Function GetAuthCodeFromReg(userName As String) As Boolean
        Try
            Return CBool(GetValue(RegistrySection.Security, GetAuthCodeRegKey(userName), False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one value name per user name, so "user1" gives NONEEDAUTHCODE_user1. Flags for
    ''' different accounts therefore do not overwrite each other.
    ''' </summary>
    Public Shared Function GetAuthCodeRegKey(userName As String) As String
        Return $"NONEEDAUTHCODE_{userName}"
    End Function

    ''' <summary>
    ''' Writes the same SavePassword value in the Security section that MoveToSectionRegistry
    ''' migrates into.
    ''' </summary>
    Public Shared Sub SaveKeepMeSignedIn(val As Boolean)
        Try
            SetValue(RegistrySection.Security, RegistryKeyword.SavePassword, val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Kept in the Settings section, unlike the theme and forgot-password flags, which live under
    ''' Security.
    ''' </summary>
    Public Shared Function GetDisableSignoutSettings() As Boolean
        Try
            Return CBool(GetValue(RegistrySection.Settings, RegistryKeyword.DisableSignout, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub SetDisableSignoutSettings(val As Boolean)
        Try
            SetValue(RegistrySection.Settings, RegistryKeyword.DisableSignout, val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
End Class

''' <summary>
''' Section names passed to GetSetting, SaveSetting and DeleteSetting. Each one becomes a subkey
''' under the application's settings key.
''' </summary>
Friend NotInheritable Class RegistrySection
    Public Const Security As String = "Security"
    Public Const Previous As String = "Previous"
    Public Const Screen As String = "Screen"
    Public Const Settings As String = "Settings"
End Class
