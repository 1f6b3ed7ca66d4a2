''' <summary>
''' The user import/export dialog opened from Tools: exports the company's users to a CSV file
''' and imports users from one, with the fields the user form edits. The Password column is
''' exported empty (only its hash is stored) and hashed on import as the user form saves it.
''' </summary>
Public Class frmUserImportExport
    Inherits Form

    Private Shared ReadOnly Columns As String() = {"DisplayName", "LoginName", "Password", "Email", "GroupName", "MobilePhone", "Active", "Role"}
    Private ReadOnly txtResult As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(12, 48), .Size = New Size(456, 200)}

    Public Sub New()
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 300)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Dim btnExport As New Button With {.Text = "Export...", .Location = New Point(12, 12), .Size = New Size(100, 26)}
        Dim btnImport As New Button With {.Text = "Import...", .Location = New Point(120, 12), .Size = New Size(100, 26)}
        Dim btnClose As New Button With {.Text = "Close", .DialogResult = DialogResult.Cancel, .Location = New Point(388, 260)}
        AddHandler btnExport.Click, AddressOf btnExport_Click
        AddHandler btnImport.Click, AddressOf btnImport_Click
        Controls.AddRange({btnExport, btnImport, txtResult, btnClose})
        CancelButton = btnClose
    End Sub

    Public Sub Show_Dialog(owner As IWin32Window)
        ShowDialog(owner)
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs)
        Try
            Dim dlg As New SaveFileDialog With {.Filter = "CSV files (*.csv)|*.csv", .FileName = "Users.csv"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtResult.Text = String.Format("{0} users exported to {1}.", ExportUsers(dlg.FileName), dlg.FileName)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            AppendFile("btnExport_Click", ex)
        End Try
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs)
        Try
            Dim dlg As New OpenFileDialog With {.Filter = "CSV files (*.csv)|*.csv|All Files|*.*"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Dim messages = ImportUsers(dlg.FileName)
                txtResult.Text = String.Join(Environment.NewLine, messages)
                MsgBox(messages.Last())
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            AppendFile("btnImport_Click", ex)
        End Try
    End Sub

    ''' <summary>Writes the company's users to the file, a header line first; gives the count.</summary>
    Public Function ExportUsers(fileName As String) As Integer
        Dim users = gLS.GetUserList(COMPANY_ID)
        Dim lines As New List(Of String) From {String.Join(",", Columns)}
        For Each u In users
            lines.Add(String.Join(",", {u.DisplayName, u.LoginName, "", u.Email, u.GroupName, u.MobilePhone, CStr(u.Active), u.Role}.Select(Function(v) """" & If(v, "").Replace("""", """""") & """")))
        Next
        IO.File.WriteAllLines(fileName, lines)
        Return users.Length
    End Function

    ''' <summary>
    ''' Adds a user for each row of the file (columns named in its header line). A row with an empty
    ''' login name or one that already exists is refused; gives a message per refused row and a
    ''' summary last.
    ''' </summary>
    Public Function ImportUsers(fileName As String) As List(Of String)
        Dim messages As New List(Of String)
        Dim added As Integer
        Dim groups = gLS.GetGroupList(COMPANY_ID)
        Using parser As New FileIO.TextFieldParser(fileName) With {.TextFieldType = FileIO.FieldType.Delimited, .HasFieldsEnclosedInQuotes = True}
            parser.SetDelimiters(",")
            Dim header = parser.ReadFields().Select(Function(h) h.Trim()).ToList()
            While Not parser.EndOfData
                Dim rowNo = parser.LineNumber
                Dim fields = parser.ReadFields()
                Dim field = Function(name As String) As String
                                Dim i = header.FindIndex(Function(h) h.Equals(name, StringComparison.OrdinalIgnoreCase))
                                Return If(i >= 0 AndAlso i < fields.Length, fields(i).Trim(), "")
                            End Function
                Dim login = field("LoginName")
                If login = "" Then
                    messages.Add(String.Format("Row {0}: refused, the login name is empty.", rowNo))
                    Continue While
                End If
                If gLS.GetUserByLoginName(login) IsNot Nothing Then
                    messages.Add(String.Format("Row {0}: refused, the login name '{1}' already exists.", rowNo, login))
                    Continue While
                End If
                Dim group = groups.FirstOrDefault(Function(g) String.Equals(g.GroupName, field("GroupName"), StringComparison.OrdinalIgnoreCase))
                Dim password = field("Password")
                Dim active As Boolean = True
                If field("Active") <> "" Then Boolean.TryParse(field("Active"), active)
                Dim u As New OM.OMLSDB.DTO.User With {.CompanyID = COMPANY_ID,
                    .DisplayName = If(field("DisplayName") = "", login, field("DisplayName")),
                    .LoginName = login,
                    .Password = If(password = "", "", gLS.SaltMd5AddSecret(password)),
                    .Email = field("Email"),
                    .GroupId = If(group Is Nothing, 0, group.GroupID),
                    .GroupName = If(group Is Nothing, "", group.GroupName),
                    .MobilePhone = field("MobilePhone"),
                    .Gender = "",
                    .Active = active,
                    .Role = If(field("Role").Equals("M", StringComparison.OrdinalIgnoreCase), "M", "U"),
                    .CreatedDate = Now,
                    .LastLoggedIN = Now}
                Dim id = gLS.AddUser(u)
                ' the new contact goes to the server as the user form sends it
                WebAPIClient.UpdateUser(String.Concat(u.DisplayName, "^", String.Format("{0}@ ", id), "^", u.GroupName, "^", ""))
                added += 1
            End While
        End Using
        messages.Add(String.Format("{0} users imported, {1} rows refused.", added, messages.Count))
        Return messages
    End Function

End Class
