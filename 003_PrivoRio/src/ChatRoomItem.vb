' Renders one chat room as a fixed-height clickable row: a hash icon, the room name over a
' member-count-and-role line, and edit and delete icons that appear only while the pointer is over
' the row. The constructor stores the room data, builds the child controls, then fills the labels;
' UpdateInfo and Highlight later change that state and refresh the labels or the background.
' Resize re-runs vertical centering and the right-aligned icon layout, and Paint draws a bottom
' separator unless SetIsLast marked the row as last. Clicks on the two icons are raised as
' EditClicked and DeleteClicked with the row itself as sender, so a handler can read ChatRoomId,
' RoomName and Role from it.
Imports System.Drawing.Drawing2D

Public Class ChatRoomItem
    Inherits Panel

    ''' <summary>
    ''' Raised only from the edit icon's Click handler, with the row passed as sender.
    ''' </summary>
    Public Event EditClicked(sender As ChatRoomItem)
    Public Event DeleteClicked(sender As ChatRoomItem)

    Private _roomName As String
    Private _chatRoomId As Integer
    Private _role As String
    Private _memberCount As Integer
    ''' <summary>
    ''' _isLast suppresses the separator line in Paint; _isSelected decides which background
    ''' Highlight sets and which one mouse-leave restores.
    ''' </summary>
    Private _isLast As Boolean = False
    Private _isSelected As Boolean = False

    Public ReadOnly Property RoomName As String
        Get
            Return _roomName
        End Get
    End Property

    Public ReadOnly Property ChatRoomId As Integer
        Get
            Return _chatRoomId
        End Get
    End Property

    Public ReadOnly Property Role As String
        Get
            Return _role
        End Get
    End Property

    ' Minimal color palette
    Private ReadOnly _defaultColor As Color = Color.White
    ''' <summary>
    ''' Hover color is applied only when the row is not selected, so the selected color wins while
    ''' both states hold.
    ''' </summary>
    Private ReadOnly _hoverColor As Color = Color.FromArgb(245, 247, 252)
    Private ReadOnly _selectedColor As Color = Color.FromArgb(220, 230, 248)

    ' Controls
    Dim iconBox As New Label()
    Dim textPanel As New Panel()
    Dim lblName As New Label()
    Dim lblInfo As New Label()

    Dim lblEdit As New PictureBox()
    Dim lblDelete As New PictureBox()

    ' Layout constants
    Const ITEM_HEIGHT As Integer = 36
    Const ICON_SIZE As Integer = 20
    Const ACTION_SIZE As Integer = 12
    Const ACTION_GAP As Integer = 8
    Const RIGHT_PAD As Integer = 2
    Const LEFT_PAD As Integer = 10

    ''' <summary>
    ''' role is compared against one-letter codes: "O" and "A" get Owner and Admin text and the edit
    ''' icon, and any other value, including Nothing, shows Member.
    ''' </summary>
    Public Sub New(roomName As String, chatRoomId As Integer, role As String, memberCount As Integer)
        _roomName = roomName
        _chatRoomId = chatRoomId
        _role = role
        _memberCount = memberCount

        ' ResizeRedraw repaints the whole row on every size change, so the separator is redrawn at
        ' the new width; the buffering flags reduce flicker when the background switches on hover.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        UpdateStyles()
        Margin = New Padding(0) ' Remove outer margin

        SetupControls()
        BindData()
    End Sub

    ''' <summary>
    ''' Invalidate makes the separator change show on the next paint instead of waiting for some
    ''' unrelated repaint.
    ''' </summary>
    Public Sub SetIsLast(isLast As Boolean)
        _isLast = isLast
        Invalidate()
    End Sub

    ''' <summary>
    ''' Refreshes the name as well; the overload below leaves the name untouched. Neither touches
    ''' icon visibility, so a role change affects the edit icon only from the next mouse enter.
    ''' </summary>
    Public Sub UpdateInfo(roomName As String, memberCount As Integer, role As String)
        _roomName = roomName
        _memberCount = memberCount
        _role = role

        ' Update UI
        lblName.Text = roomName
        lblInfo.Text = GetInfoText()
    End Sub

    ''' <summary>
    ''' Setting BackColor here also replaces any hover color being shown; when the pointer later
    ''' leaves, the color chosen here is restored.
    ''' </summary>
    Public Sub Highlight(isSelected As Boolean)
        _isSelected = isSelected
        BackColor = If(isSelected, _selectedColor, _defaultColor)
        Invalidate()
    End Sub

    Public Sub UpdateInfo(memberCount As Integer, role As String)
        _memberCount = memberCount
        _role = role
        lblInfo.Text = GetInfoText()
    End Sub

    Private Sub SetupControls()
        ' Item layout
        Height = ITEM_HEIGHT
        BackColor = _defaultColor
        Cursor = Cursors.Hand
        DoubleBuffered = True

        ' Icon
        iconBox.Width = ICON_SIZE
        iconBox.Height = ICON_SIZE
        iconBox.Left = LEFT_PAD
        ' 8 = (36 - 20) \ 2, the same centered value LayoutVertical computes on resize.
        iconBox.Top = 8
        iconBox.BackColor = Color.Transparent
        iconBox.Text = ""
        iconBox.Image = My.Resources.hash_10
        iconBox.ImageAlign = ContentAlignment.MiddleCenter

        ' Text panel
        textPanel.Left = iconBox.Left + ICON_SIZE + 8
        textPanel.Top = 0
        textPanel.Height = ITEM_HEIGHT
        textPanel.Width = 200 ' Temporary width, set in PositionActionIcons
        textPanel.BackColor = Color.Transparent
        textPanel.MinimumSize = New Size(LEFT_PAD, ITEM_HEIGHT)

        lblName.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        lblName.ForeColor = Color.FromArgb(30, 30, 40)
        lblName.AutoSize = False
        lblName.Height = 18
        lblName.Top = 4
        lblName.Left = 0

        lblInfo.Font = New Font("Segoe UI", 7.5F, FontStyle.Regular)
        lblInfo.ForeColor = Color.FromArgb(140, 145, 160)
        lblInfo.AutoSize = False
        lblInfo.Height = 14
        ' Info line sits 1 px below the name: 4 + 18 + 1 = 23.
        lblInfo.Top = lblName.Top + lblName.Height + 1
        lblInfo.Left = 0

        textPanel.Controls.Add(lblName)
        textPanel.Controls.Add(lblInfo)

        ' Action icons
        lblEdit.Width = ACTION_SIZE
        lblEdit.Height = ACTION_SIZE
        lblEdit.BackColor = Color.Transparent
        lblEdit.SizeMode = PictureBoxSizeMode.Zoom
        lblEdit.Cursor = Cursors.Hand
        ' Both action icons start hidden and are made visible only by OnChildMouseEnter.
        lblEdit.Visible = False
        lblEdit.Image = My.Resources.edit

        lblDelete.Width = ACTION_SIZE
        lblDelete.Height = ACTION_SIZE
        lblDelete.BackColor = Color.Transparent
        lblDelete.SizeMode = PictureBoxSizeMode.Zoom
        lblDelete.Cursor = Cursors.Hand
        lblDelete.Visible = False
        lblDelete.Image = My.Resources.delete

        ' Add controls
        Controls.Add(iconBox)
        Controls.Add(textPanel)
        Controls.Add(lblEdit)
        Controls.Add(lblDelete)

        ' Panel settings
        Me.AutoSize = False
        Me.Height = ITEM_HEIGHT

        ' Events
        AddHandler Me.Paint, AddressOf ChatRoomItem_Paint
        AddHandler Me.Resize, AddressOf ChatRoomItem_Resize
        AddHandler lblEdit.Click, AddressOf lblEdit_Click
        AddHandler lblDelete.Click, AddressOf lblDelete_Click

        ' Hover handlers go on every child as well as the panel, because the panel stops getting
        ' mouse messages while the pointer is over a child; without them the hover look would drop
        ' when moving onto the name or icon.
        For Each ctrl As Control In {Me, iconBox, textPanel, lblName, lblInfo}
            AddHandler ctrl.MouseEnter, AddressOf OnChildMouseEnter
            AddHandler ctrl.MouseLeave, AddressOf OnChildMouseLeave
        Next
        AddHandler lblEdit.MouseEnter, AddressOf OnChildMouseEnter
        AddHandler lblDelete.MouseEnter, AddressOf OnChildMouseEnter
        AddHandler lblEdit.MouseLeave, AddressOf OnChildMouseLeave
        AddHandler lblDelete.MouseLeave, AddressOf OnChildMouseLeave

        ' Runs once with the panel's current width; ChatRoomItem_Resize repeats it whenever the
        ' size changes.
        PositionActionIcons()
    End Sub

    ''' <summary>
    ''' Lays out from the right edge leftward. For Width 250: delete at 250 - 2 - 12 = 236, edit at
    ''' 236 - 8 - 12 = 216, and the text panel starts at 38 with width 216 - 38 - 4 = 174. On a
    ''' narrow row this goes negative, so the width is floored at LEFT_PAD (10).
    ''' </summary>
    Private Sub PositionActionIcons()
        ' Position icons on the right side, accounting for right padding
        Dim centerY As Integer = (Me.Height - ACTION_SIZE) \ 2

        lblDelete.Left = Me.Width - RIGHT_PAD - ACTION_SIZE
        lblDelete.Top = centerY

        lblEdit.Left = lblDelete.Left - ACTION_GAP - ACTION_SIZE
        lblEdit.Top = centerY

        ' Adjust text panel width to use all available space
        Dim availableWidth As Integer = lblEdit.Left - (iconBox.Left + ICON_SIZE + 8) - 4 ' 4px spacing
        Dim textPanelLeft As Integer = iconBox.Left + ICON_SIZE + 8
        textPanel.Left = textPanelLeft
        textPanel.Width = Math.Max(LEFT_PAD, availableWidth)

        ' Adjust labels width to use all available space
        lblName.Width = textPanel.Width
        lblInfo.Width = textPanel.Width
    End Sub

    ''' <summary>
    ''' Runs only on resize. With height 36 the text block is 18 + 1 + 14 = 33 tall, so the name
    ''' lands at (36 - 33) \ 2 = 1 and the info at 20; Math.Max keeps the name at 0 or below if the
    ''' row is shorter than 33.
    ''' </summary>
    Private Sub LayoutVertical()
        ' Keep icon centered vertically
        iconBox.Top = (Me.Height - ICON_SIZE) \ 2

        ' Text panel fills the whole height
        textPanel.Top = 0
        textPanel.Height = Me.Height

        Dim totalTextHeight As Integer = lblName.Height + 1 + lblInfo.Height
        Dim yName As Integer = Math.Max(0, (Me.Height - totalTextHeight) \ 2)
        lblName.Top = yName
        lblInfo.Top = lblName.Top + lblName.Height + 1
    End Sub

    Private Sub ChatRoomItem_Paint(sender As Object, e As PaintEventArgs)
        ' Draw bottom separator line
        If Not _isLast Then
            Using pen As New Pen(Color.FromArgb(230, 230, 235), 1)
                ' The line runs along the last pixel row, inset 2 px at each end.
                e.Graphics.DrawLine(pen, 2, Me.Height - 1, Me.Width - 2, Me.Height - 1)
            End Using
        End If
    End Sub

    Private Sub ChatRoomItem_Resize(sender As Object, e As EventArgs)
        ' Both layouts read the current Width and Height, so both rerun on every resize to keep
        ' icons right-aligned and text centered.
        LayoutVertical()
        PositionActionIcons()
    End Sub

    Private Sub OnChildMouseEnter(sender As Object, e As EventArgs)
        If Not _isSelected Then BackColor = _hoverColor
        ' Edit is offered only for roles "O" and "A"; delete is shown for every role.
        Dim canEdit As Boolean = (_role = "O" OrElse _role = "A")
        lblEdit.Visible = canEdit
        lblDelete.Visible = True
    End Sub

    Private Sub OnChildMouseLeave(sender As Object, e As EventArgs)
        ' MouseLeave also fires when the pointer moves from the panel onto a child, so the hover
        ' look is cleared only once the cursor is outside the row's client area; Cursor.Position
        ' is in screen coordinates, hence PointToClient.
        If Not ClientRectangle.Contains(PointToClient(Cursor.Position)) Then
            BackColor = If(_isSelected, _selectedColor, _defaultColor)
            lblEdit.Visible = False
            lblDelete.Visible = False
        End If
    End Sub

    Private Sub lblEdit_Click(sender As Object, e As EventArgs)
        RaiseEvent EditClicked(Me)
    End Sub

    Private Sub lblDelete_Click(sender As Object, e As EventArgs)
        RaiseEvent DeleteClicked(Me)
    End Sub

    Private Sub BindData()
        ' Bind name and info
        lblName.Text = _roomName
        lblInfo.Text = GetInfoText()
    End Sub

    ''' <summary>
    ''' Examples: 1 member with role "A" gives "1 User • Admin"; 0 members with role "M" gives "0
    ''' Users • Member", since only exactly 1 takes the singular.
    ''' </summary>
    Private Function GetInfoText() As String
        ' Show member count and role
        Dim roleText As String = ""
        Select Case _role
            Case "O"
                roleText = "Owner"
            Case "A"
                roleText = "Admin"
            Case Else
                roleText = "Member"
        End Select

        Dim userCountText As String = If(_memberCount = 1, "User", "Users")
        Return $"{_memberCount} {userCountText} • {roleText}"
    End Function

End Class
