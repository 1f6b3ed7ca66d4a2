Imports Microsoft.Win32

''' <summary>
''' Makes the WebBrowser pages of this program render as the installed Internet Explorer does
''' (FEATURE_BROWSER_EMULATION for the program's file name), not in IE 7 mode.
''' </summary>
Friend NotInheritable Class InternetExplorerBrowserEmulation

    Private Const EMULATION_KEY As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"
    ''' <summary>IE 11 edge mode.</summary>
    Private Const IE11_EDGE As Integer = 11001

    Public Shared Sub SetBrowserEmulationVersion()
        Try
            Dim exeName As String = IO.Path.GetFileName(Application.ExecutablePath)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(EMULATION_KEY)
                If key IsNot Nothing AndAlso Not IE11_EDGE.Equals(key.GetValue(exeName)) Then
                    key.SetValue(exeName, IE11_EDGE, RegistryValueKind.DWord)
                End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
