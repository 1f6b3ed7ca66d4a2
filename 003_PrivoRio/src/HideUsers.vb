' Lets the user pick either a user or a department and adds it as a row to the matching hide list
' on the settings screen. The constructor flag chooses which panel is shown and sets _Group, which
' Ok reads later to decide which combo box and which list view to use. Load fills the user combo
' with users other than the current one that CheckHideUser does not report, and fills the
' department combo the same way. Both combos share one type-ahead routine through KeyUp handlers
' that are added in Load and removed in FormClosed. Losing focus disposes the form unless _close
' is set.
Imports OM.Plugin
Imports OM.Common
Imports OM.Client
Imports OM.Packet

Public Class HideUsers
    Inherits frmBorder
    ''' <summary>
    ''' While True, HideUsers_Deactivate leaves the form alone. Ok sets it only for as long as a
    ''' message box is open, so the box taking focus does not destroy the dialog.
    ''' </summary>
    Private _close As Boolean = False
    ''' <summary>
    ''' True means department mode. It is set once in the constructor and read by Ok.
    ''' </summary>
    Private _Group As Boolean = False

#Region "Constructor"
    Public Sub New(ByVal HideUser As Boolean)
        InitializeComponent()
        If HideUser Then
            pnlHideuser.Visible = True
            PnlHideGroup.Visible = False
            _Group = False
            lblTitle.Text = ChangeLanguageForText("Hide Users") & " - " & PRODUCT_NAME
        Else
            pnlHideuser.Visible = False
            PnlHideGroup.Visible = True
            lblTitle.Text = ChangeLanguageForText("Hide Departments") & " - " & PRODUCT_NAME
            _Group = True
        End If
        Me.Text = lblTitle.Text
    End Sub
#End Region

#Region "Change the Language for Text"
    Private Sub ChangeLanguage()
        Try
            Label1.Text = ChangeLanguageForText("Specify the Department name:")
            lblOkHideGroup.Text = ChangeLanguageForText("Ok")
            lblCancelHideGroup.Text = ChangeLanguageForText("Cancel")
            lblHideUser.Text = ChangeLanguageForText("Specify the User name:")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "User Defined Type"
    ''' <summary>
    ''' Item type held in both combo boxes. DisplayMember points at its property names, so the user
    ''' combo shows username and the department combo shows groupname. Department entries carry an
    ''' empty username and userid 0.
    ''' </summary>
    Public Class HideUser
        Public Property username As String
        Public Property userid As Integer
        Public Property groupname As String
    End Class
#End Region

#Region "Close Form"

    ''' <summary>
    ''' Losing focus disposes the form, so clicking elsewhere acts like cancel.
    ''' </summary>
    Private Sub HideUsers_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        If _close = False Then
            Dispose(True)
        End If

    End Sub

    ''' <summary>
    ''' Detaches the two handlers attached in HideUsers_Load, so each AddHandler is paired with one
    ''' removal.
    ''' </summary>
    Private Sub HideUsers_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler cboHideGroups.CBox.KeyUp, AddressOf cboHideGroups_KeyUp
        RemoveHandler cboHideUser.CBox.KeyUp, AddressOf cboHideUser_KeyUp
    End Sub

    ''' <summary>
    ''' Escape disposes the form directly and marks the key handled.
    ''' </summary>
    Private Sub HideUsers_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            Dispose(True)
        End If
    End Sub

#End Region

#Region "Auto Complete ComboBox"
    ''' <summary>
    ''' Finds the first item whose text starts with what was typed (FindString ignores case),
    ''' appends the rest of that item's text and selects the appended part, so further typing
    ''' replaces it. For example, typing "jo" against item "John" gives NewText "hn", text "john",
    ''' SelectionStart 2 and SelectionLength 2, which keeps the typed casing.
    ''' </summary>
    Public Sub AutoCompleteCombo_KeyUp(ByVal cbo As FlatDropDown, ByVal e As KeyEventArgs)
        Try
            Dim selectedText As String
            Dim foundIndex As Integer
            Dim foundItem As Object
            Dim NewText As String
            Select Case e.KeyCode
                ' Deletion and arrow keys skip completion; otherwise Backspace would immediately
                ' refill the text it just removed.
                Case Keys.Back, Keys.Left, Keys.Up, Keys.Right, Keys.Down, Keys.Delete
                    Exit Sub
            End Select
            selectedText = cbo.CBox.Text
            ' A result of -1 means no item matches, and the text stays as typed.
            foundIndex = cbo.CBox.FindString(selectedText)
            If foundIndex >= 0 Then
                foundItem = cbo.CBox.Items(foundIndex)
                NewText = cbo.CBox.GetItemText(foundItem).Substring(selectedText.Length)
                cbo.CBox.Text = selectedText & NewText
                cbo.CBox.SelectionStart = selectedText.Length
                cbo.CBox.SelectionLength = NewText.Length
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Form Load"

    Private Sub HideUsers_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            AddHandler cboHideGroups.CBox.KeyUp, AddressOf cboHideGroups_KeyUp
            AddHandler cboHideUser.CBox.KeyUp, AddressOf cboHideUser_KeyUp
            Dim currentUser = OM.User.UserServices.GetCurrentUser()
            cboHideUser.CBox.DisplayMember = "username"
            For Each usr As User In UserCollection.GetUsers
                ' The current user is matched by name and skipped through the empty branch.
                If usr.Name.Equals(currentUser.Name) Then
                ElseIf CheckHideUser(usr.UserId, usr.Groupname) = False Then
                    Dim newUser As New HideUser
                    newUser.username = usr.Name
                    newUser.userid = usr.UserId
                    newUser.groupname = usr.Groupname
                    cboHideUser.CBox.Items.Add(newUser)
                End If
            Next
            cboHideGroups.CBox.DisplayMember = "groupname"
            Dim list = GroupCollection.GetUserGroupsOnly().ToList

            For Each item In list
                ' Departments are checked with user id -1 and are left out when CheckHideUser
                ' returns True.
                If Not CheckHideUser(-1, item.Groupname) = True Then
                    Dim grpname As New HideUser
                    grpname.username = String.Empty
                    grpname.userid = 0
                    grpname.groupname = item.Groupname
                    cboHideGroups.CBox.Items.Add(grpname)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Ok"
    ''' <summary>
    ''' Validates the selection, then appends a row to the settings screen's list view. Text is the
    ''' name, followed by subitems for userid and groupname. If a row with the same text already
    ''' exists, the form closes without adding anything.
    ''' </summary>
    Private Sub Ok()
        Dim selectedUser As HideUser
        Dim existingItem As Object
        Dim Settingsscreen As frmSettings = frmMain.GetSettingsScreen
        Try
            If Me._Group Then
                If cboHideGroups.CBox.SelectedItem Is Nothing Then
                    ' Raised around the message box so the focus change it causes does not dispose
                    ' the form through Deactivate.
                    _close = True
                    MsgBox(ChangeLanguageForText("Please Select Departments"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                    cboHideGroups.Focus()
                    _close = False
                    Exit Sub
                End If
                selectedUser = CType(cboHideGroups.CBox.SelectedItem, HideUser)
                ' The duplicate test compares row text with groupname, and that comparison is
                ' case-sensitive.
                existingItem = FinditemInListview(Settingsscreen.lsvHideGroups, selectedUser.groupname)
                If Not existingItem Is Nothing Then
                    Close()
                    Exit Sub
                Else
                    Dim items As New System.Windows.Forms.ListViewItem
                    items.Text = selectedUser.groupname
                    items.SubItems.Add(selectedUser.userid)
                    items.SubItems.Add(selectedUser.groupname)
                    Settingsscreen.lsvHideGroups.Items.Add(items)
                    ' Set after every addition.
                    Settingsscreen.pnlHideUser.Tag = "1"
                    Settingsscreen.AdjustListViewWidth(Settingsscreen.lsvHideGroups)
                End If
            Else
                If cboHideUser.CBox.SelectedItem Is Nothing Then
                    _close = True
                    MsgBox(ChangeLanguageForText("Please Select User"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                    cboHideUser.Focus()
                    _close = False
                    Exit Sub
                End If
                selectedUser = CType(cboHideUser.CBox.SelectedItem, HideUser)
                ' The duplicate test here uses username, because user rows show the user name as
                ' their text.
                existingItem = FinditemInListview(Settingsscreen.lsvHideuser, selectedUser.username)
                If Not existingItem Is Nothing Then
                    Close()
                    Exit Sub
                Else
                    Dim items As New System.Windows.Forms.ListViewItem
                    items.Text = selectedUser.username
                    items.SubItems.Add(selectedUser.userid)
                    items.SubItems.Add(selectedUser.groupname)
                    Settingsscreen.lsvHideuser.Items.Add(items)
                    Settingsscreen.pnlHideUser.Tag = "1"
                    Settingsscreen.AdjustListViewWidth(Settingsscreen.lsvHideuser)
                End If
            End If
            Me.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Find item in Listview"
    ''' <summary>
    ''' Scans the rows in order and returns the first whose Text is exactly equal to str, using an
    ''' ordinal, case-sensitive comparison. It returns Nothing when there is no match or when the
    ''' scan throws.
    ''' </summary>
    Private Function FinditemInListview(ByVal lsv As System.Windows.Forms.ListView, ByVal str As String) As System.Windows.Forms.ListViewItem
        Try
            For Each item As System.Windows.Forms.ListViewItem In lsv.Items
                If item.Text.Equals(str) Then
                    Return item
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "Button Click Event"

    Private Sub lblOkHideGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOkHideGroup.Click
        Ok()
    End Sub

    Private Sub lblCancelHideGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancelHideGroup.Click
        Me.Close()
    End Sub
#End Region

#Region "CboHideUser KeyUp"
    ''' <summary>
    ''' Routes the key event to the shared completion routine with this handler's own combo box.
    ''' </summary>
    Private Sub cboHideUser_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        AutoCompleteCombo_KeyUp(cboHideUser, e)
    End Sub
#End Region

#Region "CboHideGroups KeyUp"
    ''' <summary>
    ''' Same routing as cboHideUser_KeyUp, applied to the department combo box.
    ''' </summary>
    Private Sub cboHideGroups_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        AutoCompleteCombo_KeyUp(cboHideGroups, e)
    End Sub
#End Region

End Class
