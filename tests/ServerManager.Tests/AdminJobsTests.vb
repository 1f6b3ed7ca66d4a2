Imports System.IO
Imports System.Windows.Forms
Imports OM.OMLSDB.DAL
Imports OM.OMLSDB.DTO
Imports ServerManager
Imports Xunit

''' <summary>Groups, users, chat rooms and API keys as Main's New menus make them: the dialog filled in, OK pressed, the entry in the server database (gLS).</summary>
Public Class AdminJobsTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "smjobs-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _salesID As Long

    Public Sub New()
        TestDisplay.Ensure()
        gLS = New LSRepository("D", Path.Combine(_dir, "OMLS.db3"))
        PHOTO_PATH = Path.Combine(_dir, "Photos")
        COMPANY_ID = gLS.AddCompany(New Company With {.CompanyName = "Acme"})
        _salesID = gLS.AddGroup(New Group With {.CompanyID = COMPANY_ID, .GroupName = "Sales"})
        ' The chat server's web API, told of each change, is not there.
        ConfigOpt.SetOption("WebAPIPort", "1")
    End Sub

    ''' <summary>Shows the dialog as ShowDialog would and presses its OK button.</summary>
    Private Shared Sub PressOK(frm As Form, ok As Button)
        frm.Show()
        ok.PerformClick()
        Assert.Equal(DialogResult.OK, frm.DialogResult)
    End Sub

    ''' <summary>Runs a label's click handler, as a click on the label does.</summary>
    Private Shared Sub ClickLabel(frm As Form, handler As String)
        frm.GetType().GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {Nothing, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub ANewGroupIsSavedWithItsRestriction()
        Dim frm As New frmGroup With {.Tag = 0}
        frm.LoadData()
        frm.txtGroupName.Text = "Support, EU"
        frm.optGrandGroup.Checked = True
        frm.lstUsers.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = "Sales").Checked = True
        PressOK(frm, frm.btnOK)

        Dim g = gLS.GetGroup(CLng(frm.Tag))
        Assert.Equal("Support  EU", g.GroupName)
        Assert.Equal("GG", g.FilterType)
        Assert.Equal({_salesID}, g.RestrictionGroups.Select(Function(r) r.RestrictionGroupID).ToArray())
    End Sub

    <Fact>
    Public Sub ANewUserSignsInWithTheTypedPassword()
        Dim frm As New frmUser With {.Tag = 0}
        frm.LoadData()
        frm.txtDisplayName.Text = "Ann Lee"
        frm.cboGroup.SelectedValue = _salesID
        frm.txtLoginname.Text = "ann"
        frm.txtPassword.Text = "annpw"
        frm.txtCPassword.Text = "annpw"
        PressOK(frm, frm.btnOK)

        Dim u = gLS.GetUserByLoginName("ann")
        Assert.Equal(gLS.SaltMd5AddSecret("annpw"), u.Password)
        Assert.Equal("Sales", gLS.GetUser(u.UserID).GroupName)
        Assert.Equal("U", u.Role)
    End Sub

    <Fact>
    Public Sub ANewChatRoomHoldsTheAddedMember()
        Dim bobID = gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "Bob", .LoginName = "bob", .GroupId = _salesID, .Role = "U", .Active = True})
        gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "Cy", .LoginName = "cy", .GroupId = _salesID, .Role = "U", .Active = True})
        Dim frm As New frmChatRoom With {.Tag = 0}
        frm.Show()
        frm.txtCusGroup.Text = "Team"
        frm.dgvGUsers.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = "Bob").Selected = True
        ClickLabel(frm, "lblAdd_Click")
        PressOK(frm, frm.btnOk)

        Dim room = gLS.GetChatRoomList(COMPANY_ID).Single()
        Assert.Equal("Team", room.RoomName)
        Assert.Equal({bobID}, gLS.GetChatRoomUser(room.RoomKey).Select(Function(m) m.UserID.Value).ToArray())
    End Sub

    <Fact>
    Public Sub ANewChatRoomShowsItsOwnerInTheList()
        gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "Ann", .LoginName = "ann", .GroupId = _salesID, .Role = "U", .Active = True})
        Dim m As New Main()
        m.ChatRoomToolStripMenuItem.PerformClick()
        ' the New dialog as a user fills it: a name, Ann added and made admin, OK
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim frm = Application.OpenForms.OfType(Of frmChatRoom)().FirstOrDefault()
                               If frm Is Nothing Then Return
                               t.Stop()
                               frm.txtCusGroup.Text = "Team"
                               frm.dgvGUsers.Rows(0).Selected = True
                               ClickLabel(frm, "lblAdd_Click")
                               frm.dgvGroupusers.Rows(0).Selected = True
                               ClickLabel(frm, "mnuAdmin_Click")
                               frm.btnOk.PerformClick()
                           End Sub
        t.Start()
        m.mnuChaRoomNew.PerformClick()

        Assert.Equal({"Team", "Ann", "1"}, m.lstView.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(i) i.Text).ToArray())
    End Sub

    <Fact>
    Public Sub AnEditedChatRoomKeepsItsMembersUserKeys()
        Dim bobID = gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "Bob", .LoginName = "bob", .GroupId = _salesID, .Role = "U", .Active = True})
        Dim room = gLS.AddChatRoom(New ChatRoom With {.CompanyID = COMPANY_ID, .RoomKey = "r1@conference.x", .RoomName = "Team", .UpdatedDate = Now})
        gLS.AddChatRoomUser(room.ChatRoomID, bobID & "|" & bobID & "@ |M;")

        ' Chat Rooms ▸ Edit (the member key as the room form writes it): renamed, OK
        Dim frm As New frmChatRoom With {.Tag = room.ChatRoomID}
        frm.Show()
        frm.txtCusGroup.Text = "Team 2"
        PressOK(frm, frm.btnOk)

        Assert.Equal(bobID & "@ ", gLS.GetChatRoomUser("r1@conference.x").Single().UserKey)
    End Sub

    <Fact>
    Public Sub AChatRoomThatFailsToSaveDoesNotCloseWithOK()
        Dim bobID = gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "Bob", .LoginName = "bob", .GroupId = _salesID, .Role = "U", .Active = True})
        Dim room = gLS.AddChatRoom(New ChatRoom With {.CompanyID = COMPANY_ID, .RoomKey = "r1@conference.x", .RoomName = "Team", .UpdatedDate = Now})
        gLS.AddChatRoomUser(room.ChatRoomID, bobID & "|" & bobID & "@ |M;")
        Dim frm As New frmChatRoom With {.Tag = room.ChatRoomID}
        frm.Show()
        ' the room is deleted elsewhere while its Edit dialog is open; OK, and the error's message box closed
        gLS.DeleteChatRoomByRoomId(room.ChatRoomID, COMPANY_ID)
        Dim shown = Application.OpenForms.Cast(Of Form)().ToArray()
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().Except(shown).ToArray()
                                   f.Close()
                               Next
                           End Sub
        t.Start()
        frm.btnOk.PerformClick()
        t.Stop()
        Dim result = frm.DialogResult
        frm.Close()

        Assert.NotEqual(DialogResult.OK, result)
    End Sub

    <Fact>
    Public Sub ARightClickOnTheMemberListsHeaderIsNoError()
        Dim frm As New frmChatRoom With {.Tag = 0}
        frm.Show()
        ' the right button pressed on the member list's column header (row -1)
        Dim ex = Record.Exception(Sub() GetType(frmChatRoom).GetMethod("dgvGroupusers_CellMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {frm.dgvGroupusers, New DataGridViewCellMouseEventArgs(0, -1, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))}))
        frm.Close()

        Assert.Null(ex)
    End Sub

    <Fact>
    Public Sub ANewAPIKeyIsSavedWithItsPermissions()
        Dim frm As New frmAPI With {.Tag = 0}
        frm.Show()
        frm.txtName.Text = "Billing"
        ClickLabel(frm, "btnGenerateKey_Click")
        frm.chkCreateUser.Checked = True
        frm.chkGetUser.Checked = True
        PressOK(frm, frm.btnOk)

        Dim api = gLS.GetAPIList(COMPANY_ID).Single()
        Assert.Equal("Billing", api.Name)
        Assert.Equal(frm.txtAPIkey.Text, api.Apikey)
        Assert.Equal(32, api.Apikey.Length)
        Assert.Equal("UC,UG,", api.Permissions)
    End Sub

    <Fact>
    Public Sub AGroupWhoseNameHoldsABraceIsListedInTheGroupDialog()
        gLS.AddGroup(New Group With {.CompanyID = COMPANY_ID, .GroupName = "Ops {EU}"})
        Dim frm As New frmGroup With {.Tag = 0}
        frm.LoadData()

        Assert.Contains("Ops {EU}", frm.lstUsers.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
    End Sub

    ''' <summary>Grabs the photo form's resize handle at (5, 5), moves it to (at, at) and lets go, as the mouse does.</summary>
    Private Shared Sub DragResizeHandle(frm As Form, at As Integer)
        Dim handle = frm.Controls.Find("lblResize", True)(0)
        For Each [step] In {("lblResize_MouseDown", 5), ("lblResize_MouseMove", at), ("lblResize_MouseUp", at)}
            frm.GetType().GetMethod([step].Item1, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {handle, New MouseEventArgs(MouseButtons.Left, 1, [step].Item2, [step].Item2, 0)})
        Next
    End Sub

    <Fact>
    Public Sub TheUsersPhotoSelectorFollowsItsResizeHandleAndStaysSquare()
        Directory.CreateDirectory(_dir)
        Dim photo = Path.Combine(_dir, "ann.png")
        Using bmp As New Drawing.Bitmap(400, 400)
            bmp.Save(photo, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' the New User dialog's photo: shown 305 x 305, the selector 120 x 120 at (76, 69)
        Dim frm As New frmPhoto With {.File_Name = photo}
        frm.Show()
        Dim selector = frm.Controls.Find("lblSelector", True)(0)

        DragResizeHandle(frm, 15)
        Assert.Equal(New Drawing.Size(130, 130), selector.Size)
        ' dragged past the picture's bottom right corner, it stops at the picture's edges
        DragResizeHandle(frm, 205)
        Assert.Equal(New Drawing.Size(229, 229), selector.Size)
        frm.Close()
    End Sub

    <Fact>
    Public Sub ANameSearchedFromTheLastPageOfUsersIsListed()
        For i = 1 To 12
            gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "User " & i.ToString("00"), .LoginName = "u" & i, .GroupId = _salesID, .Role = "U", .Active = True})
        Next
        gLS.AddUser(New User With {.CompanyID = COMPANY_ID, .DisplayName = "Ann", .LoginName = "ann", .GroupId = _salesID, .Role = "U", .Active = True})
        Dim m As New Main()
        m.UsersToolStripMenuItem.PerformClick()
        m.cboUserRows.Text = "10"
        ' the last page's arrow, then "Ann" typed in the name box and Enter
        ClickLabel(m, "picLast_Click")
        Assert.Equal("Page 2 of 2", m.lblUsersPage.Text)
        m.txtUserDisplayName.Text = "Ann"
        GetType(Main).GetMethod("txtUserDisplayName_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m, {m.txtUserDisplayName, New KeyEventArgs(Keys.Enter)})

        Assert.Equal({"Ann"}, m.lstView.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        gLS.Close()
        gLS = Nothing
        Try
            Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

End Class
