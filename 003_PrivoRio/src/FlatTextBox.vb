''' <summary>
''' A flat text box: the TextBox (TBox) sits in a panel (TPanel) whose padding centres it, with a
''' watermark while empty and an optional clear (x) button.
''' </summary>
Public Class FlatTextBox
    Inherits UserControl

    Public ReadOnly Property TPanel As Panel
    Public ReadOnly Property TBox As TextBox
    Private ReadOnly _lblWaterMark As Label
    Private ReadOnly _lblClose As Label
    Private _showCloseIcon As Boolean

    Public Sub New()
        TPanel = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(6, 4, 6, 4)}
        TBox = New TextBox With {.BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill}
        _lblWaterMark = New Label With {.Dock = DockStyle.Fill, .ForeColor = Color.Gray, .TextAlign = ContentAlignment.MiddleLeft, .Cursor = Cursors.IBeam}
        _lblClose = New Label With {.Text = "x", .Dock = DockStyle.Right, .Width = 16, .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand, .Visible = False}
        TPanel.Controls.Add(_lblWaterMark)
        TPanel.Controls.Add(TBox)
        TPanel.Controls.Add(_lblClose)
        _lblWaterMark.BringToFront()
        Controls.Add(TPanel)
        AddHandler TBox.TextChanged, Sub()
                                          _lblWaterMark.Visible = TBox.TextLength = 0
                                          _lblClose.Visible = _showCloseIcon AndAlso TBox.TextLength > 0
                                      End Sub
        AddHandler _lblWaterMark.Click, Sub() TBox.Focus()
        AddHandler _lblClose.Click, Sub() TBox.Clear()
    End Sub

    Public Property WaterMarkText As String
        Get
            Return _lblWaterMark.Text
        End Get
        Set(value As String)
            _lblWaterMark.Text = value
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return TBox.ReadOnly
        End Get
        Set(value As Boolean)
            TBox.ReadOnly = value
        End Set
    End Property

    Public Property FlatPasswordChar As Char
        Get
            Return TBox.PasswordChar
        End Get
        Set(value As Char)
            TBox.PasswordChar = value
        End Set
    End Property

    Public Property ShowCloseIcon As Boolean
        Get
            Return _showCloseIcon
        End Get
        Set(value As Boolean)
            _showCloseIcon = value
            _lblClose.Visible = value AndAlso TBox.TextLength > 0
        End Set
    End Property

    ''' <summary>Background, text and watermark colours (light or dark theme).</summary>
    Public Sub SetThemeColors(backColor As Color, foreColor As Color, waterMarkColor As Color)
        Me.BackColor = backColor
        TPanel.BackColor = backColor
        TBox.BackColor = backColor
        TBox.ForeColor = foreColor
        _lblWaterMark.BackColor = backColor
        _lblWaterMark.ForeColor = waterMarkColor
        _lblClose.ForeColor = waterMarkColor
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        TBox.Font = Font
        _lblWaterMark.Font = Font
    End Sub

End Class
