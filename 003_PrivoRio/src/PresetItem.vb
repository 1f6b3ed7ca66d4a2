''' <summary>
''' One preset message on the settings page: the message, its shortcut key and whether it is sent
''' at once, with edit and delete links. The last item draws no separator under it.
''' </summary>
Public Class PresetItem
    Inherits UserControl

    Private ReadOnly _lblMsg As Label
    Private ReadOnly _lblKey As Label
    Private ReadOnly _lnkEdit As LinkLabel
    Private ReadOnly _lnkDelete As LinkLabel
    Private _isLast As Boolean

    Public Event EditClicked(item As PresetItem)
    Public Event DeleteClicked(item As PresetItem)

    Public Property PresetMsg As String
    Public Property ShortcutKey As String
    Public Property InstantSend As String

    Public Sub New(presetMsg As String, shortcutKey As String, instantSend As String)
        _lblMsg = New Label With {.AutoEllipsis = True, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
        _lblKey = New Label With {.AutoSize = False, .Width = 110, .Dock = DockStyle.Right, .TextAlign = ContentAlignment.MiddleLeft}
        _lnkEdit = New LinkLabel With {.Text = ChangeLanguageForText("Edit"), .AutoSize = False, .Width = 40, .Dock = DockStyle.Right, .TextAlign = ContentAlignment.MiddleCenter}
        _lnkDelete = New LinkLabel With {.Text = ChangeLanguageForText("Delete"), .AutoSize = False, .Width = 50, .Dock = DockStyle.Right, .TextAlign = ContentAlignment.MiddleCenter}
        Controls.Add(_lblMsg)
        Controls.Add(_lblKey)
        Controls.Add(_lnkEdit)
        Controls.Add(_lnkDelete)
        Height = 30
        AddHandler _lnkEdit.LinkClicked, Sub() RaiseEvent EditClicked(Me)
        AddHandler _lnkDelete.LinkClicked, Sub() RaiseEvent DeleteClicked(Me)
        UpdateData(presetMsg, shortcutKey, instantSend)
    End Sub

    Public Sub UpdateData(presetMsg As String, shortcutKey As String, instantSend As String)
        Me.PresetMsg = presetMsg
        Me.ShortcutKey = shortcutKey
        Me.InstantSend = instantSend
        _lblMsg.Text = presetMsg
        _lblKey.Text = shortcutKey & If(String.IsNullOrEmpty(instantSend), "", " (" & instantSend & ")")
    End Sub

    Public Sub SetIsLast(isLast As Boolean)
        _isLast = isLast
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Not _isLast Then e.Graphics.DrawLine(Pens.Gainsboro, 0, Height - 1, Width, Height - 1)
    End Sub

End Class
