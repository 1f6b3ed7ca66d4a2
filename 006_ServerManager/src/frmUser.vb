''' <summary>
''' Create-or-edit dialog for one user. LoadData fills the group list and, when the form's Tag holds
''' a nonzero user ID, loads that user's fields through gLS. Picking or deleting a photo changes
''' nothing on disk except a cropped copy in PHOTO_PATH\temp; the choice is recorded in
''' picbUserPhoto.Tag (path of the staged file) and picDeleteUPhoto.Tag (delete flag). btnOk_Click
''' saves the user first, then reads those two tags to replace or remove the stored photo file and
''' record. It then pushes a caret-joined summary to WebAPIClient.UpdateUser. LoadData must run
''' before the form is shown, because it also empties and recreates the temp folder.
''' </summary>
Public Class frmUser
   Public Enum IMAGE
      GROUP
      USER
   End Enum
   ''' <summary>
   ''' Me.Tag selects the mode: 0 starts a blank active user, and any other value is the user ID to
   ''' load. It throws if the lookup returns Nothing, so callers must catch that.
   ''' </summary>
   Public Sub LoadData()
      Dim ls As OM.OMLSDB.DTO.User
      Dim sPKey As String

      ' Runs first so that staged crops left from earlier sessions are gone before a new photo can
      ' be picked.
      CreatePhotoDir()

      Dim SourceTable As OM.OMLSDB.DTO.Group() = gLS.GetGroupList(COMPANY_ID)
      Dim SourceList As New List(Of OM.OMLSDB.DTO.Group)(SourceTable)
      ' Placeholder with ID 0 at index 0; btnOk_Click treats a selected value of 0 as no group
      ' chosen.
      SourceList.Insert(0, New OM.OMLSDB.DTO.Group With {.GroupID = 0, .GroupName = "-- Select One --"})
      cboGroup.DisplayMember = "GroupName"
      cboGroup.ValueMember = "GroupId"
      cboGroup.DataSource = SourceList

      cboGroup.SelectedIndex = 0
      UserTabControl.SelectedIndex = 0

      txtDisplayName.Select()
      If Me.Tag = 0 Then
         chkActive.Checked = True
      Else
         ls = gLS.GetUser(CInt(Me.Tag))
         If ls Is Nothing Then
            Throw New Exception("Load User Failed!")
         End If
         lblUserID.Visible = True
         lblUserID.Text = ls.UserID
         txtDisplayName.Text = ls.DisplayName
         txtEmail.Text = ls.Email

         ' If the user's group is not in the list, SelectedValue stays Nothing, so the placeholder
         ' is selected and the user must pick a group before saving.
         Me.cboGroup.SelectedValue = ls.GroupId
         If Me.cboGroup.SelectedValue Is Nothing Then
            Me.cboGroup.SelectedValue = 0
         End If

         txtLoginname.Text = ls.LoginName
         txtPassword.Text = ls.Password
         txtCPassword.Text = ls.Password
         ' The stored password is kept in the Tag so btnOk_Click can tell whether it was edited;
         ' an unchanged value is saved as is and not hashed again.
         txtPassword.Tag = ls.Password
         txtMobilePhone.Text = ls.MobilePhone

         If ls.UserPhoto IsNot Nothing AndAlso Not String.IsNullOrEmpty(ls.UserPhoto.PhotoKey) Then
            ' Stored photos are named by their key plus ".jpg"; if the file is missing, the
            ' caption stays visible as for a user without a photo.
            sPKey = System.IO.Path.Combine(PHOTO_PATH, String.Format("{0}.jpg", ls.UserPhoto.PhotoKey))
            If System.IO.File.Exists(sPKey) Then
               picbUserPhoto.Image = ImageHandler.ImageFromStream(sPKey)
               lblPhotoCaption.Visible = False
               picDeleteUPhoto.Visible = True
            End If
         End If

         picManagerStatus.Visible = False
         If ls.Active Then
            chkActive.Checked = True
         Else
            chkActive.Checked = False
         End If

         ' btnOk_Click derives the role back from this checkbox: a disabled box means "A", so an
         ' administrator loaded here is saved as "A" whatever its checked state.
         Select Case ls.Role
            Case "M"
               chkManager.Text = "Manager"
               chkManager.Checked = True
               picManagerStatus.Visible = True
            Case "A"
               chkManager.Text = "Administrator"
               chkManager.Checked = True
               chkManager.Enabled = False
               chkActive.Enabled = False
            Case Else
               chkManager.Checked = False
         End Select
      End If
   End Sub
   ''' <summary>
   ''' Also handles clicks on the caption. A confirmed crop is saved into the temp folder under the
   ''' picked file's name, and its path is staged in picbUserPhoto.Tag.
   ''' </summary>
   Private Sub picbUserPhoto_Click(sender As System.Object, e As System.EventArgs) Handles picbUserPhoto.Click, lblPhotoCaption.Click
      Dim openFile As New OpenFileDialog()
      openFile.Filter = "Picture files|*.jpg;*.bmp;*.gif|All Files|*.*"
      openFile.Title = "Select file to send"
      openFile.RestoreDirectory = True
      If openFile.ShowDialog() = DialogResult.OK Then
         Dim frm As New frmPhoto
         frm.File_Name = openFile.FileName
         If frm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim sFN As String = System.IO.Path.Combine(System.IO.Path.Combine(PHOTO_PATH, "temp"), System.IO.Path.GetFileName(openFile.FileName))
            ' Scales the crop to exactly 120 x 120 without keeping its aspect ratio.
            Dim g As New Bitmap(frm.m_CroppedBm, 120, 120)
            g.Save(sFN, Imaging.ImageFormat.Jpeg)
            g.Dispose()
            ClearUserPhoto()
            picbUserPhoto.Image = ImageHandler.ImageFromStream(sFN)
            picbUserPhoto.SizeMode = PictureBoxSizeMode.CenterImage
            picbUserPhoto.Tag = sFN
            Me.lblPhotoCaption.Visible = False
            Me.picDeleteUPhoto.Visible = True
            ' False tells btnOk_Click that this is a new photo and not a deletion.
            Me.picDeleteUPhoto.Tag = False
         End If
         frm = Nothing
      End If
   End Sub

   ''' <summary>
   ''' Only stages the deletion: an empty path plus a True flag makes btnOk_Click remove the stored
   ''' file and record.
   ''' </summary>
   Private Sub picDeleteUPhoto_Click(sender As System.Object, e As System.EventArgs) Handles picDeleteUPhoto.Click
      ClearUserPhoto()
      picbUserPhoto.Tag = String.Empty
      Me.lblPhotoCaption.Visible = True
      Me.picDeleteUPhoto.Visible = False
      Me.picDeleteUPhoto.Tag = True
   End Sub

   ''' <summary>
   ''' Disposes the shown image before dropping it so its resources are released before a
   ''' replacement is assigned.
   ''' </summary>
   Private Sub ClearUserPhoto()
      If picbUserPhoto.Image IsNot Nothing Then
         picbUserPhoto.Image.Dispose()
         picbUserPhoto.Image = Nothing
      End If
   End Sub

   ''' <summary>
   ''' Errors are swallowed, so a folder that could not be created only shows up later, when a crop
   ''' is saved into it.
   ''' </summary>
   Private Sub CreatePhotoDir()
      Try
         If Not System.IO.Directory.Exists(PHOTO_PATH) Then
            System.IO.Directory.CreateDirectory(PHOTO_PATH)
         End If
         If System.IO.Directory.Exists(System.IO.Path.Combine(PHOTO_PATH, "temp")) Then
            System.IO.Directory.Delete(System.IO.Path.Combine(PHOTO_PATH, "temp"), True)
         End If
         If Not System.IO.Directory.Exists(System.IO.Path.Combine(PHOTO_PATH, "temp")) Then
            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(PHOTO_PATH, "temp"))
         End If
      Catch ex As Exception
      End Try
   End Sub


   Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
      Dim sPassword As String
      Dim nID As Integer
      Dim sPKey As String
      Dim lsUser, ls As OM.OMLSDB.DTO.User
      Dim bPhotoDeleted, bPhotoUpdated As Boolean

      Dim IsError As Boolean = False

      'check data
      If Trim(txtDisplayName.Text).Length = 0 Then
         errP.SetError(txtDisplayName, "Required!")
         IsError = True
      Else
         errP.SetError(txtDisplayName, "")
      End If

      If Me.cboGroup.SelectedValue = 0 Then
         errP.SetError(cboGroup, "Required!")
         IsError = True
      Else
         errP.SetError(cboGroup, "")
      End If

      If Trim(txtLoginname.Text).Length = 0 Then
         errP.SetError(txtLoginname, "Required!")
         IsError = True
      Else
         errP.SetError(txtLoginname, "")
      End If

      If Trim(txtPassword.Text).Length = 0 Then
         errP.SetError(txtPassword, "Required!")
         IsError = True
      Else
         errP.SetError(txtPassword, "")
      End If

      If Trim(txtCPassword.Text).Length = 0 Then
         errP.SetError(txtCPassword, "Required!")
         IsError = True
      Else
         errP.SetError(txtCPassword, "")
      End If

      If IsError Then Exit Sub

      If txtPassword.Text <> txtCPassword.Text Then
         MsgBox("Password & Confirm Password are not matching!")
         Exit Sub
      End If
      Try
         Me.Cursor = Cursors.WaitCursor
         sPKey = String.Empty
         ' A Tag that is not numeric leaves nID at 0, so the save is treated as a new user.
         Integer.TryParse(Me.Tag, nID)

         ' For a new user no stored password was put in the Tag, so the entered text differs from
         ' it and is hashed.
         If txtPassword.Tag <> txtPassword.Text Then
            sPassword = gLS.SaltMd5AddSecret(txtPassword.Text)
         Else
            sPassword = txtPassword.Text
         End If

         lsUser = New OM.OMLSDB.DTO.User With {.CompanyID = COMPANY_ID, .UserID = nID, _
                                             .DisplayName = txtDisplayName.Text, .Email = txtEmail.Text,
                                             .GroupId = Me.cboGroup.SelectedValue}


         lsUser.GroupName = IIf(lsUser.GroupId > 0, Me.cboGroup.Text, "")
         lsUser.LoginName = txtLoginname.Text
         lsUser.Password = sPassword
         lsUser.Gender = ""
         lsUser.MobilePhone = txtMobilePhone.Text
         lsUser.Active = IIf(chkActive.Checked, True, False)
         ' Disabled box gives "A"; otherwise checked gives "M" and unchecked "U".
         lsUser.Role = IIf(chkManager.Enabled, IIf(chkManager.Checked, "M", "U"), "A")
         ls = lsUser
         If nID = 0 Then
            ls.CreatedDate = Now
            ls.LastLoggedIN = Now
            nID = gLS.AddUser(ls)
            ' The new ID is written back to the Tag, so pressing OK again after a later error
            ' updates this user instead of adding a second one.
            Me.Tag = nID
         Else
            gLS.UpdateUser(ls, False)
            ls.UserKey = gLS.GetUserKey(ls.UserID)
         End If

         bPhotoUpdated = False
         bPhotoDeleted = False
         ' Path staged means a new photo. Empty path with a True flag means delete. Otherwise the
         ' photo is left alone; Convert.ToBoolean returns False for Nothing.
         If String.IsNullOrEmpty(picbUserPhoto.Tag) Then
            If Convert.ToBoolean(picDeleteUPhoto.Tag) Then
               bPhotoUpdated = True
               bPhotoDeleted = True
            End If
         Else
            bPhotoUpdated = True
            bPhotoDeleted = False
         End If

         ' Read before any change, so the old file can still be found and deleted by its key.
         sPKey = gLS.GetPhotoKey(nID)
         If bPhotoUpdated Then
            'delete the existing photo file
            If Not String.IsNullOrEmpty(sPKey) Then
               ClearUserPhoto()
               'delete the current photo file
               System.IO.File.Delete(System.IO.Path.Combine(PHOTO_PATH, String.Format("{0}.jpg", sPKey)))
            End If
            If bPhotoDeleted Then
               sPKey = String.Empty
               gLS.DeletePhoto(nID)
            Else
               Dim Photo As New OM.OMLSDB.DTO.Photo
               Photo.UserID = nID
               ' The extension comes from the picked file's name, though the staged content was
               ' always saved as JPEG.
               Photo.PhotoFormat = System.IO.Path.GetExtension(picbUserPhoto.Tag)
               gLS.AddPhoto(Photo)
               sPKey = Photo.PhotoKey

               If System.IO.File.Exists(picbUserPhoto.Tag) Then
                  ' The staged file is copied under the key taken from the photo record, matching
                  ' the name LoadData looks for.
                  System.IO.File.Copy(picbUserPhoto.Tag, System.IO.Path.Combine(PHOTO_PATH, String.Format("{0}.jpg", Photo.PhotoKey)))
                  System.IO.File.Delete(picbUserPhoto.Tag)
               End If
            End If
         End If

         Dim sKey As String = ls.UserKey

         ' With no user key, a fallback is built from the ID, e.g. 42 gives "42@ ", and a resource
         ' of "r" then gives "42@ /r".
         If String.IsNullOrEmpty(sKey) Then
            sKey = String.Format("{0}@ ", nID)
         End If
         If Not String.IsNullOrEmpty(ls.Resource) Then
            sKey = String.Format("{0}/{1}", sKey, ls.Resource)
         End If
         'send the updated contact to server
         WebAPIClient.UpdateUser(String.Concat(ls.DisplayName, "^", sKey, "^", ls.GroupName, "^", sPKey))
         Me.Cursor = Cursors.Default
         Me.DialogResult = Windows.Forms.DialogResult.OK
         Me.Close()
      Catch ex As Exception
         ' The form stays open after an error, so the user can correct the input and press OK
         ' again.
         Me.Cursor = Cursors.Default
         If Not ex.InnerException Is Nothing Then
            MsgBox(ex.Message & "-" & ex.InnerException.Message)
         Else
            MsgBox(ex.Message)
         End If
      End Try

   End Sub

   Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
      Me.DialogResult = Windows.Forms.DialogResult.Cancel
      Me.Close()
   End Sub

   Private Sub chkManager_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkManager.CheckedChanged
      ' Keeps the manager status icon in step with the checkbox.
      picManagerStatus.Visible = chkManager.Checked
   End Sub
End Class
