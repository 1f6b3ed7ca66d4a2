Imports OM.Common
Imports OM.Packet

Friend NotInheritable Class AutoUpdateClient


    Private Shared _mainForm As frmMain
    ''' <summary>
    ''' Raised before the updater starts, so subscribers can release what they hold before
    ''' Application.Exit.
    ''' </summary>
    Public Shared Event DisposeEvent()
    ''' <summary>
    ''' Starts OM.AutoUpdate.exe from the executable's folder, hidden, passing filename converted to
    ''' an absolute URI, and then exits the application. A relative filename makes the Uri
    ''' constructor throw; that error is logged and the app keeps running, although DisposeEvent has
    ''' already been raised.
    ''' </summary>
    Public Shared Sub Update(ByVal filename As String)
        Try
            RaiseEvent DisposeEvent()
            Dim AssemblyDir As String = IO.Path.GetDirectoryName(Application.ExecutablePath)
            Dim autoExe As String = IO.Path.Combine(AssemblyDir, "OM.AutoUpdate.exe")
            Dim psi As New ProcessStartInfo

            ' On major OS version 6 or later, the "runas" verb requests elevation, and only when
            ' the install folder cannot be written.
            If Environment.OSVersion.Version.Major >= 6 Then 'Windows VISTA or higher
                If Not (Func.IsDirectoryWritable(AssemblyDir, False)) Then
                    psi.Verb = "runas"
                End If
            End If

            psi.FileName = autoExe
            psi.Arguments = (New Uri(filename)).AbsoluteUri
            psi.WindowStyle = ProcessWindowStyle.Hidden

            Process.Start(psi)
            ' Exit runs only after Process.Start returns; if the start throws, for example because
            ' elevation is refused, the catch logs the error and the app stays open.
            Application.Exit()
        Catch ex As Exception
            LogData("UpdateClient: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' If an "AutoUpdate" subfolder exists next to the executable, its contents are copied over the
    ''' install folder and the subfolder is then deleted recursively.
    ''' </summary>
    Public Shared Sub MoveAutoUpdate()
        Try
            Dim tmpFilepath As String = IO.Path.GetDirectoryName(Application.ExecutablePath)
            Dim strUpdatePath As String = IO.Path.Combine(tmpFilepath, "AutoUpdate")
            If IO.Directory.Exists(strUpdatePath) Then
                MoveFiles(strUpdatePath)
                IO.Directory.Delete(strUpdatePath, True)
            End If
        Catch ex As Exception
            LogData("MoveAutoUpdate", ex)
        End Try
    End Sub

    Private Shared Sub MoveFiles(ByVal path As String)
        Try
            ' CodeBase is a file URI; GetDirectoryName removes the assembly file name, and
            ' LocalPath turns the URI into an ordinary path, which becomes the copy target with
            ' overwrite enabled.
            Dim uriAssembly As New Uri(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.CodeBase))
            Dim tmpFilePath As String = uriAssembly.LocalPath
            My.Computer.FileSystem.CopyDirectory(path, tmpFilePath, True)
        Catch ex As Exception
            LogData("MoveFiles", ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the reply names a newer version, the UpdateVersion form is shown, brought to the front,
    ''' made topmost and flashed; whether the message has an "offline" attribute is passed to
    ''' ShowUpdate. Otherwise a cmd 52 reply is sent, but only while a "RequestChatRoom" task is
    ''' pending.
    ''' </summary>
    Public Shared Sub CheckLatestVersion(ByVal m As protocol.client.Message)
        Dim latestVersion As Version = Nothing
        Try
            If IsLatestVersion(m, latestVersion) Then
                Dim verStr As String = latestVersion.ToString()
                UpdateVersion.ShowUpdate(verStr, m.HasAttribute("offline"))
                UpdateVersion.Show()
                UpdateVersion.BringToFront()
                MakeWindowTop(CLng(UpdateVersion.Handle))
                FlashWin.Flash(UpdateVersion.Handle, FlashWin.FLASH_COUNT)
            Else
                If ToDoTask.CheckTaskExists("RequestChatRoom") Then
                    ResponseNoVersionToUpdate()
                End If
            End If

        Catch ex As Exception
            LogData("CheckVersion", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The body is split on "_". For "om_wpatch_5.00_u26.zip" this gives four parts, and "5.00"
    ''' goes to ToVersion. The result is True only when that version is strictly greater than the
    ''' running assembly's version. latestVersion stays set even when the result is False. Any parse
    ''' error, including a two-part body that has no arr(2), is logged and gives False.
    ''' </summary>
    Public Shared Function IsLatestVersion(ByVal m As protocol.client.Message, ByRef latestVersion As Version) As Boolean
        'om_wpatch_5.00_u26.zip
        Try
            Dim arr() As String = m.Body.Split("_"c)
            'om_wpatch_5.00_u26.zip
            If arr.Length >= 2 Then
                Dim someUser As String = m.GetAttribute("manual")
                ' For manual requests, a 64-bit process accepts only bodies with more than three
                ' parts, and a 32-bit process accepts only bodies with at most three.
                If Not String.IsNullOrEmpty(someUser) AndAlso someUser.Equals("1") Then
                    If Environment.Is64BitProcess Then
                        If arr.Length <= 3 Then
                            Return False
                        End If
                    Else
                        If arr.Length > 3 Then
                            Return False
                        End If
                    End If
                End If

                If arr(1).Equals("wpatch") Then
                    latestVersion = ToVersion(arr(2))
                    Dim currentVersion As Version = My.Application.Info.Version
                    If latestVersion.CompareTo(currentVersion) > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If

        Catch ex As Exception
            LogData("IsLatestVersion", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sends the same body and bit64 flag as RequestLatestVersion; the only difference is the cmd
    ''' attribute, 53 instead of 41.
    ''' </summary>
    Public Shared Sub RequestLatestVersionNumber()
        Try
            Dim m As New protocol.client.Message()
            m.Type = protocol.client.MessageType.normal
            m.From = ExClient.Client().MyJid
            m.Body = GetPatchFileName()
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 53)
            If Environment.Is64BitProcess Then
                m.SetAttribute("bit64", "1")
            End If
            ExClient.Client().Send(m)
        Catch ex As Exception
            LogData("RequestLatestVersionNumber", ex)
        End Try
    End Sub

    Public Shared Sub RequestLatestVersion()
        Try
            Dim m As New protocol.client.Message()
            m.Type = protocol.client.MessageType.normal
            m.From = ExClient.Client().MyJid
            m.Body = GetPatchFileName()
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 41)
            If Environment.Is64BitProcess Then
                m.SetAttribute("bit64", "1")
            End If
            ExClient.Client().Send(m)
        Catch ex As Exception
            LogData("RequestLatestVersion", ex)
        End Try
    End Sub

    Private Shared Function GetPatchFileName() As String
        If HaveProductName() Then
            Return String.Format("om_wpatch_{0}", My.Application.Info.Version.ToString())
        End If
        Return String.Format("{0}_wpatch_{1}", PRODUCT_NAME.Replace(" ", ""), My.Application.Info.Version.ToString())
    End Function

    ''' <summary>
    ''' Sends a cmd 52 message with no body; like the other senders, it logs any failure rather than
    ''' throwing.
    ''' </summary>
    Public Shared Sub ResponseNoVersionToUpdate()
        Try
            Dim current As Version = My.Application.Info.Version
            Dim m As New protocol.client.Message()
            m.Type = protocol.client.MessageType.normal
            m.From = ExClient.Client().MyJid
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 52)
            ExClient.Client().Send(m)
        Catch ex As Exception
            LogData("RequestLatestVersion", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores UpdateClient = "1" through UserSettings; any failure is logged and not thrown.
    ''' </summary>
    Public Shared Sub SetAutoUpdateOnRestart()
        Try
            Dim uo = New UpdateClientOptions() With {
                    .UpdateClient = "1"
            }

            UserSettings.SetUpdateClientOptions(uo)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
