' Manages the profile and group parts of the settings form: publishing the user's phone, email,
' title and photo, restarting the program after a language change, and keeping the chat-room list
' and custom-group popups in step with the local database. The photo flow passes through shared
' state. lblChangePhoto_Click opens the crop dialog, and OnSetImage writes the cropped picture to
' UserPhoto.jpg under PROFILE_PATH and sets pctPhoto.Tag to "1". lblClearPhoto_Click sets that Tag
' to "2" instead, and PublishUserProfile later reads the Tag to choose the upload or the removal.
' Setting pnldisplayoptions.Tag to "1" marks the display fields as changed. While the form's own
' Tag is "L", most change handlers do nothing. frmUsers.FrmCusgroup holds the one open group
' popup.
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.OMDB
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq
Imports OM.File
Imports System.IO
Imports OM.User
Imports System.Globalization

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

#Region " Custom Group "

#End Region

#Region " Common Language "

#End Region

#Region " Display Options "

#Region " Profile photo Part "

    ''' <summary>
    ''' Builds one vCard SET query holding the three text fields and, depending on pctPhoto.Tag, an
    ''' uploaded or emptied photo, then sends it. The reply is handled by VCardIQCallback. The Try
    ''' catches and logs any failure, so a problem midway can leave the new photo files written but
    ''' the query unsent.
    ''' </summary>
    Private Sub PublishUserProfile()
        Try
            Dim profileiq As VcardIq
            Dim profileElement As Element
            Dim photopath, smallphotopath, bigphotopath As String

            profileiq = New VcardIq
            profileiq.Type = OM.Packet.protocol.client.IqType.SET
            ' VCardIQCallback is later registered under this same id, so the reply can be matched
            ' to it.
            profileiq.Id = OM.Packet.Id.GetNextId()

            profileElement = New Element("MOBILE_PHONE")
            profileElement.Value = txtPhone.TBox.Text
            profileiq.Vcard.AddChild(profileElement)

            profileElement = New Element("EMAIL")
            profileElement.Value = txtEmail.TBox.Text
            profileiq.Vcard.AddChild(profileElement)

            profileElement = New Element("TITLE")
            profileElement.Value = txtTitle.TBox.Text
            profileiq.Vcard.AddChild(profileElement)

            ' When the Tag is Nothing, no photo action was chosen, and only the phone, email and
            ' title elements are sent.
            If Not pctPhoto.Tag Is Nothing Then
                If Not String.IsNullOrEmpty(pctPhoto.Tag) Then
                    'delete existing photo
                    Dim existingPhoto As OM.OMDB.DTO.Photo = OMDB.GetPhoto(ExClient.Client().UserId)
                    ' The old photo's paths are only set when the database has a photo for this
                    ' user. Otherwise they stay unset when they reach the deletes after the
                    ' Select.
                    If Not existingPhoto Is Nothing Then
                        photopath = Path.Combine(PROFILE_PATH, existingPhoto.PhotoKey)
                        smallphotopath = Path.Combine(PROFILE_SMALL_PATH, existingPhoto.PhotoKey)
                        bigphotopath = GetProfileBigPath(existingPhoto.PhotoKey)
                    End If
                End If

                Dim selectedphoto As String
                ' This is the file OnSetImage saves after a crop is confirmed. Branch "1" depends
                ' on it already existing.
                selectedphoto = Path.Combine(PROFILE_PATH, "UserPhoto.jpg")

                Select Case pctPhoto.Tag
                    Case "1"
                        Dim userphotoKey As String
                        ' Example: user 42 at 14:07:09 on 5 March gives "U420305140709", because
                        ' "HH" is the 24-hour clock. The timestamp gives each new photo a key of
                        ' its own, so the old files removed after the Select are normally not the
                        ' new ones.
                        userphotoKey = String.Format("U{0}{1}", ExClient.Client().UserId, Now.ToString("MMddHHmmss", CultureInfo.InvariantCulture))
                        Dim photobig As String = GetProfileBigPath(userphotoKey)
                        Dim photopath1 As String = Path.Combine(PROFILE_PATH, userphotoKey)

                        ' The big copy is made from the selected file first, and the profile-size
                        ' copy is then made from the big copy. The two DeleteFile calls clear any
                        ' file already at the target paths before each resize writes.
                        DeleteFile(photobig)
                        ImageHelper.Resize(selectedphoto, PROFILE_BIG_SIZE, PROFILE_BIG_SIZE, photobig, False)

                        DeleteFile(photopath1)
                        ImageHelper.Resize(photobig, PROFILE_SIZE, PROFILE_SIZE, photopath1, False)

                        Dim img As Image
                        ' Newer servers receive the big file through SendProfileAsFile. Older ones
                        ' receive the original selected image embedded as a JPEG Photo element
                        ' inside this same vCard.
                        If Is_Above_1_8_1_Server() Then
                            SendProfileAsFile(photobig)
                        Else
                            Dim photoimg = ImageFromFile(selectedphoto, False, False)
                            Dim photoele As New OM.Packet.protocol.iq.Photo
                            photoele.SetImage(photoimg, Imaging.ImageFormat.Jpeg)
                            profileiq.Vcard.AddChild(photoele)
                        End If

                        DeleteFile(Path.Combine(PROFILE_SMALL_PATH, userphotoKey))

                        ' The displayed picture is reloaded by the new key and pushed to the user
                        ' list before the key is stored in the database.
                        img = GetUserPhotofromkey(userphotoKey, ExClient.Client().UserId)
                        frmUsers.SetUserPhoto(ExClient.Client().UserId, img)

                        Actions.AddPhotoToDB(ExClient.Client().UserId, userphotoKey, Imaging.ImageFormat.Jpeg.ToString)
                        DeleteFile(selectedphoto)

                    ' An empty Photo element in the vCard clears the photo on the server. The list
                    ' shows whatever pctPhoto now holds, which lblClearPhoto_Click set to the
                    ' picture fetched for the user after the key was cleared.
                    Case "2" 'remove
                        Dim prfnode As New OM.Packet.protocol.iq.Photo
                        profileiq.Vcard.AddChild(prfnode)

                        Dim blankimage As Image
                        blankimage = pctPhoto.Image
                        frmUsers.SetUserPhoto(ExClient.Client().UserId, blankimage)

                        OMDB.DeletePhoto(ExClient.Client().UserId)
                End Select

                ' The old files are removed only after the new ones are written. In branch "1" the
                ' new key differs from the old one, so these deletes leave the fresh files alone.
                DeleteFile(photopath)
                DeleteFile(smallphotopath)
                DeleteFile(bigphotopath)
            End If
            ' The callback is registered before Send, so a reply that arrives quickly still finds
            ' its handler.
            ExClient.Client().IqGrabber.Add(profileiq.Id, New OM.Client.IqCB(AddressOf VCardIQCallback), Nothing)

            ExClient.Client().Send(profileiq)

        Catch ex As Exception
            LogData("PublishUserProfile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the reply in an EmailSaveResponse that keeps this form as its owner. BeginInvoke
    ''' queues HandleResponse onto the form's UI thread and returns at once, so this callback never
    ''' touches controls itself.
    ''' </summary>
    Private Sub VCardIQCallback(ByVal sender As Object, ByVal iq As OM.Packet.protocol.client.IQ, ByVal data As Object)
        Try
            Dim response As New EmailSaveResponse With {.Iq = iq, .Owner = Me}
            Me.BeginInvoke(New MethodInvoker(AddressOf response.HandleResponse))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SendProfileAsFile(ByVal profilePath As String)
        Try
            Dim imageFileTransfer As New FileTransfer()
            ' 30 December 1899 is the OLE Automation zero date. Init receives it as its only date
            ' argument.
            Dim xp As DateTime = #12/30/1899#
            ' Starts a transfer of the given file to the user's own JID. The long run of empty
            ' strings and False flags fills Init's remaining parameters.
            imageFileTransfer.Init(ExClient.Client().MyJid, profilePath, "", True, "", False, "", _
                                    "", MsgStatus.MsgType.Normal, "", True, "", False, "", "", "", "", False, _
                                    False, False, False, False, False, False, False, xp, "", "", "", True, "", _
                                    False, False, False, False, False, "", "", False, 0L)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region " Language Part "
    ''' <summary>
    ''' The form's Tag is "L", so the handler returns and a change made in code does not prompt. On
    ''' Yes, the panels are marked, settings are saved, a new instance is launched and this one
    ''' exits. On No, the combo returns to OM_LANGUAGE.
    ''' </summary>
    Private Sub cboLanguage_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Tag = "L" Then Exit Sub

            If MessageBox.Show(ChangeLanguageForText("Need to restart for this change to take effect. Are you sure to continue?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                ' These panels get the same "1" marker that the text handlers put on
                ' pnldisplayoptions when their fields change.
                pnlLinkserver.Tag = "1"
                pnlGeneral.Tag = "1"
                SaveGeneralSettings()
                ' The new process starts from the executable's own folder and is launched before
                ' Application.Exit, so the restart happens even though this instance is closing.
                Process.Start(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), String.Format("{0}.exe", PRODUCT_EXE_NAME)))
                Application.Exit()
            Else
                cboLanguage.CBox.Text = OM_LANGUAGE
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Create Group Options "

    Private Sub lblCustomGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCustomGroup.Click
        LoadCustomGroups()
        showpanel(PnlCustomGroup, lblCustomGroup)
        _selectedlabelimg = New Bitmap(My.Resources.groups, New Size(18, 18))
    End Sub

    ''' <summary>
    ''' Opens the chat-room editor for the room cid, or for a new room when editroom is empty. Only
    ''' one editor exists at a time, stored in frmUsers.FrmCusgroup.
    ''' </summary>
    Private Sub AddChatRoomclick(Optional editroom As String = "", Optional cid As Integer = 0)
        Try
            ' When an editor is already open, it is brought forward as it is, and the editroom and
            ' cid passed in here are ignored.
            If Not frmUsers.FrmCusgroup Is Nothing Then
                frmUsers.FrmCusgroup.Show()
                frmUsers.FrmCusgroup.BringToFront()
            Else
                If Not editroom.Equals("") Then
                    If Not _selectedChatRoomItem Is Nothing Then
                        ' Editing is refused when the selected item's role is "M".
                        ' RefreshChatRoomItem also gives role "M" to rooms where the current user
                        ' has no member row.
                        If _selectedChatRoomItem.Role.Equals("M") Then
                            MessageBox.Show(ChangeLanguageForText("No permission to edit"), PRODUCT_NAME)
                            Exit Sub
                        End If
                    End If


                End If
                frmUsers.FrmCusgroup = New frmCustomGroupsNew(False, True, "", editroom, cid, False, True, False, "")
                frmUsers.FrmCusgroup.SelectedRoomId = cid
                ' Once the room is saved, ChatRoomSaved_Handler rebuilds its entry in
                ' flpChatRooms.
                AddHandler frmUsers.FrmCusgroup.ChatRoomSaved, AddressOf ChatRoomSaved_Handler
                frmUsers.FrmCusgroup.StartPosition = FormStartPosition.CenterScreen
                frmUsers.FrmCusgroup.Show()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the list entry for one room from the database, or appends a new entry when none is
    ''' shown. If the room is no longer in the database, the method returns and leaves any existing
    ''' entry untouched.
    ''' </summary>
    Public Sub RefreshChatRoomItem(ByVal chatRoomId As Integer)
        Try
            Dim item As ChatRoomItem = Nothing
            For Each ctl As Control In flpChatRooms.Controls
                ' TryCast skips any control in the panel that is not a ChatRoomItem.
                Dim c = TryCast(ctl, ChatRoomItem)
                If Not c Is Nothing Then
                    If c.ChatRoomId = chatRoomId Then
                        item = c
                        Exit For
                    End If
                End If
            Next

            Dim room = OMDB.GetChatRoom(chatRoomId)
            If room Is Nothing Then Return

            Dim users As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(chatRoomId)
            ' The count leaves out the current user. Example: with 5 member rows, one of them the
            ' user's own with role "A", the item shows 4 members and role "A". With no own row, it
            ' shows 5 members and role "M".
            Dim role As String = "M"
            Dim memberCount As Integer = users.Count
            For Each roomUser As ChatRoomUser In users
                ' Both IDs are converted with CStr, so the match holds even when the two are
                ' stored as different types.
                If CStr(roomUser.ServerUserID) = CStr(ExClient.Client().UserId) Then
                    role = roomUser.Role
                    memberCount -= 1
                End If
            Next

            If Not item Is Nothing Then
                item.UpdateInfo(room.GetRoomName, memberCount, role)
            Else
                item = New ChatRoomItem(room.GetRoomName, chatRoomId, role, memberCount)
                item.Width = GetChatRoomItemWidth()
                AddHandler item.EditClicked, AddressOf ChatRoomItem_EditClicked
                AddHandler item.DeleteClicked, AddressOf ChatRoomItem_DeleteClicked
                AddHandler item.DoubleClick, AddressOf ChatRoomItem_DoubleClick
                flpChatRooms.Controls.Add(item)
                ' The three calls that follow appending also follow the append in
                ' ChatRoomSaved_Handler. The new item sits at the end of the panel, so the
                ' last-item flag has to be recomputed.
                RefreshChatRoomItemIsLast()
                SuppressChatRoomsHorizontalScroll()
                LayoutChatRoomItems()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the room's entry with a freshly built one, using the name carried by the event. The
    ''' rebuilt item always goes to the end of the panel. The loop casts every control to
    ''' ChatRoomItem, so it relies on the panel holding only those.
    ''' </summary>
    Private Sub ChatRoomSaved_Handler(ByVal roomId As Integer, ByVal roomName As String)
        Try
            Dim item As ChatRoomItem = Nothing
            For Each roomItem As ChatRoomItem In flpChatRooms.Controls
                If roomItem.ChatRoomId = roomId Then
                    item = roomItem
                    Exit For
                End If
            Next

            If Not item Is Nothing Then
                item.Dispose()
                flpChatRooms.Controls.Remove(item)
            End If

            ' Unlike RefreshChatRoomItem, the count here includes the current user, and the role
            ' stays empty when the user has no member row.
            Dim users As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(roomId)
            Dim role As String = ""
            Dim memberCount As Integer = users.Count

            For Each user As ChatRoomUser In users
                If CStr(user.ServerUserID) = CStr(ExClient.Client().UserId) Then
                    role = user.Role
                End If
            Next

            Dim item1 As New ChatRoomItem(roomName, roomId, role, memberCount)
            item1.Width = GetChatRoomItemWidth()
            AddHandler item1.EditClicked, AddressOf ChatRoomItem_EditClicked
            AddHandler item1.DeleteClicked, AddressOf ChatRoomItem_DeleteClicked
            AddHandler item1.DoubleClick, AddressOf ChatRoomItem_DoubleClick
            flpChatRooms.Controls.Add(item1)
            RefreshChatRoomItemIsLast()
            SuppressChatRoomsHorizontalScroll()
            LayoutChatRoomItems()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the final ChatRoomItem in panel order gets SetIsLast(True). Example: with 3 items,
    ''' indexes 0 and 1 get False and index 2 gets True. An empty panel sets nothing.
    ''' </summary>
    Private Sub RefreshChatRoomItemIsLast()
        Try
            Dim chatRoomItems As List(Of ChatRoomItem) = flpChatRooms.Controls.OfType(Of ChatRoomItem)().ToList()
            For i As Integer = 0 To chatRoomItems.Count - 1
                chatRoomItems(i).SetIsLast(i = chatRoomItems.Count - 1)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a custom-group popup. If a group is selected, the popup opens that group for editing;
    ''' otherwise it starts blank. The result of frmMain.IsMaxUsers() picks between the two popup
    ''' classes, which receive the same arguments and handlers.
    ''' </summary>
    Private Sub AddCustomGroup()
        Dim grpId As Long
        Try
            If Not _selectedGroupItem Is Nothing Then
                grpId = _selectedGroupItem.GroupData.CustomGroupID
            End If

            Dim withNew = frmMain.IsMaxUsers()
            If withNew Then

                Dim popupNew As New frmCustomGroupsNew(True, False, "", "", 0, False, True, False, "")
                AddHandler popupNew.GroupSaved, AddressOf OnCustomGroupSaved
                AddHandler popupNew.FormClosed, AddressOf OnCustomGroupPopupClosed

                popupNew.StartPosition = FormStartPosition.CenterScreen
                popupNew.Show()

                ' EditCusGroup is called after Show and only for a positive ID. With no selected
                ' item, grpId stays 0 and the popup opens empty.
                If grpId > 0 Then
                    popupNew.EditCusGroup(grpId)
                End If

                ' While this popup is stored here, AddChatRoomclick brings it forward instead of
                ' creating a new editor. OnCustomGroupPopupClosed clears the slot.
                frmUsers.FrmCusgroup = popupNew
            Else
                Dim popup As New frmCustomGroups(True, False, "", "", 0, False, True, False, "")
                AddHandler popup.GroupSaved, AddressOf OnCustomGroupSaved
                AddHandler popup.FormClosed, AddressOf OnCustomGroupPopupClosed

                popup.StartPosition = FormStartPosition.CenterScreen
                popup.Show()

                If grpId > 0 Then
                    popup.EditCusGroup(grpId)
                End If
                frmUsers.FrmCusgroup = popup
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches both handlers from whichever popup class closed, so the closed form keeps no link
    ''' to this settings form. It then empties frmUsers.FrmCusgroup so the next request creates a
    ''' new popup.
    ''' </summary>
    Private Sub OnCustomGroupPopupClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Dim frm As frmCustomGroups = TryCast(sender, frmCustomGroups)
        Dim frmNew As frmCustomGroupsNew = TryCast(sender, frmCustomGroupsNew)
        If Not frm Is Nothing Then
            RemoveHandler frm.GroupSaved, AddressOf OnCustomGroupSaved
            RemoveHandler frm.FormClosed, AddressOf OnCustomGroupPopupClosed
        ElseIf Not frmNew Is Nothing Then
            RemoveHandler frmNew.GroupSaved, AddressOf OnCustomGroupSaved
            RemoveHandler frmNew.FormClosed, AddressOf OnCustomGroupPopupClosed
        End If

        frmUsers.FrmCusgroup = Nothing
    End Sub

#End Region


#Region " Textbox leave focous validations "

    ''' <summary>
    ''' Validates only when the display panel is showing and the user has edited the text. A blank
    ''' field passes, and so does a box whose Tag is "V". An invalid address shows a message and
    ''' puts the focus back in the box.
    ''' </summary>
    Private Sub txtEmail_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        If pnldisplayoptions.Visible Then
            If txtEmail.TBox.Modified Then
                If Not IsValidEmailFormat(txtEmail.TBox.Text) AndAlso Not txtEmail.TBox.Text.Trim.Equals("") AndAlso Not txtEmail.Tag = "V" Then
                    MessageBox.Show(ChangeLanguageForText("Please enter a valid email id"), PRODUCT_NAME)
                    txtEmail.TBox.Focus()
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' The email, phone and title handlers mark pnldisplayoptions as changed, but only when the
    ''' form is not in its "L" state. Each handler calls CheckSettingsRTL with False once its box is
    ''' emptied.
    ''' </summary>
    Private Sub txtemail_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Tag = "L" Then Exit Sub
            pnldisplayoptions.Tag = "1"

            If txtEmail.TBox.Text.Equals("") Then
                CheckSettingsRTL(txtEmail, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The status, reply, preset-message and escape handlers do not mark any panel as changed. They
    ''' only make the CheckSettingsRTL call when their box is emptied.
    ''' </summary>
    Private Sub txtStatus_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtStatus.TBox.Text.Equals("") Then
                CheckSettingsRTL(txtStatus, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtReplyMsg_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtReplyMsg.TBox.Text.Equals("") Then
                CheckSettingsRTL(txtReplyMsg, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtPremsg1_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtPremsg1.TBox.Text.Equals("") Then
                CheckSettingsRTL(txtPremsg1, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtescape_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtEscape.TBox.Text.Equals("") Then
                CheckSettingsRTL(txtEscape, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtphone_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Tag = "L" Then Exit Sub
            pnldisplayoptions.Tag = "1"

            If txtPhone.TBox.Text.Equals("") Then
                CheckSettingsRTL(txtPhone, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtTitle_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Tag = "L" Then Exit Sub
            pnldisplayoptions.Tag = "1"

            If String.IsNullOrEmpty(txtTitle.TBox.Text) Then
                CheckSettingsRTL(txtTitle, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region " Image Testing "


    ''' <summary>
    ''' Opens a file picker for JPEG or PNG images and, on OK, hands a resized copy to the shared
    ''' frmPhoto dialog for cropping. Cancelling leaves pctPhoto and its Tag unchanged.
    ''' </summary>
    Private Sub lblChangePhoto_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblChangePhoto.Click
        Try
            With ofdPhoto
                .FileName = String.Empty
                .Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png"
                .Title = "Select Photo"
                .RestoreDirectory = True

                Dim photoDialogResult As Windows.Forms.DialogResult = .ShowDialog
                ' The Tag keeps an earlier "1" or "2" until a crop is confirmed, when OnSetImage
                ' sets it to "1".
                Select Case photoDialogResult
                    Case Windows.Forms.DialogResult.OK
                        Dim defaultwidth As Integer = 413
                        Dim defaultheight As Integer = 423

                        Dim selectedbmp As System.Drawing.Image

                        Dim selectedimg As System.Drawing.Image
                        selectedimg = ImageFromFile(.FileName, True, False)

                        ' frmPhoto.ResizeImage fits the picture into a 413 by 423 box. The picture
                        ' box takes the same size and is then centred in pnlPhoto.
                        selectedbmp = frmPhoto.ResizeImage(.FileName, selectedimg, New Size(defaultwidth, defaultheight), True, True)
                        frmPhoto.picSelectPhoto.Width = defaultwidth
                        frmPhoto.picSelectPhoto.Height = defaultheight

                        frmPhoto.picSelectPhoto.Image = selectedbmp
                        ' The divisions give Doubles that become Integers by rounding to even.
                        ' Example: a 500-wide panel gives (500 - 413) / 2 = 43.5, which becomes
                        ' 44.
                        frmPhoto.picSelectPhoto.Location = New Point((frmPhoto.pnlPhoto.Width - frmPhoto.picSelectPhoto.Width) / 2, _
                                                                     (frmPhoto.pnlPhoto.Height - frmPhoto.picSelectPhoto.Height) / 2)

                        frmPhoto.lblSelector.Tag = ""
                        ' For pictures under 200 pixels tall, the selector becomes a square 10
                        ' pixels smaller than the height, placed at (76, 5), and is tagged "A".
                        ' Example: a height of 150 gives a 140 by 140 selector.
                        If selectedbmp.Height < 200 Then
                            frmPhoto.lblSelector.Size = New Size(selectedbmp.Height - 10, selectedbmp.Height - 10)
                            frmPhoto.lblSelector.Location = New Point(76, 5)
                            frmPhoto.lblSelector.Tag = "A"
                        End If

                        ' Both handlers are attached before the modal ShowDialog.
                        ' OnRemovePhotoHandler detaches them on close, so repeated clicks do not
                        ' pile handlers onto the shared frmPhoto.
                        AddHandler frmPhoto.SetImage, AddressOf OnSetImage

                        AddHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
                        frmPhoto.ShowDialog()
                        frmPhoto.BringToFront()

                End Select
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the crop is confirmed. It sets pctPhoto.Tag to "1" so PublishUserProfile takes the
    ''' upload branch, and it writes the picture to the exact path that branch reads.
    ''' </summary>
    Private Sub OnSetImage(ByVal bmap As Bitmap)
        Try
            pnldisplayoptions.Tag = "1"
            pctPhoto.Tag = "1"
            pctPhoto.Image = bmap
            _photoKey = "UserPhoto.jpg"
            Dim tempphotopath As String = Path.Combine(PROFILE_PATH, _photoKey)
            ' The old temporary file is deleted first, so Save writes a new file at the same path.
            DeleteFile(tempphotopath)
            pctPhoto.Image.Save(tempphotopath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub OnRemovePhotoHandler(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Try
            RemoveHandler frmPhoto.SetImage, AddressOf OnSetImage
            RemoveHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Marks a removal only. Nothing is deleted here, and the server photo and database entry are
    ''' cleared when PublishUserProfile runs with Tag "2".
    ''' </summary>
    Private Sub lblClearPhoto_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblClearPhoto.Click
        If Tag = "L" Then Exit Sub
        pnldisplayoptions.Tag = "1"
        pctPhoto.Tag = "2"

        Dim usr As LUser
        usr = CType(UserServices.GetCurrentUser(), LUser)
        ' The in-memory user's key is cleared before GetUserPhoto is called. The picture it
        ' returns is what the removal branch later passes to frmUsers.
        usr.PhotoKey = String.Empty
        pctPhoto.Image = GetUserPhoto(usr.UserId, usr.UserStatus, True, True, True, False, 5, False, "", "")
        _photoKey = String.Empty
    End Sub


#End Region

#End Region


End Class
