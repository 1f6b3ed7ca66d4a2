''' <summary>The About box: product name and version.</summary>
Public Class frmAbout
    Inherits Form

    Public Sub New()
        Text = "About " & My.Application.Info.ProductName
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Controls.Add(New Label() With {.AutoSize = True, .Location = New Point(20, 20),
                     .Text = String.Format("{0}{1}Version {2}", My.Application.Info.ProductName, vbNewLine, ToVersionString(My.Application.Info.Version))})
    End Sub

End Class
