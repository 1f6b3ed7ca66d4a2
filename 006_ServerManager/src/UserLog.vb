''' <summary>
''' The online users' information window opened from Tools: asks the server for the signed-in
''' users' details (WebAPIClient.RequestUserInformation) and lists each user's vCard as the admin
''' channel (CSConnection.Client) passes it on, one row a user.
''' </summary>
Public Class UserLog
    Inherits Form

    Private ReadOnly lvwUsers As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .GridLines = True}
    Private _client As CSClient

    Public Sub New()
        Text = "User Log"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 360)
        For Each c In {"Display Name", "User Name", "Role", "Host Name", "Host IP", "OS", "OS Bit", "RAM", "Processor", "System Drive", "Running Processes", "Version"}
            lvwUsers.Columns.Add(c, 90)
        Next
        Dim btnClose As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
        Controls.Add(lvwUsers)
        Controls.Add(btnClose)
        CancelButton = btnClose
    End Sub

    Private Sub UserLog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            _client = CSConnection.Client
            If _client IsNot Nothing Then AddHandler _client.VCardEvent, AddressOf Client_VCardEvent
            WebAPIClient.RequestUserInformation()
        Catch ex As Exception
            AppendFile("UserLog_Load", ex)
        End Try
    End Sub

    Private Sub UserLog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If _client IsNot Nothing Then RemoveHandler _client.VCardEvent, AddressOf Client_VCardEvent
    End Sub

    ''' <summary>Shows the user's row, in place of an earlier row of the same user.</summary>
    Private Sub Client_VCardEvent(info As VCardInfo)
        Try
            If InvokeRequired Then
                BeginInvoke(New Action(Of VCardInfo)(AddressOf Client_VCardEvent), info)
                Return
            End If
            Dim item As New ListViewItem({info.Displayname, info.Username, info.Role, info.UserDomainname, info.HostIP, info.OS, info.OSBit, info.RAM, info.Processor, info.SystemDrive, info.NoOfRunningProcess, info.Version}) With {.Name = info.Displayname}
            lvwUsers.Items.RemoveByKey(info.Displayname)
            lvwUsers.Items.Add(item)
        Catch ex As Exception
            AppendFile("Client_VCardEvent", ex)
        End Try
    End Sub

End Class
