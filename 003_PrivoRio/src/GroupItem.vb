' Renders one custom group as a 40 px row with a dotted drag handle, a group icon, the group name
' over a member count, and edit and delete icons shown only while the pointer is over the row. The
' constructor stores the CustomGroup and count, builds and positions the child controls, then
' fills the labels; UpdateMemberCount and Highlight later change the text or background. Resize
' re-runs only the horizontal layout. Paint draws a bottom separator unless SetIsLast marked the
' row as last or the row lies outside the parent's visible height. Icon clicks are raised as
' EditClicked and DeleteClicked carrying the row, whose GroupData gives the bound group.
Imports System.Drawing.Drawing2D
Imports OM.OMDB.DTO

Public Class GroupItem
    Inherits Panel

    Public Event EditClicked(sender As GroupItem)
    Public Event DeleteClicked(sender As GroupItem)

    Private _groupData As CustomGroup
    Private _memberCount As Integer
    Private _isSelected As Boolean = False
    Private _isLast As Boolean = False
    ''' <summary>
    ''' Created with the row and exposed read-only through picDragHandle, so outside code can reach
    ''' the handle control itself. It has no image and gets its dots from PicDragHandle_Paint.
    ''' </summary>
    Private _picDragHandle As PictureBox = New PictureBox()

    Public ReadOnly Property GroupData As CustomGroup
        Get
            Return _groupData
        End Get
    End Property

    ''' <summary>
    ''' Mirrors the last Highlight call and is false until one is made.
    ''' </summary>
    Public ReadOnly Property Selected As Boolean
        Get
            Return _isSelected
        End Get
    End Property

    Public ReadOnly Property picDragHandle As PictureBox
        Get
            Return _picDragHandle
        End Get
    End Property

    ' Color palette
    Private ReadOnly _defaultColor As Color = Color.White
    Private ReadOnly _hoverColor As Color = Color.FromArgb(245, 247, 252)
    Private ReadOnly _selectedColor As Color = Color.FromArgb(220, 230, 248)

    ' Controls
    Dim iconBox As New Label()
    Dim textPanel As New Panel()
    Dim lblName As New Label()
    Dim lblCount As New Label()

    Dim lblEdit As New PictureBox()
    Dim lblDelete As New PictureBox()

    ' Layout constants
    Const ITEM_HEIGHT As Integer = 40
    Const ICON_SIZE As Integer = 20
    Const ACTION_SIZE As Integer = 12
    Const ACTION_GAP As Integer = 4
    Const RIGHT_PAD As Integer = 4
    Const DRAG_W As Integer = 18

    ''' <summary>
    ''' cg must not be Nothing, because BindData reads its CustomGroupName right away.
    ''' </summary>
    Public Sub New(cg As CustomGroup, memberCount As Integer)
        ' Enable double buffering for the control itself
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        UpdateStyles()

        _groupData = cg
        _memberCount = memberCount

        SetupControls()
        BindData()
    End Sub

    Public Sub SetIsLast(isLast As Boolean)
        _isLast = isLast
        Invalidate()
    End Sub

    Public Sub Highlight(isSelected As Boolean)
        _isSelected = isSelected
        BackColor = If(isSelected, _selectedColor, _defaultColor)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Rewrites only the count label, for example 3 gives "3 Members"; the name label is left as it
    ''' is.
    ''' </summary>
    Public Sub UpdateMemberCount(count As Integer)
        _memberCount = count
        lblCount.Text = _memberCount & " Members"
    End Sub

    Private Sub SetupControls()
        ' Item styling
        Height = ITEM_HEIGHT
        BackColor = _defaultColor
        Cursor = Cursors.Hand
        DoubleBuffered = True
        Margin = New Padding(0) ' Remove outer margin

        ' Drag handle
        _picDragHandle.Width = DRAG_W
        ' The handle spans the full row height, so the dots painted around the middle of
        ' ITEM_HEIGHT sit in the middle of the row.
        _picDragHandle.Height = ITEM_HEIGHT
        _picDragHandle.Left = 2
        _picDragHandle.Top = 0
        _picDragHandle.BackColor = Color.Transparent
        _picDragHandle.Cursor = Cursors.SizeAll
        AddHandler _picDragHandle.Paint, AddressOf PicDragHandle_Paint

        ' Icon
        iconBox.Width = ICON_SIZE
        iconBox.Height = ICON_SIZE
        ' Horizontal chain: the handle at 2 with width 18, then a 2 px gap, puts the icon at 22
        ' and the text at 22 + 20 + 6 = 48.
        iconBox.Left = _picDragHandle.Left + DRAG_W + 2
        ' 10 = (40 - 20) \ 2 centers the icon; nothing recomputes it on resize, so it stays at 10
        ' whatever the height becomes.
        iconBox.Top = 10
        iconBox.BackColor = Color.Transparent
        iconBox.Text = ""
        iconBox.Image = My.Resources.group

        textPanel.Left = iconBox.Left + ICON_SIZE + 6
        textPanel.Top = 0
        textPanel.Height = ITEM_HEIGHT
        textPanel.BackColor = Color.Transparent

        lblName.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        lblName.ForeColor = Color.FromArgb(30, 30, 40)
        lblName.AutoSize = False
        lblName.Height = 18
        lblName.Top = 4
        lblName.Left = 0

        lblCount.Font = New Font("Segoe UI", 7.5F, FontStyle.Regular)
        lblCount.ForeColor = Color.FromArgb(140, 145, 160)
        lblCount.AutoSize = False
        lblCount.Height = 14
        lblCount.Top = lblName.Top + lblName.Height + 1
        lblCount.Left = 0

        textPanel.Controls.Add(lblName)
        textPanel.Controls.Add(lblCount)

        ' Action icons
        lblEdit.Width = ACTION_SIZE
        lblEdit.Height = ACTION_SIZE
        lblEdit.BackColor = Color.Transparent
        lblEdit.SizeMode = PictureBoxSizeMode.Zoom
        lblEdit.Cursor = Cursors.Hand
        lblEdit.Visible = False
        lblEdit.Image = My.Resources.edit

        lblDelete.Width = ACTION_SIZE
        lblDelete.Height = ACTION_SIZE
        lblDelete.BackColor = Color.Transparent
        lblDelete.SizeMode = PictureBoxSizeMode.Zoom
        lblDelete.Cursor = Cursors.Hand
        lblDelete.Visible = False
        lblDelete.Image = My.Resources.delete

        Controls.Add(_picDragHandle)
        Controls.Add(iconBox)
        Controls.Add(textPanel)
        Controls.Add(lblEdit)
        Controls.Add(lblDelete)

        AddHandler Paint, AddressOf GroupItem_Paint
        AddHandler Resize, AddressOf GroupItem_Resize
        AddHandler lblEdit.Click, AddressOf lblEdit_Click
        AddHandler lblDelete.Click, AddressOf lblDelete_Click

        ' The drag handle gets the same hover handlers as the other children, so pointing at it
        ' keeps the row's hover look and action icons.
        For Each ctrl As Control In {Me, iconBox, textPanel, lblName, lblCount, _picDragHandle}
            AddHandler ctrl.MouseEnter, AddressOf OnChildMouseEnter
            AddHandler ctrl.MouseLeave, AddressOf OnChildMouseLeave
        Next
        AddHandler lblEdit.MouseEnter, AddressOf OnChildMouseEnter
        AddHandler lblDelete.MouseEnter, AddressOf OnChildMouseEnter
        AddHandler lblEdit.MouseLeave, AddressOf OnChildMouseLeave
        AddHandler lblDelete.MouseLeave, AddressOf OnChildMouseLeave

        PositionActionIcons()
    End Sub

    Private Sub PositionActionIcons()
        ' 14 = (40 - 12) \ 2 centers the 12 px icons in a 40 px row and does not follow a changed
        ' Height. For Width 250: delete at 250 - 4 - 12 = 234, edit at 234 - 4 - 12 = 218, and
        ' text width 218 - 48 - 4 = 166, floored at 10 on a narrow row.
        Dim top As Integer = 14

        lblDelete.Left = Me.Width - RIGHT_PAD - ACTION_SIZE
        lblDelete.Top = top

        lblEdit.Left = lblDelete.Left - ACTION_GAP - ACTION_SIZE
        lblEdit.Top = top

        Dim textPanelLeft As Integer = iconBox.Left + ICON_SIZE + 6
        Dim availableWidth As Integer = (lblEdit.Left - textPanelLeft - 4)

        textPanel.Left = textPanelLeft
        textPanel.Width = Math.Max(10, availableWidth)

        lblName.Width = textPanel.Width
        lblCount.Width = textPanel.Width
    End Sub

    Private Sub PicDragHandle_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim dotColor As Color = Color.FromArgb(180, 190, 210)
        Dim r As Integer = 1
        Dim [step] As Integer = 4
        ' Three rows of dots 4 px apart, centered on the row: start = ((40 - 8) \ 2) - 1 = 15,
        ' which puts dots at y 15, 19 and 23 in two columns at x 5 and 9, each 2 px across.
        Dim start As Integer = ((GroupItem.ITEM_HEIGHT - 2 * [step]) \ 2) - r
        Using dotBrush As New SolidBrush(dotColor)
            For i = 0 To 2
                e.Graphics.FillEllipse(dotBrush, 5, start + i * [step], r * 2, r * 2)
                e.Graphics.FillEllipse(dotBrush, 9, start + i * [step], r * 2, r * 2)
            Next
        End Using
    End Sub

    Private Sub GroupItem_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' Draw bottom separator line
        If Not _isLast Then
            ' The separator is drawn only when the parent is a ScrollableControl and the item's
            ' bottom row, Top + Height - 1, is within 0 up to ClientSize.Height, since Top is
            ' already relative to the visible area.
            Dim outerScroll As ScrollableControl = TryCast(Parent, ScrollableControl)
            If outerScroll IsNot Nothing Then
                ' Example: with Top -10 the bottom row is 29 and the line is drawn; with Top -45
                ' it is -6 and skipped, as is any row whose bottom is at or past the parent's
                ' client height.
                Dim itemBottom As Integer = Me.Top + Me.Height - 1
                If itemBottom >= 0 AndAlso
                       itemBottom < outerScroll.ClientSize.Height Then
                    Using pen As New Pen(Color.FromArgb(230, 230, 235), 1)
                        e.Graphics.DrawLine(pen, 2, Me.Height - 1, Me.Width - 2, Me.Height - 1)
                    End Using
                End If
            End If
        End If
    End Sub

    Private Sub GroupItem_Resize(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the horizontal layout is refreshed; vertical positions keep the values set in
        ' SetupControls.
        PositionActionIcons()
    End Sub

    Private Sub OnChildMouseEnter(sender As Object, e As EventArgs)
        If Not _isSelected Then BackColor = _hoverColor
        ' Both icons appear for every group, with no role check.
        lblEdit.Visible = True
        lblDelete.Visible = True
    End Sub

    Private Sub OnChildMouseLeave(sender As Object, e As EventArgs)
        ' MouseLeave also fires when the pointer moves between the row and its children, so the
        ' hover look is cleared only once the screen cursor, converted to client coordinates, is
        ' outside the row.
        Dim p As Point = PointToClient(Cursor.Position)
        If Not ClientRectangle.Contains(p) Then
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

    ''' <summary>
    ''' lblName is set nowhere else, so the name shown is the CustomGroupName held at construction.
    ''' </summary>
    Private Sub BindData()
        lblName.Text = _groupData.CustomGroupName
        lblCount.Text = _memberCount & " Members"
    End Sub


End Class
