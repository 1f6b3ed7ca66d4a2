' Shows and saves one company's client feature settings in a dialog. LoadData must run before the
' form is shown. It fills the idle-minutes list, loads the record for COMPANY_ID through gLS,
' supplies defaults when there is no record or a flag is unset, and copies the values into the
' checkboxes. OK builds a new ClientSettings from the controls, saves it, calls
' WebAPIClient.DeleteClientSettings and closes with DialogResult.OK. Cancel closes without saving.
Imports OM
Imports OM.OMLSDB.DTO

Public Class frmClientSettings
    Private _HideOfflineUsers As List(Of HideOfflineUsers)
    Public Sub LoadData()
        ' The list has to be filled before cboIdle.SelectedValue is set below, because
        ' SelectedValue can only select a value that is already bound.
        LoadIdle()
        Dim data As ClientSettings = gLS.GetClientSettings(COMPANY_ID)
        If data Is Nothing Then
            ' When no record is stored, these defaults are used. They match the per-flag defaults
            ' further down, so a missing record and a record with unset flags show the same
            ' checkboxes.
            data = New ClientSettings
            data.Idle = True
            data.IdleMinutes = 5
            data.ChangePassword = False
            data.ChangePhone = True
            data.RemoteDesktop = True
            data.VoiceChat = True
            data.VideoChat = True
            data.ConfidenticalMessage = True
            data.DisplayMobileStatusOnline = False
            data.ChangeProfilePicture = True
            data.DisableSignout = False
            data.BuzzMessage = True
            data.PreviousGroupChatMessage = False
            data.ServerLessCommunication = False
            data.AcknowledgementMessage = True
        End If

        chkIdle.Checked = data.Idle
        ' The selection only takes when IdleMinutes equals 5, 10, 15 or 20. A stored 7, for
        ' example, leaves SelectedValue as Nothing, and the code then assigns 0.
        cboIdle.SelectedValue = data.IdleMinutes
        If cboIdle.SelectedValue Is Nothing Then
            cboIdle.SelectedValue = 0
        End If
        chkChangePassword.Checked = data.ChangePassword
        chkChangePhone.Checked = data.ChangePhone

        ' Each nullable flag the stored record leaves empty gets its default here, so every
        ' Checked assignment below receives a real Boolean.
        If data.RemoteDesktop.HasValue = False Then
            data.RemoteDesktop = True
        End If

        If data.VoiceChat.HasValue = False Then
            data.VoiceChat = True
        End If

        If data.VideoChat.HasValue = False Then
            data.VideoChat = True
        End If

        If data.ConfidenticalMessage.HasValue = False Then
            data.ConfidenticalMessage = True
        End If

        If data.DisplayMobileStatusOnline.HasValue = False Then
            data.DisplayMobileStatusOnline = False
        End If

        If data.ChangeProfilePicture.HasValue = False Then
            data.ChangeProfilePicture = True
        End If

        If data.DisableSignout.HasValue = False Then
            data.DisableSignout = False
        End If

        If data.BuzzMessage.HasValue = False Then
            data.BuzzMessage = True
        End If

        If data.PreviousGroupChatMessage.HasValue = False Then
            data.PreviousGroupChatMessage = False
        End If

        If data.ServerLessCommunication.HasValue = False Then
            data.ServerLessCommunication = False
        End If

        If data.AcknowledgementMessage.HasValue = False Then
            data.AcknowledgementMessage = True
        End If

        chkRemoteDesktop.Checked = data.RemoteDesktop
        chkVoiceChat.Checked = data.VoiceChat
        chkVideoChat.Checked = data.VideoChat
        chkConfidentialMessage.Checked = data.ConfidenticalMessage
        chkDisplayMobileStatusOnline.Checked = data.DisplayMobileStatusOnline
        chkChangeProfilePicture.Checked = data.ChangeProfilePicture
        chkDisableSignout.Checked = data.DisableSignout
        chkBuzz.Checked = data.BuzzMessage
        chkPrevGroupChatMessage.Checked = data.PreviousGroupChatMessage
        chkServerLessCommunication.Checked = data.ServerLessCommunication
        chkAcknowledgementMessage.Checked = data.AcknowledgementMessage
    End Sub

    Private Sub LoadIdle()
        Dim dt As New DataTable
        ' Long, as IdleMinutes: Mono's ComboBox finds SelectedValue only by a value of the same type.
        dt.Columns.Add("V", GetType(Long))
        dt.Columns.Add("T")
        Dim r As DataRow
        Dim i As Integer

        ' Builds four rows, 5, 10, 15 and 20, each with the same number in the value column and
        ' the text column.
        For i = 5 To 20 Step 5
            r = dt.NewRow()
            r("V") = i
            r("T") = i
            dt.Rows.Add(r)
        Next
        ' The display and value members are set before DataSource so the binding uses them as soon
        ' as it attaches. The preselected 5 matches the default IdleMinutes.
        cboIdle.DisplayMember = "T"
        cboIdle.ValueMember = "V"
        cboIdle.DataSource = dt
        cboIdle.SelectedValue = 5

    End Sub
    Private Sub chkIdle_CheckedChanged(sender As Object, e As EventArgs) Handles chkIdle.CheckedChanged
        ' When idle is off, the combo is only disabled. Its value is still saved with the
        ' settings.
        cboIdle.Enabled = chkIdle.Checked
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Cursor = Cursors.WaitCursor
        ' The record is built fresh and every field is written from the controls. On a first save,
        ' this stores the defaults that LoadData showed.
        Dim data As New ClientSettings
        data.CompanyID = COMPANY_ID
        data.Idle = chkIdle.Checked
        ' SelectedValue comes from the Long column V, so the cast matches the stored type.
        data.IdleMinutes = CType(cboIdle.SelectedValue, Long)
        data.ChangePassword = chkChangePassword.Checked
        data.ChangePhone = chkChangePhone.Checked


        data.RemoteDesktop = chkRemoteDesktop.Checked
        data.VoiceChat = chkVoiceChat.Checked
        data.VideoChat = chkVideoChat.Checked
        data.ConfidenticalMessage = chkConfidentialMessage.Checked
        data.DisplayMobileStatusOnline = chkDisplayMobileStatusOnline.Checked
        data.ChangeProfilePicture = chkChangeProfilePicture.Checked
        data.DisableSignout = chkDisableSignout.Checked
        data.BuzzMessage = chkBuzz.Checked
        data.PreviousGroupChatMessage = chkPrevGroupChatMessage.Checked
        data.ServerLessCommunication = chkServerLessCommunication.Checked
        data.AcknowledgementMessage = chkAcknowledgementMessage.Checked

        gLS.SaveClientSettings(data)
        WebAPIClient.DeleteClientSettings()
        Cursor = Cursors.Default
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
