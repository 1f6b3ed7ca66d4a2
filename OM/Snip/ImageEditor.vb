Namespace Snip

    ''' <summary>The window that shows a screen clip (Image) before it is sent.</summary>
    Public Class ImageEditor
        Inherits Form

        Private ReadOnly _picture As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}

        Public Sub New()
            Controls.Add(_picture)
            StartPosition = FormStartPosition.CenterScreen
            Size = New Size(640, 480)
        End Sub

        Public Property Image As Image
            Get
                Return _picture.Image
            End Get
            Set(value As Image)
                _picture.Image = value
            End Set
        End Property

    End Class

End Namespace
