' Edits one API key record: its name, comments, a randomly generated key and a set of two-letter
' permission codes. On load, the record ID held in the form's Tag is looked up and its fields and
' checkboxes are filled in. Every checkbox change goes through SavePermissions, which keeps the
' comma-terminated code string in Permissions current. OK validates the name, then SaveAPI checks
' that the name is unused and that a permission is set before AddAPIToDB sends the record to gLS
' and writes the returned ID back into Tag.
Imports System.Security.Cryptography
Imports OM

Public Class frmAPI
    ''' <summary>
    ''' Holds the selected codes, each followed by a comma, for example "UC,GC,". It starts empty
    ''' and is built only through SavePermissions, including while LoadAPI ticks boxes for a stored
    ''' record.
    ''' </summary>
    Dim Permissions As String = ""
    ''' <summary>
    ''' Each character is first chosen, with even odds, to be a digit or a letter, then picked
    ''' uniformly within that group. Digits therefore fill about half the key rather than 10 of
    ''' every 36 characters. A length of 0 gives an empty array and an empty string.
    ''' </summary>
    Private Function GetUniqueID(Optional ByVal length As Integer = 32) As String
        Dim arr(length - 1) As Char
        Dim NumAscIICode As Short = 48
        Dim UCaseAscIICode As Short = 65
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            For I As Integer = 0 To length - 1
                If SecureNext(rng, 2) = 0 Then
                    ' SecureNext(rng, 10) gives 0 to 9, so this adds '0' to '9'.
                    arr(I) = ChrW(SecureNext(rng, 10) + NumAscIICode)
                Else
                    ' SecureNext(rng, 26) gives 0 to 25, so this adds 'A' to 'Z'.
                    arr(I) = ChrW(SecureNext(rng, 26) + UCaseAscIICode)
                End If
            Next
        End Using
        Return New String(arr)
    End Function
    ''' <summary>
    ''' Rejection sampling keeps the result unbiased. Callers pass 2, 10 and 26, and maxValue must
    ''' not be 0, since Mod would then divide by zero.
    ''' </summary>
    Private Shared Function SecureNext(ByVal rng As RandomNumberGenerator, ByVal maxValue As Integer) As Integer
        Dim buffer(0) As Byte
        ' Limit is the largest multiple of maxValue up to 256. For 10, 256 Mod 10 is 6, so the
        ' limit is 250 and each residue 0 to 9 comes from exactly 25 byte values. For 26 the limit
        ' is 234, with 9 bytes per letter. For 2 the limit is 256, so no byte is ever redrawn.
        Dim limit As Integer = 256 - (256 Mod maxValue)
        Do
            ' Bytes at or above the limit are redrawn; mapping them would favour the low residues.
            rng.GetBytes(buffer)
        Loop While buffer(0) >= limit
        Return buffer(0) Mod maxValue
    End Function
    Private Sub btnGenerateKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerateKey.Click
        Try
            txtAPIkey.Text = GetUniqueID()
        Catch ex As Exception
            AppendFile("btnGenerateKey_Click", ex)
        End Try
    End Sub
    Public Sub LoadAPI()
        Try
            Dim apiID As Long
            ' A Tag that does not parse leaves apiID at 0.
            Long.TryParse(Me.Tag, apiID)
            Dim api = gLS.GetAPIByID(apiID)
            If api IsNot Nothing Then
                txtName.Text = api.Name
                txtComments.Text = api.Comments
                txtAPIkey.Text = api.Apikey
                ' Stored strings end with a comma, so Split yields a trailing empty element, which
                ' the first branch skips. Unknown codes are also ignored.
                Dim permissionCodes As String() = Split(api.Permissions, ",")
                For Each code In permissionCodes
                    If code.Equals("") Then
                    ElseIf code.Equals("UC") Then
                        ' Setting Checked raises CheckedChanged, which appends the code to
                        ' Permissions. This is how a loaded record's permissions reach the field
                        ' that SaveAPI checks.
                        chkCreateUser.Checked = True
                    ElseIf code.Equals("UU") Then
                        chkUpdateUser.Checked = True
                    ElseIf code.Equals("UD") Then
                        chkDeleteUser.Checked = True
                    ElseIf code.Equals("UG") Then
                        chkGetUser.Checked = True
                    ElseIf code.Equals("UL") Then
                        chkGetAllUsers.Checked = True
                    ElseIf code.Equals("US") Then
                        chkGetUserStatus.Checked = True
                    ElseIf code.Equals("UP") Then
                        chkPersonalMessage.Checked = True

                    ElseIf code.Equals("GC") Then
                        chkCreateGroup.Checked = True
                    ElseIf code.Equals("GU") Then
                        chkUpdateGroup.Checked = True
                    ElseIf code.Equals("GD") Then
                        chkDeleteGroup.Checked = True
                    ElseIf code.Equals("GG") Then
                        chkGetGroup.Checked = True
                    ElseIf code.Equals("GL") Then
                        chkGetAllGroups.Checked = True

                    ElseIf code.Equals("CC") Then
                        chkCreateChatRoom.Checked = True
                    ElseIf code.Equals("CU") Then
                        chkUpdateChatRoom.Checked = True
                    ElseIf code.Equals("CD") Then
                        chkDeleteChatroom.Checked = True
                    ElseIf code.Equals("CG") Then
                        chkGetChatRoom.Checked = True
                    ElseIf code.Equals("CL") Then
                        chkGetAllChatRooms.Checked = True

                    ElseIf code.Equals("SN") Then
                        chkSendNotification.Checked = True
                    End If
                Next
            End If
        Catch ex As Exception
            AppendFile("LoadAPI", ex)
            MsgBox(ex.Message)
            ' Setting DialogResult on a modally shown form ends its showing, so a failed load does
            ' not leave a half-filled editor open.
            Me.DialogResult = DialogResult.Cancel
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim blnError As Boolean = False

        Try
            ' A name made only of spaces counts as missing. The error marker is cleared again once
            ' a name is present.
            If Trim(txtName.Text).Length = 0 Then
                errP.SetError(txtName, "Required!")
                blnError = True
            Else
                errP.SetError(txtName, "")
            End If

            If blnError Then
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor

            If SaveAPI() Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception
            AppendFile("btnOk_Click", ex)
        End Try

        ' Runs after the Try as well, so the wait cursor is reset both after a logged exception
        ' and after a save that SaveAPI refused.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The name check runs before the permission check, so a duplicate name is reported first. An
    ''' exception is logged and falls through to Return Nothing, which a Boolean function turns into
    ''' False and which keeps the form open.
    ''' </summary>
    Private Function SaveAPI() As Boolean
        Try
            Dim Key As String = txtAPIkey.Text
            If APIExists(txtName.Text.Trim) Then
                MsgBox("Name already exists", , "PrivoRio")
                txtName.Focus()
                Return False
            Else
                If Permissions.Trim.Equals("") Then
                    MsgBox("Please select Permissions", , "PrivoRio")
                    txtName.Focus()
                    Return False
                Else
                    Return AddAPIToDB(Key)
                End If
            End If

        Catch ex As Exception
            AppendFile("SaveAPI", ex)
        End Try
        Return Nothing
    End Function

    Private Function AddAPIToDB(ByVal apikey1 As String) As Boolean
        Try
            Dim objAPI As New OMLSDB.DTO.API()
            Dim sqlquery As New Text.StringBuilder
            Dim apiID As Long
            Long.TryParse(Me.Tag, apiID)
            ' ApikeyID is the ID parsed from Tag, or 0 when Tag does not parse. That value is
            ' passed to gLS.AddAPI along with the trimmed name and comments and the current
            ' Permissions string.
            objAPI = New OMLSDB.DTO.API() With {
            .ApikeyID = apiID,
            .Apikey = apikey1,
            .Name = txtName.Text.Trim(),
            .Permissions = Permissions,
            .Comments = txtComments.Text.Trim(),
            .CompanyID = COMPANY_ID
            }

            objAPI = gLS.AddAPI(objAPI)
            ' Storing the returned ID lets later code that parses Tag, such as APIExists and a
            ' repeated save, use the saved record's ID.
            Me.Tag = objAPI.ApikeyID
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' The base form's window parameters are kept, and one extra extended style bit is ORed
            ' in.
            Dim cpar As CreateParams = MyBase.CreateParams
            cpar.ExStyle = cpar.ExStyle Or &H2000000
            Return cpar
        End Get
    End Property
    ''' <summary>
    ''' Checking appends the code and a comma, and unchecking removes that code and its comma.
    ''' Example: checking UC and then GC gives "UC,GC,", and unchecking UC then leaves "GC,".
    ''' </summary>
    Private Sub SavePermissions(ByVal chk As CheckBox, perm As String)
        If chk.Checked Then
            Permissions = Permissions & perm & ","
        Else
            Permissions = Permissions.Replace(perm & ",", "")
        End If
    End Sub

    Private Sub chkCreateUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateUser.CheckedChanged
        SavePermissions(chkCreateUser, "UC")
    End Sub
    Private Function APIExists(ByVal apiName As String) As Boolean
        Dim apiID As Long
        Long.TryParse(Me.Tag, apiID)
        ' Both the current ID and the name are passed, so gLS decides whether the name clashes
        ' with the record that is being edited.
        If gLS.CheckAPIExists(apiID, apiName) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub chkUpdateUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkUpdateUser.CheckedChanged
        SavePermissions(chkUpdateUser, "UU")
    End Sub

    Private Sub chkDeleteUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkDeleteUser.CheckedChanged
        SavePermissions(chkDeleteUser, "UD")
    End Sub

    Private Sub chkGetUser_CheckedChanged(sender As Object, e As EventArgs) Handles chkGetUser.CheckedChanged
        SavePermissions(chkGetUser, "UG")
    End Sub

    Private Sub chkGetAllUsers_CheckedChanged(sender As Object, e As EventArgs) Handles chkGetAllUsers.CheckedChanged
        SavePermissions(chkGetAllUsers, "UL")
    End Sub

    Private Sub chkGetUserStatus_CheckedChanged(sender As Object, e As EventArgs) Handles chkGetUserStatus.CheckedChanged
        SavePermissions(chkGetUserStatus, "US")
    End Sub

    Private Sub chkPersonalMessage_CheckedChanged(sender As Object, e As EventArgs) Handles chkPersonalMessage.CheckedChanged
        SavePermissions(chkPersonalMessage, "UP")
    End Sub

    Private Sub chkCreateGroup_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateGroup.CheckedChanged
        SavePermissions(chkCreateGroup, "GC")
    End Sub

    Private Sub chkUpdateGroup_CheckedChanged(sender As Object, e As EventArgs) Handles chkUpdateGroup.CheckedChanged
        SavePermissions(chkUpdateGroup, "GU")
    End Sub

    Private Sub chkDeleteGroup_CheckedChanged(sender As Object, e As EventArgs) Handles chkDeleteGroup.CheckedChanged
        SavePermissions(chkDeleteGroup, "GD")
    End Sub

    Private Sub chkGetGroup_CheckedChanged(sender As Object, e As EventArgs) Handles chkGetGroup.CheckedChanged
        SavePermissions(chkGetGroup, "GG")
    End Sub

    Private Sub chkGetAllGroups_CheckedChanged(sender As Object, e As EventArgs) Handles chkGetAllGroups.CheckedChanged
        SavePermissions(chkGetAllGroups, "GL")

    End Sub

    Private Sub chkCreateChatRoom_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateChatRoom.CheckedChanged
        SavePermissions(chkCreateChatRoom, "CC")
    End Sub

    Private Sub chkUpdateChatRoom_CheckedChanged(sender As Object, e As EventArgs) Handles chkUpdateChatRoom.CheckedChanged
        SavePermissions(chkUpdateChatRoom, "CU")

    End Sub

    Private Sub chkDeleteChatroom_CheckedChanged(sender As Object, e As EventArgs) Handles chkDeleteChatroom.CheckedChanged
        SavePermissions(chkDeleteChatroom, "CD")
    End Sub

    Private Sub chkGetChatRoom_CheckedChanged(sender As Object, e As EventArgs) Handles chkGetChatRoom.CheckedChanged
        SavePermissions(chkGetChatRoom, "CG")
    End Sub

    Private Sub chkGetAllChatRooms_CheckedChanged(sender As Object, e As EventArgs) Handles chkGetAllChatRooms.CheckedChanged
        SavePermissions(chkGetAllChatRooms, "CL")

    End Sub

    Private Sub txtAPIkey_KeyDown(sender As Object, e As KeyEventArgs)
        ' Suppressing every key press keeps typed input out of the key box when this handler is
        ' attached.
        e.SuppressKeyPress = True
    End Sub

    Private Sub frmAPI_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadAPI()
        ' Focus set during Load happens before the form is visible, so frmAPI_Shown sets it again.
        txtName.Focus()
    End Sub

    Private Sub chkSendNotification_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendNotification.CheckedChanged
        SavePermissions(chkSendNotification, "SN")
    End Sub

    Private Sub frmAPI_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        txtName.Focus()
    End Sub

    Private Sub txtName_LostFocus(sender As Object, e As EventArgs) Handles txtName.LostFocus
        ' A record with no key gets one as soon as the user leaves the name box. The click handler
        ' ignores its arguments, so Nothing is passed for both.
        If String.IsNullOrEmpty(txtAPIkey.Text) Then btnGenerateKey_Click(Nothing, Nothing)
    End Sub

    Private Sub txtAPIkey_Click(sender As Object, e As EventArgs) Handles txtAPIkey.Click
        txtAPIkey.SelectAll()
        ' Clicking the key copies it to the clipboard and shows a "Copied" tooltip straight away,
        ' and ToolTipTimer is started so the tip can be removed later.
        Clipboard.SetText(txtAPIkey.Text)
        ToolTip1.InitialDelay = 0
        ToolTip1.SetToolTip(txtAPIkey, "Copied")
        ToolTipTimer.Start()

    End Sub

    Private Sub ToolTipTimer_Tick(sender As Object, e As EventArgs) Handles ToolTipTimer.Tick
        ' Stopping the timer first makes each tick fire once per click, and RemoveAll then clears
        ' the "Copied" tip.
        ToolTipTimer.Stop()
        ToolTip1.RemoveAll()
    End Sub
End Class
