' Stands in for the COM class WScript.Shell (Windows Script Host), made by CreateObject("wscript.shell");
' RegRead reads the registry through Microsoft.Win32.Registry.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("WScript.Shell")>
Public Class WshShell

    ''' <summary>Reads "ROOT\path\name" (a trailing "\" reads the key's default value); throws when missing, as WSH does.</summary>
    Public Function RegRead(path As String) As Object
        Dim i = path.LastIndexOf("\"c)
        Dim keyPath = path.Substring(0, i)
        Dim valueName = path.Substring(i + 1)
        Dim j = keyPath.IndexOf("\"c)
        Dim root = If(j < 0, keyPath, keyPath.Substring(0, j)).ToUpperInvariant()
        Dim subPath = If(j < 0, "", keyPath.Substring(j + 1))
        Dim hive As RegistryKey
        Select Case root
            Case "HKCU", "HKEY_CURRENT_USER" : hive = Registry.CurrentUser
            Case "HKLM", "HKEY_LOCAL_MACHINE" : hive = Registry.LocalMachine
            Case "HKCR", "HKEY_CLASSES_ROOT" : hive = Registry.ClassesRoot
            Case "HKU", "HKEY_USERS" : hive = Registry.Users
            Case Else : Throw New ArgumentException("Invalid root in registry key """ & path & """.")
        End Select
        Using key = hive.OpenSubKey(subPath)
            Dim val = key?.GetValue(valueName)
            If val Is Nothing Then Throw New ArgumentException("Unable to open registry key """ & path & """ for reading.")
            Return val
        End Using
    End Function

End Class
