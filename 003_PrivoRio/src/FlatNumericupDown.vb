''' <summary>A flat frame around a borderless NumericUpDown (Nbox), as the settings page draws its inputs.</summary>
Public Class FlatNumericupDown
    Inherits UserControl

    Public ReadOnly Property Nbox As NumericUpDown

    Public Sub New()
        ' Up to Short.MaxValue: the remote-desktop update interval it shows is a Short.
        Nbox = New NumericUpDown With {.BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill, .Maximum = Short.MaxValue}
        Padding = New Padding(4, 3, 2, 3)
        Controls.Add(Nbox)
        Size = New Size(60, 26)
        ' Scales its size with its location, once, as Roundedcombobox does (see there why, under Mono).
        AutoScaleMode = AutoScaleMode.None
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified Or BoundsSpecified.Size)
    End Sub

    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)
        ' the inner box cannot be transparent (UpDownBase refuses it): it keeps its own colour then
        If BackColor.A = 255 Then Nbox.BackColor = BackColor
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ControlPaint.DrawBorder(e.Graphics, ClientRectangle, Color.Silver, ButtonBorderStyle.Solid)
    End Sub

End Class
