' A popup that lets the user pick members, departments or custom groups to invite into, or drop
' from, the group chat named by the key given to the constructor. Clicking one of three mode
' labels sets one mode flag, clears the others and calls LoadItems. LoadItems rebuilds the people
' list from the cached user list or the custom-group tables, then calls TtextChanged, which
' filters that list by the search box into a one-column grid of TextAndImageCell rows. Each row
' carries the key, user id, status and an "S" mark for entries already in the chat. A row click
' goes through AddSelectedUser, which toggles the mark and invites or removes the entry; losing
' focus, deactivating, Escape or the close label all hide and dispose the form.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports OM
Imports OM.Common.Modcommon
Imports System.Windows.Forms.Control
Imports OM.Host.Mod
Imports OM.Host
Imports OM.Common
Imports OM.UI
Imports OM.AudioCall
Imports OM.User
Imports System.Web
Imports OM.RD
Imports System.Text.RegularExpressions

Public Class SearchUsers
    Const IMG_SIZE As Integer = 26
    ''' <summary>
    ''' Grid column created in the Load handler. TtextChanged does nothing until this column has
    ''' been inserted.
    ''' </summary>
    Public Dc As TextAndImageColumn
    ''' <summary>
    ''' Source list that TtextChanged filters. LoadItems rebuilds it for the current mode; before
    ''' the first LoadItems it holds only the placeholder added in Load.
    ''' </summary>
    Dim people As New List(Of Person)
    Private _currentUser As UserInfo
    ''' <summary>
    ''' Mode flags. When all three are false, the code treats the form as being in members mode.
    ''' _users is set only by the members label and also turns on the status icons in
    ''' RenderCellText.
    ''' </summary>
    Dim _users As Boolean = False
    Dim _cgroups As Boolean = False
    Dim _groups As Boolean = False
    Dim _selectedPos As Point
    ''' <summary>
    ''' Key of the group chat that invites and removals are sent to, used to look up the chat form
    ''' and its extends argument.
    ''' </summary>
    Dim _chattkey As String
    ''' <summary>
    ''' Picks which department count LoadItems shows: UsersCount when True, UsersListCount when
    ''' False.
    ''' </summary>
    Dim _addofflineuseringc As Boolean = False
    ''' <summary>
    ''' User list fetched once in Load and reused each time LoadItems runs in members or departments
    ''' mode.
    ''' </summary>
    Dim users As List(Of UserInfo)
    ''' <summary>
    ''' Shared across rows so that filling the grid does not create a Font per row; the style font
    ''' only sets the cell style, because RenderCellText draws with its own font.
    ''' </summary>
    Private Shared ReadOnly RowFont As New Font("Segoe UI", 11, FontStyle.Regular)
    ''' <summary>
    ''' Entry in the picker: Name is the text shown in the grid and Key is what gets stored in the
    ''' cell Tag.
    ''' </summary>
    Public Class Person
        Implements IComparable(Of Person)

        Public Property Name As String
        Public Property Key As String

        Public Sub New(ByVal name As String, ByVal id As String)
            Me.Name = name
            Me.Key = id
        End Sub


        ''' <summary>
        ''' Orders plain keys first, then keys containing "sep", then keys containing "conference".
        ''' Within the plain group and the "conference" group, entries compare by Name. Two "sep"
        ''' keys compare equal. For example, keys "u1", "sep2" and "conference3" sort in that order
        ''' whatever their names are.
        ''' </summary>
        Public Function CompareTo(other As Person) As Integer Implements IComparable(Of Person).CompareTo
            If other.Key.Contains("conference") AndAlso Key.Contains("sep") Then
                Return -1
            ElseIf other.Key.Contains("sep") AndAlso Key.Contains("conference") Then
                Return 1
            ElseIf other.Key.Contains("sep") AndAlso Key.Contains("sep") Then
                Return 0
            ElseIf other.Key.Contains("sep") AndAlso Not Key.Contains("conference") Then
                Return -1
            ElseIf Not other.Key.Contains("conference") AndAlso Key.Contains("sep") Then
                Return 1
            ElseIf other.Key.Contains("conference") AndAlso Key.Contains("conference") Then
                Return Name.CompareTo(other.Name)
            ElseIf other.Key.Contains("conference") AndAlso Not Key.Contains("conference") Then
                Return -1
            ElseIf Not other.Key.Contains("conference") AndAlso Key.Contains("conference") Then
                Return 1
            Else
                Return Name.CompareTo(other.Name)
            End If
        End Function
    End Class
    ''' <summary>
    ''' chatkey selects the target group chat. addofflineusergc selects which count LoadItems shows
    ''' for departments.
    ''' </summary>
    Sub New(Optional ByVal chatkey As String = "", Optional ByVal addofflineusergc As Boolean = True)
        ' This call is required by the designer.
        InitializeComponent()

        Me.DoubleBuffered = True
        ' Double buffering is turned on for child controls as well, so the hand-painted grid and
        ' labels do not flicker while the list is rebuilt.
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        _chattkey = chatkey
        _addofflineuseringc = addofflineusergc
    End Sub
    ''' <summary>
    ''' Single exit path shared by Escape, the close label, LostFocus and Deactivate. Any failure is
    ''' only logged.
    ''' </summary>
    Public Sub CloseSearchUsers()
        Try
            Me.Hide()
            Me.Dispose()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub pnlSearch_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlsearch.Paint
        Using p As New Pen(Color.LightBlue, 1)
            OM.Common.GraphicsHelper.DrawRoundedRectangle(e.Graphics, p, pnlsearch.ClientRectangle, 2)
        End Using
    End Sub
#Region " Textbox controlevents "
    ''' <summary>
    ''' Rebuilds the grid from people for the current mode and search text. With load True the text
    ''' is ignored and every entry is listed. An entry appears only if it is not already in the chat
    ''' (gindex &lt;= 0), or if the chat is reported empty. In that case, entries already present
    ''' get the "S" mark.
    ''' </summary>
    Private Sub TtextChanged(ByVal txtb As FlatTextBox, Optional load As Boolean = False)
        Try

            Dim usercount As Integer = 0
            Dim gindex As Integer
            ' No column exists before the Load handler runs, so adding rows here would fail.
            If dgvusers.ColumnCount = 0 Then
                Exit Sub
            End If

            Dim query As String = Trim(CStr(txtb.TBox.Text))
            If load Then
                query = String.Empty
            End If
            Dim gc = ICHAT_TABS.GetGroupChatForm(_chattkey)
            Dim extarg = ICHAT_TABS.GetExtendsArg(gc, _chattkey)
            ' When the box text equals the watermark phrase for the current mode, compared without
            ' regard to case, the grid is left untouched.
            If Not _groups AndAlso Not _cgroups Then
                If query.ToLower.Equals("search members") Then
                    Exit Sub
                End If
            ElseIf _cgroups Then

                If query.ToLower.Equals("search groups") Then

                    Exit Sub

                End If
            Else
                If query.ToLower.Equals("search departments") Then

                    Exit Sub

                End If
            End If
            ' With AllowUserToAddRows off, the grid is empty after the clear, so usercount starts
            ' at 0 and matches the index of each row added below.
            dgvusers.AllowUserToAddRows = False
            dgvusers.Rows.Clear()
            usercount = dgvusers.RowCount
            If query = "" Then


                For Each p In people
                    ' Skips the placeholder entry added in Load, which has key "A".
                    If p.Key.Equals("A") Then

                    Else
                        If _groups Then
                            gindex = ExtendsGroupChat.FindGroupRow(gc, extarg, p.Key)
                        ElseIf _cgroups Then
                            gindex = ExtendsGroupChat.FindChatGroupRow(gc, extarg, p.Key)
                        Else
                            gindex = ICHAT_TABS.FindGroupUserIndex(gc, extarg, p.Name)
                        End If
                        ' Members are matched by display name; departments and custom groups are
                        ' matched by key.
                        If gindex <= 0 OrElse ICHAT_TABS.CheckChatIsEmpty(gc, extarg) Then
                            Dim user = UserCollection.GetUser(UserID(CStr(p.Key)))

                            Dim row2() As String = {CStr(p.Name)}
                            dgvusers.Rows.Add(row2)
                            Dim fontValue As Font = RowFont
                            dgvusers.Rows(usercount).Height = 30
                            dgvusers(0, usercount).ReadOnly = True
                            dgvusers(0, usercount).Style.ForeColor = Color.FromArgb(64, 108, 191)
                            dgvusers(0, usercount).Style.Font = fontValue
                            CType(dgvusers(0, usercount), TextAndImageCell).Tag = CStr(p.Key)
                            If user IsNot Nothing Then
                                CType(dgvusers(0, usercount), TextAndImageCell).status = user.UserStatus
                            End If
                            CType(dgvusers(0, usercount), TextAndImageCell).ckey = ""

                            CType(dgvusers(0, usercount), TextAndImageCell).UserId = UserID(CStr(p.Key))
                            ' A positive index means the entry is already in the chat, so the row
                            ' starts with the tick mark.
                            If gindex > 0 Then
                                CType(dgvusers(0, usercount), TextAndImageCell).ckey = "S"
                            End If
                            ' Members get a round photo from their user id and status. Departments
                            ' and custom groups all share one group icon.
                            If Not _groups AndAlso Not _cgroups Then
                                CType(dgvusers(0, usercount), TextAndImageCell).Image = Common.Modcommon.CropToCircle(GetUserPhoto(user.UserId, user.UserStatus, True, False, True, True, 5, False, "", ""), 21)
                            Else

                                CType(dgvusers(0, usercount), TextAndImageCell).Image = My.Resources.c_gc
                            End If

                            usercount = usercount + 1
                        End If
                    End If
                Next

            Else
                ' Only the text after the last semicolon is searched, so "ann; bo" searches for
                ' "bo". With no semicolon, LastIndexOf returns -1 and the whole query is used.
                Dim lastcomma As Integer = query.LastIndexOf(";")
                Dim finalstring = Trim(query.Substring(lastcomma + 1))
                If finalstring.Trim = "" Then
                    Exit Sub
                End If
                ' The leading space makes the Contains test match only at the start of a word. For
                ' "bo", "Bob Lee" matches through StartsWith and "Ann Bolt" matches through " BO",
                ' but "Abbott" does not match.
                Dim fltrstr As String = " " + UCase(finalstring)
                ' The filtered result is capped at 50 entries; the empty-query branch above has no
                ' cap.
                Dim cntpeople As IEnumerable(Of Person) = (From c In people.Where(Function(x) x.Name.StartsWith(finalstring, StringComparison.OrdinalIgnoreCase) OrElse UCase(x.Name).Contains(fltrstr)) Take 50).ToList
                For Each person In cntpeople
                    If _groups Then
                        gindex = ExtendsGroupChat.FindGroupRow(gc, extarg, person.Key)
                    ElseIf _cgroups Then
                        gindex = ExtendsGroupChat.FindChatGroupRow(gc, ICHAT_TABS.GetExtendsArg(gc, _chattkey), person.Key)
                    Else
                        gindex = ICHAT_TABS.FindGroupUserIndex(gc, extarg, person.Name)
                    End If
                    If gindex <= 0 OrElse ICHAT_TABS.CheckChatIsEmpty(gc, extarg) Then
                        Dim user = UserCollection.GetUser(UserID(CStr(person.Key)))

                        Dim row2() As String = {CStr(person.Name)}
                        dgvusers.Rows.Add(row2)
                        Dim fontValue As Font = RowFont
                        dgvusers.Rows(usercount).Height = 30
                        dgvusers(0, usercount).ReadOnly = True
                        dgvusers(0, usercount).Style.ForeColor = Color.FromArgb(64, 108, 191)
                        dgvusers(0, usercount).Style.Font = fontValue

                        CType(dgvusers(0, usercount), TextAndImageCell).UserId = UserID(CStr(person.Key))
                        CType(dgvusers(0, usercount), TextAndImageCell).Tag = CStr(person.Key)
                        CType(dgvusers(0, usercount), TextAndImageCell).ckey = ""
                        If gindex > 0 Then
                            CType(dgvusers(0, usercount), TextAndImageCell).ckey = "S"
                        End If
                        If user Is Nothing = False Then
                            CType(dgvusers(0, usercount), TextAndImageCell).status = user.UserStatus
                        End If
                        If Not _groups AndAlso Not _cgroups Then
                            CType(dgvusers(0, usercount), TextAndImageCell).Image = Common.Modcommon.CropToCircle(GetUserPhoto(user.UserId, user.UserStatus, True, False, True, True, 5, False, "", ""), 21)
                        Else

                            CType(dgvusers(0, usercount), TextAndImageCell).Image = My.Resources.c_gc
                        End If

                        usercount = usercount + 1
                    End If
                Next
            End If
            ' TBox.Focus() moves focus back to the box and returns whether that worked. Only then
            ' is the first row selected and the grid raised above the other controls.
            If dgvusers.RowCount > 0 AndAlso txtb.TBox.Focus Then
                dgvusers(0, 0).Selected = True
                dgvusers.BringToFront()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub dgvusers_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvusers.CellPainting
        ' Paints every part of the cell except its content foreground, then draws the text and
        ' icons by hand. Handled stops the default painting from drawing over them.
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or _
                      DataGridViewPaintParts.Border Or _
                      DataGridViewPaintParts.ContentBackground Or _
                      DataGridViewPaintParts.ErrorIcon Or _
                      DataGridViewPaintParts.Focus Or _
                      DataGridViewPaintParts.SelectionBackground)
        RenderCellText(e, dgvusers)
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Draws the cell image at the left, then the name 30 px in, shifted another 10 px in members
    ''' mode. A tick near the right edge shows when ckey is "S". Selected rows get white text and
    ''' the white tick; other rows get grey text and the normal tick.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try


            Dim strp As String = e.FormattedValue.ToString
            Dim stringlength As Integer = strp.Length
            'Write name
            Dim userName = e.FormattedValue.ToString
            Dim [namePos] = New Point(e.CellBounds.X + 30, e.CellBounds.Y + 2)
            Using userFont As New Font("Segoe UI", 10, FontStyle.Regular)
            Dim format = TextFormatFlags.EndEllipsis
            Dim size = TextRenderer.MeasureText(CStr(dgv(0, e.RowIndex).Value), userFont)
            Dim imgc = CType(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell)
            ' Cells whose Tag contains "conference" get a smaller 18 px image, moved down 8 px;
            ' all others get a 24 px image 2 px from the top.
            If imgc.Tag.contains("conference") Then
                e.Graphics.DrawImage(imgc.Image, e.CellBounds.X + 2, e.CellBounds.Y + 8, 18, 18)
            Else
                e.Graphics.DrawImage(imgc.Image, e.CellBounds.X + 2, e.CellBounds.Y + 2, 24, 24)
            End If
            Dim rowsel As Boolean = dgv(0, e.RowIndex).Selected
            ' Status icons are drawn only in members mode. The x offset depends on the status: 22
            ' px for online, 30 px for offline and 60 px for mobile or any other status.
            If _users Then
                namePos.X += 10

                If imgc.status = UserStatus.ONLINE Then
                    e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + 22, e.CellBounds.Y + 10)

                ElseIf imgc.status = UserStatus.OFFLINE Then

                    e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + 30, e.CellBounds.Y + 10)

                ElseIf imgc.status = UserStatus.MOBILE Then
                    e.Graphics.DrawImageUnscaled(GetMobileStatusImage, e.CellBounds.X + 60, e.CellBounds.Y + 10)

                Else
                    e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + 60, e.CellBounds.Y + 10)

                End If

            End If
            If rowsel Then

                If imgc.ckey.ToLower.Equals("s") Then
                    e.Graphics.DrawImage(My.Resources.tick_white, e.CellBounds.X + e.CellBounds.Width - 20, e.CellBounds.Y + 10, 8, 8)
                End If
                TextRenderer.DrawText(e.Graphics, dgv(0, e.RowIndex).Value.ToString, userFont, namePos, Color.White, format)
            Else
                e.Graphics.MeasureString(dgv(0, e.RowIndex).Value.ToString, userFont)
                If CType(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell).ckey.ToLower.Equals("s") Then
                    e.Graphics.DrawImage(My.Resources.tick, e.CellBounds.X + e.CellBounds.Width - 20, e.CellBounds.Y + 10, 8, 8)
                End If
                TextRenderer.DrawText(e.Graphics, dgv(0, e.RowIndex).Value.ToString, userFont, namePos, Color.FromArgb(148, 148, 147), format)
            End If
            End Using

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Escape closes the popup. Up and Down move the selection one row and keep focus on the grid.
    ''' SuppressKeyPress stops the grid from also handling the key itself.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles dgvusers.KeyDown
        Try


            Select Case e.KeyCode
                Case Keys.Escape
                    e.SuppressKeyPress = True
                    CloseSearchUsers()
                Case Keys.Up
                    If dgvusers.Rows.Count <= 2 Then
                        Exit Sub

                    End If
                    ' The selection moves only while a row exists above the current one.
                    If dgvusers.CurrentRow.Index - 1 > -1 Then
                        CType(dgvusers(0, dgvusers.CurrentCell.RowIndex - 1), TextAndImageCell).Selected = True
                        'find index and focus datagridview. once focus datagridview not bubblepanel
                        dgvusers.Focus()

                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    ' The selection moves only while a row exists below the current one.
                    If dgvusers.CurrentCell.RowIndex + 1 < dgvusers.RowCount Then
                        CType(dgvusers(0, dgvusers.CurrentCell.RowIndex + 1), TextAndImageCell).Selected = True
                        'find index and focus datagridview. once focus datagridview not bubblepanel
                        dgvusers.Focus()

                    End If
                    e.SuppressKeyPress = True
                Case Else

            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Puts the caret at the end of the search text before focusing, so further typing appends to
    ''' the query.
    ''' </summary>
    Private Sub FocusDisplaynameTextBox()
        txtSearchUsers.TBox.SelectionStart = txtSearchUsers.TBox.Text.Length
        txtSearchUsers.TBox.SelectionLength = 0
        txtSearchUsers.TBox.Focus()
    End Sub
    Private Sub pnlcenter_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlcenter.Paint
        Using p As New Pen(Color.LightBlue, 1)
            OM.Common.GraphicsHelper.DrawRoundedRectangle(e.Graphics, p, pnlcenter.ClientRectangle, 2)
        End Using
    End Sub
    ''' <summary>
    ''' Wired by hand in Load. It lets Up and Down typed in the search box move the grid selection.
    ''' SuppressKeyPress keeps the caret in the text box from moving.
    ''' </summary>
    Private Sub txtsearchUsers_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)

        Try
            Select Case e.KeyCode
                Case Keys.Up

                    If dgvusers.Rows.Count <= 2 Then
                        Exit Sub

                    End If
                    If dgvusers.CurrentRow.Index - 1 > -1 Then
                        CType(dgvusers(0, dgvusers.CurrentCell.RowIndex - 1), TextAndImageCell).Selected = True
                        'find index and focus datagridview. once focus datagridview not bubblepanel
                        dgvusers.Focus()

                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvusers.CurrentCell.RowIndex + 1 < dgvusers.RowCount Then
                        CType(dgvusers(0, dgvusers.CurrentCell.RowIndex + 1), TextAndImageCell).Selected = True
                        'find index and focus datagridview. once focus datagridview not bubblepanel
                        dgvusers.Focus()

                    End If
                    e.SuppressKeyPress = True
                Case Else

            End Select
        Catch ex As Exception
            Func.LogData(ex)

        End Try

    End Sub
    ''' <summary>
    ''' The label texts are cleared because Paintclick draws their captions itself. The box handlers
    ''' are added here and removed in FormClosed.
    ''' </summary>
    Private Sub SearchUsers_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        lblgroups.Text = String.Empty
        lblChatGroups.Text = String.Empty
        lbluserss.Text = String.Empty
        AddHandler txtSearchUsers.TBox.TextChanged, AddressOf txtSearchUsers_TextChanged

        AddHandler txtSearchUsers.TBox.KeyDown, AddressOf txtsearchUsers_KeyDown
        ' Placeholder entry. TtextChanged skips it, and LoadItems clears it on first use.
        people.Add(New Person(" ", "A"))
        users = UserServices.GetUserList
        _currentUser = UserServices.GetCurrentUser
        Dc = New TextAndImageColumn
        Dc.Image = My.Resources.user_online_new
        Dc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        Dc.ReadOnly = True
        ' The fill mode lets the single column take the full grid width, so the right-edge tick in
        ' RenderCellText lines up with the grid.
        Dc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        dgvusers.SuspendLayout()
        dgvusers.Columns.Insert(0, Dc)
        dgvusers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        ' The grid sits directly under the search box and overlaps it by 1 px, so the two borders
        ' meet.
        dgvusers.Location = New Point(txtSearchUsers.Location.X, txtSearchUsers.Location.Y + txtSearchUsers.Height - 1)
        dgvusers.ResumeLayout()
        _currentUser = UserServices.GetCurrentUser
    End Sub
    ''' <summary>
    ''' Rebuilds people for the current mode, switches from the options panel to the grid, sets the
    ''' watermark and header, and then lists every entry.
    ''' </summary>
    Private Sub LoadItems()
        Try
            lblback.Image = My.Resources.left_arrow11

            dgvusers.Rows.Clear()
            people.Clear()
            Dim gc As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(_chattkey) Then
                gc = ICHAT_TABS.GetGroupChatForm(_chattkey)

            End If
            If Not _groups AndAlso Not _cgroups Then
                Dim info As UserInfo
                For Each info In users
                    ' Members are added only if they have a name and a key, are not the signed-in
                    ' client, and are not hidden by Actions.CheckHideUser.
                    If info Is Nothing = False AndAlso Not String.IsNullOrEmpty(info.Name) AndAlso Not String.IsNullOrEmpty(info.Key) AndAlso ExClient.Client().UserId <> info.UserId Then
                        If Not Actions.CheckHideUser(info.UserId, info.Groupname) = True Then


                            people.Add(New Person(info.Name, info.Key))
                        End If

                    End If
                Next
            Else
                If _cgroups Then
                    Dim cgs = Modcommon.OMDB.GetCustomGroups
                    Dim cgusers = Modcommon.OMDB.GetCustomGroupUsers


                    For Each cg In cgs
                        Dim uname As String = String.Empty
                        ' A custom group's key is its members joined with "|", each one either a
                        ' server user id or, when set, a group name.
                        Dim custgusers = (From c In cgusers Where c.CustomGroupID = cg.CustomGroupID).ToList
                        For Each cgusr In custgusers
                            If String.IsNullOrEmpty(cgusr.GroupName) Then
                                uname = uname & cgusr.ServerUserID & "|"

                            Else
                                uname = uname & cgusr.GroupName & "|"


                            End If

                        Next
                        ' The trailing "|" yields one extra empty piece when split, hence the
                        ' minus one. For example, "12|Sales|" splits into three parts and is shown
                        ' as "Team (2)".
                        people.Add(New Person(cg.CustomGroupName & " (" & CStr(uname.Split(New Char() {"|"c}).Count - 1) & ")", uname))
                        uname = String.Empty
                    Next
                Else
                    Dim usercout As Person
                    Dim gusercout As Integer = 0
                    ' One entry per department, keyed by department name and built from the users
                    ' that belong to it. Users with no department, the signed-in client and hidden
                    ' departments are skipped.
                    For Each gru In users
                        If gru Is Nothing = False AndAlso Not String.IsNullOrEmpty(gru.Groupname) AndAlso Not String.IsNullOrEmpty(gru.Key) AndAlso ExClient.Client().UserId <> gru.UserId Then

                            If Actions.CheckHideUser(-1, gru.Groupname) = False Then
                                ' The shown count comes from UsersCount or UsersListCount
                                ' depending on the picker's offline-user option; a count of zero omits
                                ' the "(n)" suffix.
                                If _addofflineuseringc Then
                                    gusercout = OM.User.GroupCollection.GetGroup(gru.Groupname).UsersCount
                                Else
                                    gusercout = OM.User.GroupCollection.GetGroup(gru.Groupname).UsersListCount

                                End If
                                If gusercout = 0 Then
                                    usercout = New Person(gru.Groupname, gru.Groupname)
                                Else
                                    usercout = New Person(gru.Groupname & " (" & gusercout & ")", gru.Groupname)

                                End If
                                ' Many users share a department, so only the first user seen adds
                                ' it.
                                If Not people.Any(Function(x) CStr(x.Key) = gru.Groupname) Then

                                    people.Add(usercout)

                                End If

                            End If
                        End If
                    Next
                End If
            End If
            HideOptions()
            If _groups Then

                txtSearchUsers.WaterMarkText = "Search Departments"
                lblusers.Text = ChangeLanguageForText("Departments")
            ElseIf _cgroups Then
                txtSearchUsers.WaterMarkText = "Search Groups"
                lblusers.Text = ChangeLanguageForText("Groups")
            Else


                txtSearchUsers.WaterMarkText = "Search Members"
                lblusers.Text = ChangeLanguageForText("Users")
            End If
            ' Clearing the box may raise TextChanged. The explicit call with load True makes sure
            ' the full list is shown even when the box was already empty.
            txtSearchUsers.TBox.Text = String.Empty
            TtextChanged(txtSearchUsers, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub txtSearchUsers_TextChanged(sender As Object, e As System.EventArgs)
        TtextChanged(txtSearchUsers)
    End Sub
    ''' <summary>
    ''' Removes the two handlers added in Load.
    ''' </summary>
    Private Sub SearchUsers_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Try


            RemoveHandler txtSearchUsers.TBox.TextChanged, AddressOf txtSearchUsers_TextChanged

            RemoveHandler txtSearchUsers.TBox.KeyDown, AddressOf txtsearchUsers_KeyDown

        Catch ex As Exception
            Func.LogData(ex)

        End Try

    End Sub
    Private Sub SearchUsers_LostFocus(sender As Object, e As System.EventArgs) Handles MyBase.LostFocus
        CloseSearchUsers()

    End Sub
    Private Sub SearchUsers_Deactivate(sender As Object, e As System.EventArgs) Handles MyBase.Deactivate
        CloseSearchUsers()

    End Sub
    Private Sub lblclose_Click(sender As Object, e As System.EventArgs) Handles lblclose.Click
        CloseSearchUsers()

    End Sub
    ''' <summary>
    ''' A click on any cell toggles that row's entry in the chat.
    ''' </summary>
    Private Sub dgvusers_CellMouseClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvusers.CellMouseClick
        Try

            AddSelectedUser(e.RowIndex)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Draws a light grey separator 5 px above the bottom of the top panel, inset 9 px from each
    ''' side.
    ''' </summary>
    Private Sub pnltop_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnltop.Paint

        Using p As New Pen(Color.LightGray, 1)

        e.Graphics.DrawLine(p, 9, pnltop.Height - 5, pnltop.Width - 9, pnltop.Height - 5)
        End Using
    End Sub
    ' Not wired: the first click of a double click raises CellMouseClick, which already toggles
    ' the row; a second toggle would act on the row that moved up into its place.
    Private Sub dgvusers_CellMouseDoubleClick(sender As Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
        Try

            AddSelectedUser(e.RowIndex)
        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Toggles the row's "S" mark, then acts on the new state. When marked, it invites the user by
    ''' JKey, the custom group by Tag, or the department by Tag. The row is then removed from the
    ''' grid unless the chat is reported empty. When unmarked, it removes the entry from the chat
    ''' instead.
    ''' </summary>
    Private Sub AddSelectedUser(ByVal rowindex As Integer)
        Try

            If CType(dgvusers(0, rowindex), TextAndImageCell).ckey = "S" Then
                CType(dgvusers(0, rowindex), TextAndImageCell).ckey = String.Empty
            Else
                CType(dgvusers(0, rowindex), TextAndImageCell).ckey = "S"
            End If
            ' Repaints the grid so the tick in RenderCellText follows the new mark.
            dgvusers.Invalidate()
            Dim gc As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(_chattkey) Then
                gc = ICHAT_TABS.GetGroupChatForm(_chattkey)

            End If
            Dim extarg = ICHAT_TABS.GetExtendsArg(gc, _chattkey)
            If CType(dgvusers(0, rowindex), TextAndImageCell).ckey.ToLower.Equals("s") Then

                If Not _groups AndAlso Not _cgroups Then
                    ExtendsGroupChat.InviteUser(gc, extarg, UserCollection.GetUser(CType(dgvusers(0, rowindex), TextAndImageCell).UserId).JKey, False)

                    If ICHAT_TABS.CheckChatIsEmpty(gc, extarg) = False Then


                        dgvusers.Rows.RemoveAt(rowindex)

                    End If
                Else
                    If _cgroups Then
                        ExtendsGroupChat.InviteCustomGroupName(gc, extarg, CType(dgvusers(0, rowindex), TextAndImageCell).Tag)
                        If ICHAT_TABS.CheckChatIsEmpty(gc, extarg) = False Then
                            dgvusers.Rows.RemoveAt(rowindex)
                        End If
                    Else


                        ExtendsGroupChat.InviteGroup(gc, extarg, CType(dgvusers(0, rowindex), TextAndImageCell).Tag)
                        If ICHAT_TABS.CheckChatIsEmpty(gc, extarg) = False Then


                            dgvusers.Rows.RemoveAt(rowindex)

                        End If
                    End If
                End If
            Else

                If Not _groups AndAlso Not _cgroups Then
                    ' Removal in members mode goes ahead only when the row's name is found in the
                    ' chat.
                    If ICHAT_TABS.FindGroupUserIndex(gc, extarg, dgvusers(0, rowindex).Value) > 0 Then

                        ICHAT_TABS.RemoveUser(gc, extarg, -1)
                    End If

                Else
                    If _cgroups Then
                        ExtendsGroupChat.RemoveCustomGroup(gc, extarg, CType(dgvusers(0, rowindex), TextAndImageCell).Tag)
                    Else
                        ExtendsGroupChat.RemoveGroup(gc, extarg, CType(dgvusers(0, rowindex), TextAndImageCell).Tag)

                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns to the options panel and hides the grid and its header. HideOptions reverses this.
    ''' </summary>
    Private Sub lblback_Click(sender As Object, e As System.EventArgs) Handles lblback.Click
        pnlcenter1.Visible = True
        dgvusers.Visible = False
        pnltop2.Visible = False
        lblback.Image = Nothing
        lblusers.Text = ChangeLanguageForText("Options")

    End Sub
    Private Sub HideOptions()
        dgvusers.Visible = True
        pnlcenter1.Visible = False
        pnltop2.Visible = True
        lblback.Visible = True
    End Sub
    ''' <summary>
    ''' Each mode label sets its own flag and clears the other two before LoadItems. That way,
    ''' exactly one mode is active when the list is rebuilt and the labels are repainted.
    ''' </summary>
    Private Sub lbluserss_Click(sender As System.Object, e As System.EventArgs) Handles lbluserss.Click
        _cgroups = False
        _groups = False
        _users = True
        lbluserss.Refresh()
        LoadItems()

    End Sub
    Private Sub lblChatGroups_Click(sender As Object, e As EventArgs) Handles lblChatGroups.Click
        _cgroups = True
        _groups = False
        _users = False
        LoadItems()

    End Sub
    Private Sub lblgroups_Click(sender As System.Object, e As System.EventArgs) Handles lblgroups.Click
        _groups = True
        _cgroups = False
        _users = False
        LoadItems()

    End Sub
    ''' <summary>
    ''' Draws a label caption at (6, 3) in black. When clickk is True, the caption sits on a light
    ''' blue fill that marks the active mode; both gradient colours are the same, so the fill is
    ''' solid.
    ''' </summary>
    Private Sub Paintclick(ByVal lbl As System.Windows.Forms.Label, ByVal ee As System.Drawing.Graphics, ByVal clickk As Boolean, ByVal name As String)
        Try

            Dim pointt As New RectangleF(6, 3, lbl.Width, lbl.Height)
            Dim myBrush As New SolidBrush(Color.Black)
            Dim sf As New System.Drawing.StringFormat
            sf.Alignment = StringAlignment.Near
            If clickk Then

                Using p As New Pen(ColorTranslator.FromHtml("#319AFF")), _
                                gb As Brush = New Drawing2D.LinearGradientBrush(lbluserss.ClientRectangle, ColorTranslator.FromHtml("#BDDFFF"), ColorTranslator.FromHtml("#BDDFFF"), Drawing2D.LinearGradientMode.Vertical)
                    p.DashStyle = Drawing2D.DashStyle.Solid
                    ee.FillRectangle(gb, New Rectangle(1, 1, lbl.Width, lbl.Height))
                    ee.DrawString(name, lbl.Font, myBrush, pointt, sf)

                End Using
                Return
            End If
            ee.DrawString(name, lbl.Font, myBrush, pointt, sf)

        Catch ex As Exception

            Func.LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' The highlight follows _users, so the members label is drawn as active only after it has been
    ''' clicked.
    ''' </summary>
    Private Sub lbluserss_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles lbluserss.Paint
        Paintclick(lbluserss, e.Graphics, _users, ChangeLanguageForText("Users"))
    End Sub
    Private Sub lblgroups_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles lblgroups.Paint
        Paintclick(lblgroups, e.Graphics, _groups, ChangeLanguageForText("Departments"))

    End Sub
    Private Sub lblchatgroups_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles lblChatGroups.Paint
        Paintclick(lblChatGroups, e.Graphics, _cgroups, ChangeLanguageForText("Groups"))
    End Sub
#End Region
End Class
