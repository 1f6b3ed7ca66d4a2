' Shows the client update dialog, either as a pending check or as a direct offer of a known new
' version. CheckUpdateVersion shows a waiting message and starts a 20-second timeout, then
' SetVersion takes the server reply, stops the timer and either offers the new version or shows a
' final message with Ok. ShowUpdate skips the check and offers a given version directly, recording
' whether the offer is offline. The Yes, No and close handlers read the shared _version and
' _isOffline fields to decide what to request before the form closes and disposes itself.
Imports OM.Packet.protocol.client
Imports OM.Plugin

Public Class UpdateVersion
    Inherits frmBorder
    Private _version As String
    ''' <summary>
    ''' Set only by ShowUpdate, so it stays False when the offer comes through SetVersion.
    ''' </summary>
    Private _isOffline As Boolean
    ''' <summary>
    ''' Nothing whenever no check is pending, which lets StartTimeOutTimer create a fresh timer.
    ''' </summary>
    Private _timeOutTimer As Timer
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        DoubleBuffered = True
        OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub UpdateVersion_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ChangeLanguage()
        HideMinMaxButton()

    End Sub

    Private Sub ChangeLanguage()
        Try
            ' English keeps the designer texts as they are.
            If OM_LANGUAGE.Equals("English") Then Return
            lnkWhatsNewClient.Text = ChangeLanguageForText("What's new")
            lblYes.Text = ChangeLanguageForText("Yes")
            lblNo.Text = ChangeLanguageForText("Not Now, Update on restart")
            lblOk.Text = ChangeLanguageForText("Ok")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Without authentication no timer starts, so only Ok is shown with the failure message.
    ''' </summary>
    Public Sub CheckUpdateVersion()
        lblTitle.Text = ChangeLanguageForText("Check for Updates") + " - " + PRODUCT_NAME

        If ExClient.Client().Authenticated Then
            StartTimeOutTimer()
            SetUpdateText(ChangeLanguageForText("Checking. Please wait..."))
            lblOk.Text = ChangeLanguageForText("Cancel")
        Else
            SetUpdateText(ChangeLanguageForText("Connection to Server has failed!"))
            lblOk.Text = ChangeLanguageForText("Ok")
        End If
        ' Hides Yes, No and What's new until SetVersion or the timeout decides the outcome.
        ShowOk(True)
    End Sub

    Public Sub ShowUpdate(version As String, isOffline As String)
        _version = version
        ' CBool takes "True"/"False" or numeric text, so "0" gives False and "1" gives True.
        _isOffline = CBool(isOffline)

        lblTitle.Text = ChangeLanguageForText("Update Version") + " - " + PRODUCT_NAME
        SetVersionMsg()
    End Sub

    Private Sub ShowOk(val As Boolean)
        lblOk.Visible = val
        lblYes.Visible = Not val
        lblNo.Visible = Not val
        lnkWhatsNewClient.Visible = Not val
    End Sub

    Public Sub SetVersion(m As Message)
        Try
            ' Stopped first so that a late Tick cannot overwrite the reply with the timeout text.
            StopTimeOutTimer()
            Dim newVersion As Version
            ' A True result fills newVersion and switches the buttons to Yes/No for the offer.
            If AutoUpdateClient.IsLatestVersion(m, newVersion) Then
                ShowOk(False)
                _version = newVersion.ToString()
                SetVersionMsg()
            Else
                ' An empty reply body means no updates; any other body means the running build is
                ' current.
                If m.Body Is Nothing OrElse String.IsNullOrEmpty(m.Body) Then
                    SetUpdateText(ChangeLanguageForText("No updates found!"))
                    lblOk.Text = ChangeLanguageForText("Ok")
                Else
                    SetUpdateText(ChangeLanguageForText("You are using the latest version of") + " " + PRODUCT_NAME)
                    lblOk.Text = ChangeLanguageForText("Ok")
                End If
            End If
            'Check for plugin updates.
            ServerPluginServices.RequestPluginDetails("", "")
        Catch ex As Exception
            OM.Common.Func.LogData("SetVersion", ex)
        End Try

    End Sub

    Private Sub SetVersionMsg()
        SetUpdateText(String.Format(ChangeLanguageForText("New update") + " {0} " + ChangeLanguageForText("available. Do you want to upgrade now?"), _version))
    End Sub

    Private Sub SetUpdateText(msg As String)
        lblUpdate.Text = msg
    End Sub

    Private Sub lblNo_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles lblNo.Click
        Try
            ' Online, the update is deferred to restart; offline, an AUTOUPDATE task carrying
            ' autoupdate=1 is queued on the client instead.
            If Not _isOffline Then
                AutoUpdateClient.SetAutoUpdateOnRestart()
            Else
                Dim m = New Message()
                m.SetAttribute("autoupdate", "1")
                ToDoTask.Add(ExClient.Client(), "AUTOUPDATE", m, False, False, 0)
            End If

            ' A pending RequestChatRoom task is answered with "no version to update" before
            ' closing.
            If ToDoTask.CheckTaskExists("RequestChatRoom") Then
                AutoUpdateClient.ResponseNoVersionToUpdate()
            End If

            CloseForm()
        Catch ex As Exception
            OM.Common.Func.LogData("UpdateVersion-No", ex)
        End Try

    End Sub

    Private Sub lblYes_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles lblYes.Click
        AutoUpdateClient.RequestLatestVersion()
        CloseForm()
    End Sub

    Private Sub lblOk_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles lblOk.Click
        CloseForm()
    End Sub

    Private Sub CloseForm()
        Close()
        ' The form is disposed right after closing, so it cannot be shown again.
        Dispose(True)
    End Sub

    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        ' Unlike No, closing answers the pending chat room task only for an offline offer.
        If _isOffline AndAlso ToDoTask.CheckTaskExists("RequestChatRoom") Then
            AutoUpdateClient.ResponseNoVersionToUpdate()
        End If
        CloseForm()
    End Sub

    Public Sub StartTimeOutTimer()
        Try
            ' Returns early while a timer is running, so repeated checks do not start a second
            ' timeout.
            If _timeOutTimer IsNot Nothing AndAlso _timeOutTimer.Enabled Then Return
            _timeOutTimer = New Timer()
            _timeOutTimer.Enabled = True
            ' 20000 ms, so the timeout fires 20 seconds after the check starts.
            _timeOutTimer.Interval = 20000
            AddHandler _timeOutTimer.Tick, AddressOf TimeOutTimerElapsed
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub StopTimeOutTimer()
        Try
            If _timeOutTimer Is Nothing Then Return
            _timeOutTimer.Enabled = False
            _timeOutTimer = Nothing
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped before any text changes, so the timeout message appears only once.
    ''' </summary>
    Private Sub TimeOutTimerElapsed()
        Try
            StopTimeOutTimer()
            SetUpdateText(ChangeLanguageForText("Time Out. Please try again later..."))
            lblOk.Text = ChangeLanguageForText("Ok")
            ShowOk(True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub UpdateVersion_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Stops the timer so that a Tick cannot arrive after the form is closed.
        StopTimeOutTimer()
    End Sub

    Private Sub lnkWhatsNewClient_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkWhatsNewClient.LinkClicked
        Try
            Dim oldVersion = ToVersionString(My.Application.Info.Version)
            Dim newVersion = _version
            Dim url = "https://www.privorio.com/release-notes/windows/"
            ' For example, with _version "2.1" the query carries newversion=2.1 and oldversion set
            ' to the running assembly version.
            OpenURL(String.Format("{0}?newversion={1}&oldversion={2}", url, newVersion, oldVersion))

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
End Class
