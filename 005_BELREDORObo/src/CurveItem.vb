''' <summary>
'''     A rounded chip for a file attached to the next message: its icon, its name and a
'''     remove mark that raises RemoveItem with the item's key.
''' </summary>
Public Class CurveItem
    Inherits Panel

    Public Event RemoveItem(key As String)

    Private ReadOnly _lblName As New Label()
    Private ReadOnly _lblRemove As New Label()
    Private ReadOnly _picIcon As New PictureBox()

    Public ReadOnly Property ItemKey As String
    Public ReadOnly Property ItemName As String

    Public Sub New(key As String, name As String, imgPath As String)
        ItemKey = key
        ItemName = name
        Height = 28
        Padding = New Padding(4)
        _lblRemove.Text = "×"
        _lblRemove.Dock = DockStyle.Right
        _lblRemove.Width = 20
        _lblRemove.Cursor = Cursors.Hand
        _lblRemove.TextAlign = ContentAlignment.MiddleCenter
        _lblName.Text = IO.Path.GetFileName(name)
        _lblName.Dock = DockStyle.Fill
        _lblName.AutoEllipsis = True
        _lblName.TextAlign = ContentAlignment.MiddleLeft
        _picIcon.Dock = DockStyle.Left
        _picIcon.Width = 20
        _picIcon.SizeMode = PictureBoxSizeMode.Zoom
        Try
            If Not String.IsNullOrEmpty(imgPath) AndAlso IO.File.Exists(imgPath) Then _picIcon.Image = Image.FromFile(imgPath)
        Catch ex As Exception
            LogData(ex)
        End Try
        Controls.Add(_lblName)
        Controls.Add(_picIcon)
        Controls.Add(_lblRemove)
        Width = Math.Min(260, TextRenderer.MeasureText(_lblName.Text, Font).Width + 56)
        AddHandler _lblRemove.Click, Sub() RaiseEvent RemoveItem(ItemKey)
    End Sub

End Class
