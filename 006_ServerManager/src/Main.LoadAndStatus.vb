' Prepares the service-management form and then keeps its server status current. Loading fills a
' two-row service table, resolves the plugin, update and photo folders, and opens the database if
' it is not already open. It then checks the licence, handles command-line switches, chooses the
' first panel and starts a periodic refresh. Each refresh fetches the status on a thread-pool
' thread and passes the result back to the UI thread with BeginInvoke, where it is split into a
' status part and an SSL error part. Keyboard shortcuts on the list call menu handlers according
' to the list's Tag.
Imports System.IO
Imports System.Web
Imports System.Data.Entity
Imports System.Text.RegularExpressions
Imports OM.OMLS
Imports OM.Host
Imports OM.DAL
Imports System.Security.Cryptography
Imports OM.PluginService
Imports OM.RQ
Imports System.Threading

Partial Public Class Main

    Private Property IsWebBrowserSSL As Boolean
    Private Property WebBrowserSSLCertificate As String

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.Text = String.Format("{0}  (V{1})", Text, ToVersionString(My.Application.Info.Version))

            ' Column 3 of each row is left empty here and filled by LoadServicePorNos, so that
            ' call must come after these assignments.
            m_services(0, 0) = "PrivoRioServer"
            m_services(0, 1) = "PrivoRio Server"
            m_services(0, 2) = "Server for PrivoRio"
            m_services(0, 4) = "OMServerService.exe"

            m_services(1, 0) = "PrivoRioVoIP"
            m_services(1, 1) = "PrivoRio VoIP"
            m_services(1, 2) = "VoIP of PrivoRio handles Voice, Video Chat & Desktop Sharing"
            m_services(1, 4) = "VoipServer\tt4prosvc.exe"

            Dim dir As String = My.Application.Info.DirectoryPath

            OFFLINE_PATH = IO.Path.Combine(dir, "OfflineMessages")
            PLUGIN_PATH = IO.Path.Combine(dir, "Plugins")
            CreateDir(PLUGIN_PATH)
            CreateDir(Me._clientUpdatesPath)

            ' The database must be open before CheckVersionLicense, because that check reads
            ' COMPANY_ID from it.
            If gLS Is Nothing Then
                OpenDBConnection()
            End If
            WebAPIClient.Init()
            LoadServicePorNos()

            WebBrowserVersionEmulation()

            Dim isValid As Boolean = CheckVersionLicense()
            ' After the licence check, which reads COMPANY_ID from the database.
            ' Joined part by part: photos are saved by GDI+, which gets no backslash mapping under Mono.
            PHOTO_PATH = IO.Path.Combine(dir, "Client", "Profile", "Photos", CStr(COMPANY_ID))
            PHOTO_SMALL_PATH = IO.Path.Combine(PHOTO_PATH, "Small")
            CreateDir(PHOTO_SMALL_PATH)
            CheckSSLError()

            ' An argument starting with "uninstall" selects the rows one after another and calls
            ' the stop handler after each selection. It then closes the form and returns before
            ' the timer is created.
            Dim args = System.Environment.GetCommandLineArgs()
            For Each arg In args
                If arg.StartsWith("uninstall") Then
                    For Each item As ListViewItem In lstView.Items
                        item.Selected = True
                        mnuServiceStop_Click(Nothing, Nothing)
                    Next
                    Me.Close()
                    Return
                ElseIf arg.Equals("cu") Then
                    pnlClientManualUpdate.Tag = "cu"
                End If
            Next

            ' With And rather than AndAlso, GetCompanyName runs even when the licence is invalid;
            ' only a valid licence with a non-empty company name opens the services view.
            If isValid And Not String.IsNullOrEmpty(GetCompanyName()) Then
                btnServices_Click(Nothing, Nothing)
            Else
                btnLinkServer_Click(Nothing, Nothing)
            End If

            If isValid Then
                RefreshStatusText()
            End If

            ' System.Timers.Timer raises Elapsed on a thread-pool thread, not the UI thread, so
            ' the status path below marshals back with BeginInvoke.
            Me._refreshTimer = New System.Timers.Timer()
            Me._refreshTimer.Interval = _refreshInterval
            Me._refreshTimer.Enabled = True
            AddHandler _refreshTimer.Elapsed, AddressOf _refreshTimerElapsed

            ' The menu item is disabled when the stored password decrypts to empty, which includes
            ' when no setting exists and the "" default is used.
            If String.IsNullOrEmpty(modSettingEnc.DecryptStr(GetSetting(Application.ProductName, "Screen", "Passw", ""), "OM")) Then
                ClearPasswordToolStripMenuItem.Enabled = False
            End If

            LoadGroupComboBox()

            _meLoad = True

            CSConnection.ConnectToContactServer()

            LoadVersions()

            ' If nothing is stored, the window is sized 896 by 786 and placed at 0,0.
            MAIN_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.MainWidth, "896")
            MAIN_HEIGHT = RegistryHelper.GetValue("Screen", RegistryKeyword.MainHeight, "786")
            MAIN_LOCATIONX = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationX, "0")
            MAIN_LOCATIONY = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationY, "0")
            SetWindowSize()

        Catch ex As Exception
            ' An exception here is logged and every later step is skipped, so the timer or the
            ' window geometry may never be set up.
            Func.AppendFile("Main_Load", ex)
        End Try
    End Sub

    Private Sub Main_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Shortcuts are ignored while the display-name box has focus, so typing there is not taken
        ' as a command.
        If txtUserDisplayName.Focused = True Then Return
        If lstView.Visible = True Then
            ' With Ctrl held, N creates an item of the kind named by the list's Tag, E edits like
            ' a double-click, and V opens the chat room log. An unknown Tag does nothing.
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.N
                        Select Case lstView.Tag
                            Case "GROUP"
                                mnuGroupNew_Click(Nothing, Nothing)
                            Case "USER"
                                mnuUserNew_Click(Nothing, Nothing)
                            Case "CHATROOM"
                                mnuChaRoomNew.PerformClick()
                            Case "API"
                                mnuAPINew.PerformClick()
                        End Select
                    Case Keys.E
                        lstView_DoubleClick(Nothing, Nothing)
                    Case Keys.V
                        If lstView.Tag = "CHATROOM" Then
                            mnuChatRoomViewLog.PerformClick()
                        End If
                End Select
            Else
                Select Case e.KeyCode
                    Case Keys.Enter
                        lstView_DoubleClick(Nothing, Nothing)
                    Case Keys.Delete
                        Select Case lstView.Tag
                            Case "GROUP"
                                mnuGroupDelete_Click(Nothing, Nothing)
                            Case "USER"
                                mnuUserDelete_Click(Nothing, Nothing)
                            Case "CHATROOM"
                                mnuChatRoomDelete.PerformClick()
                            Case "API"
                                mnuAPIDelete.PerformClick()
                        End Select
                End Select
            End If
        End If
    End Sub

    Private Sub LoadServicePorNos()

        Dim PortNo As Long
        ' If the option does not parse, TryParse leaves 0, and the next line turns that 0 into the
        ' default 14121.
        Long.TryParse(ConfigOpt.GetOption("ApplicationPort", 14121), PortNo)
        If PortNo = 0 Then PortNo = 14121
        m_services(0, 3) = String.Format("TCP: {0}", PortNo)

        Dim tcpPortNo, udpPortNo As Integer
        LoadVOIPServerPortNo(tcpPortNo, udpPortNo)
        Dim portBindText As String
        ' For example, ports 5000 and 5001 give "TCP/UDP: 5000/5001", while 5000 and 5000 give
        ' "TCP/UDP: 5000". A missing XML file leaves both at 0 and gives "TCP/UDP: 0".
        If tcpPortNo <> udpPortNo Then
            portBindText = String.Format("TCP/UDP: {0}/{1}", tcpPortNo, udpPortNo)
        Else
            portBindText = String.Format("TCP/UDP: {0}", tcpPortNo)
        End If
        m_services(1, 3) = portBindText
    End Sub

    Private Sub LoadVOIPServerPortNo(ByRef tcpPortNo As Integer, ByRef udpPortNo As Integer)
        Try
            Dim fpath As String = Path.Combine(My.Application.Info.DirectoryPath, "VoipServer", "tt4prosvc.xml")

            ' When several nodes match, the last one decides. A non-numeric node resets the port
            ' to 0, because a failed TryParse writes 0.
            If IO.File.Exists(fpath) Then
                Dim doc As New System.Xml.XmlDocument()
                doc.Load(fpath)

                Dim els As Xml.XmlNodeList
                els = doc.SelectNodes("/teamtalk/general/tcpport")
                For Each el As Xml.XmlNode In els
                    Integer.TryParse(el.InnerText, tcpPortNo)
                Next
                els = doc.SelectNodes("/teamtalk/general/udpport")
                For Each el As Xml.XmlNode In els
                    Integer.TryParse(el.InnerText, udpPortNo)
                Next
            End If
        Catch ex As Exception
            ' The ports keep whatever was parsed before the failure.
            Func.AppendFile("LoadVOIPServerPortNo", ex)

        End Try

    End Sub

    Private Sub Main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        DisposeExtensionControls()
        DisposePluginListControls()
    End Sub

#Region "Refresh Server Status"
    Private Sub _refreshTimerElapsed()
        Try
            ' The interval is reassigned on each tick, so a changed _refreshInterval takes effect
            ' from the next period.
            Me._refreshTimer.Interval = _refreshInterval

            UpdateStatus()
        Catch ex As Exception
            Func.AppendFile("_refreshTimerElapsed", ex)
        End Try
    End Sub
    Private Sub UpdateStatus()
        ' The web call runs on the thread pool so the timer thread is not blocked while it waits.
        ThreadPool.QueueUserWorkItem(AddressOf ThreadUpdateStatus)
    End Sub

    Private Sub ThreadUpdateStatus()
        Try
            BeginInvokeUpdateStatus(WebAPIClient.GetServerStatus())
        Catch ex As Exception
            Func.AppendFile("ThreadUpdateStatus", ex)
        End Try

    End Sub

    Private Sub BeginInvokeUpdateStatus(status As String)
        Try
            ' Controls may only be touched on the UI thread. BeginInvoke throws if the form's
            ' handle does not exist, and that exception is logged here.
            BeginInvoke(New MethodInvoker(Sub() UpdateStatus(status)))
        Catch ex As Exception
            Func.AppendFile("UpdateStatus", ex)
        End Try

    End Sub

    Private Sub UpdateStatus(status As String)
        Try
            ' An empty status counts as a failure. Counts 1 and 2 queue an immediate retry, count
            ' 3 stops retrying, and only a non-empty status resets the count.
            If String.IsNullOrEmpty(status) Then
                _refreshStatusCnt += 1
                If _refreshStatusCnt < 3 Then UpdateStatus()
                Return
            End If

            _refreshStatusCnt = 0
            ' After the quotes are removed, "A<D>B<D>err" splits into A, B and err. Part 0 updates
            ' the status, part 1 is not read here, and part 2 is the SSL error text. With fewer
            ' than two parts, nothing is updated.
            status = status.Replace("""", "")
            Dim arr() As String = Split(status, "<D>")
            If arr.Length >= 2 Then
                If arr(0).Length > 0 Then
                    SetLSStatus(Me, arr(0))
                End If

                If arr.Length >= 3 Then
                    Dim e As String = arr(2)
                    If Not String.IsNullOrEmpty(e) Then
                        ' This replaces the literal backslash sequences with real line breaks
                        ' before the text is shown.
                        e = e.Replace("\r\n", vbNewLine)
                        SetSSLWebServerStatus(Me, e)
                        ' The label has already received the full text. Only the saved copy is
                        ' cut, to 490 characters plus "...".
                        If e.Length > 500 Then
                            e = Mid(e, 1, 500 - 10) & "..."
                        End If
                    End If

                    ' SaveSSLError runs whenever a third part exists, even when it is empty. In
                    ' that case SetSSLWebServerStatus is not called from here.
                    SaveSSLError(e)
                End If
            End If
        Catch ex As Exception
            Func.AppendFile("UpdateStatus", ex)
        End Try
    End Sub

    Private Sub SetSSLWebServerStatus(frm As Main, text As String)
        Try
            If Not String.IsNullOrEmpty(text) Then
                SetSSLErrorStatus(text)
            Else
                ResetSSLStatus()
            End If
        Catch ex As Exception
            Func.AppendFile("SetSSLWebServerStatus", ex)
        End Try
    End Sub

    Private Sub ResetSSLStatus()
        ' A new Font is built because a font's style cannot be changed in place; the regular style
        ' and the default cursor restore the label's normal look.
        lblSSLStatus.Font = New Drawing.Font(lblSSLStatus.Font.FontFamily, lblSSLStatus.Font.Size, Drawing.FontStyle.Regular)
        lblSSLStatus.Cursor = Cursors.Default
    End Sub

#End Region

End Class
