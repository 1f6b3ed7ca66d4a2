' Lets the user choose the wav files played for login, logout and incoming messages. On load it
' reads the saved sound options, fills any empty path with a wav file beside the executable, and
' stores each starting path in the text box Tag so Cancel can restore it. Ok saves the three paths
' through UserSettings and also updates the shared message sound, while the play links preview a
' path and the browse links pick one with OFDSound. The _close flag keeps the form alive while
' that dialog has focus, because losing activation otherwise disposes the form.
Imports OM.Common
Imports OM.Common.Func
Imports OM.RD
Imports OM.File
Imports System.IO

Public Class Sound
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' True only while a browse dialog is open, so Sound_Deactivate can tell that dialog taking
    ''' focus apart from the user switching away.
    ''' </summary>
    Private _close As Boolean = False

    Private Sub lblCancelSound_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancelSound.Click
        ' The Tags hold the paths captured at the end of Sound_Load, so this undoes typed edits,
        ' browse picks and Restore Default before closing.
        txtLogin.Text = txtLogin.Tag
        txtLogout.Text = txtLogout.Tag
        txtMessage.Text = txtMessage.Tag
        Me.Close()
    End Sub
    Private Sub ChangeLanguage()
        Try
            ' Under English the labels keep their designer text, and other languages look up each
            ' English caption.
            If OM_LANGUAGE.Equals("English") = True Then Return
            lblTitle.Text = ChangeLanguageForText("Select Sound Files")
            lblSdLogin.Text = ChangeLanguageForText("Login")
            lblSdLogout.Text = ChangeLanguageForText("Logout")
            lblSdMessage.Text = ChangeLanguageForText("Message")
            lblRestoreDefault.Text = ChangeLanguageForText("Restore Default")
            lblOkSound.Text = ChangeLanguageForText("Ok")
            lblCancelSound.Text = ChangeLanguageForText("Cancel")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub Sound_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        ' When the user moves to another window the form is discarded without saving.
        If Not _close Then
            Me.Dispose()
        End If
    End Sub

    Private Sub Sound_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            Me.Close()
        End If
    End Sub

    Private Sub Sound_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            ' A failure here is only logged, and the defaults below still fill any box left empty.
            Dim sound As SoundOptions = UserSettings.GetSoundOptions()
            txtLogin.Text = sound.LoginSound
            txtLogout.Text = sound.LogoutSound
            txtMessage.Text = sound.MessageSound
        Catch ex As Exception
            LogData(ex)
        End Try
        ' For example, with no saved login sound the box shows login.wav in the executable's own
        ' folder.
        If txtLogin.Text.Equals("") Then txtLogin.Text = Path.GetDirectoryName(Application.ExecutablePath) & "\login.wav"
        If txtLogout.Text.Equals("") Then txtLogout.Text = Path.GetDirectoryName(Application.ExecutablePath) & "\logout.wav"
        If txtMessage.Text.Equals("") Then txtMessage.Text = Path.GetDirectoryName(Application.ExecutablePath) & "\message.wav"
        ' The snapshot is taken after the defaults are filled, so Cancel returns to what the user
        ' first saw rather than to an empty stored value.
        txtLogin.Tag = txtLogin.Text
        txtLogout.Tag = txtLogout.Text
        txtMessage.Tag = txtMessage.Text
    End Sub

    Private Sub lblOkSound_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOkSound.Click
        Dim sound As New SoundOptions
        sound.LoginSound = txtLogin.Text
        sound.LogoutSound = txtLogout.Text
        sound.MessageSound = txtMessage.Text

        ' Only the message path is copied to this shared value, and the login and logout paths
        ' live only in the saved options.
        CHAT_MESSAGE_SOUND = txtMessage.Text
        UserSettings.SetSoundOptions(sound)
        Me.Close()
    End Sub

    Private Sub lblRestoreDefault_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblRestoreDefault.LinkClicked
        ' This changes the boxes only, and nothing is stored until Ok.
        txtLogin.Text = Path.GetDirectoryName(Application.ExecutablePath) & "\login.wav"
        txtLogout.Text = Path.GetDirectoryName(Application.ExecutablePath) & "\logout.wav"
        txtMessage.Text = Path.GetDirectoryName(Application.ExecutablePath) & "\message.wav"
    End Sub

    Private Sub lblLoginPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLoginPlay.Click
        Try
            ' Background mode returns at once, and a missing or unreadable file throws and is only
            ' logged.
            My.Computer.Audio.Play(txtLogin.Text, AudioPlayMode.Background)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub lblLogoutPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLogoutPlay.Click
        Try
            My.Computer.Audio.Play(txtLogout.Text, AudioPlayMode.Background)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub lblMessagePlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMessagePlay.Click
        Try
            My.Computer.Audio.Play(txtMessage.Text, AudioPlayMode.Background)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub lblLoginBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLoginBrowse.Click
        ' Set before ShowDialog because the modal dialog deactivates this form, then cleared
        ' afterwards so that ordinary loss of focus closes the form again.
        _close = True
        Dim mylocalize As DialogResult
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            mylocalize = .ShowDialog()
            ' If the dialog is cancelled, the previous path stays.
            If mylocalize = Windows.Forms.DialogResult.OK Then txtLogin.Text = .FileName
        End With
        _close = False
    End Sub

    Private Sub lblLogoutBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLogoutBrowse.Click
        ' The same guard around the modal dialog as the login browse.
        _close = True
        Dim mylocalize As DialogResult
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            mylocalize = .ShowDialog()
            If mylocalize = Windows.Forms.DialogResult.OK Then txtLogout.Text = .FileName
        End With
        _close = False
    End Sub

    Private Sub lblMessageBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMessageBrowse.Click
        ' The same guard around the modal dialog as the login browse.
        _close = True
        Dim mylocalize As DialogResult
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            mylocalize = .ShowDialog()
            If mylocalize = Windows.Forms.DialogResult.OK Then txtMessage.Text = .FileName
        End With
        _close = False
    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim NewParam As System.Windows.Forms.CreateParams = MyBase.CreateParams
            ' Composited painting double-buffers the form and its children, which reduces flicker
            ' when it redraws.
            NewParam.ExStyle = NewParam.ExStyle Or 33554432 'WS_EX_COMPOSITED = &H2000000
            Return NewParam
        End Get
    End Property

End Class
