Namespace Common
    ''' <summary>
    ''' A picture box that keeps the original, unscaled image (OrgImage) and draws it fitted into
    ''' the box with its aspect ratio kept.
    ''' </summary>
    Public Class PictureBoxEx
        Inherits PictureBox

        Private _orgImage As Image

        Public Property OrgImage As Image
            Get
                Return _orgImage
            End Get
            Set(value As Image)
                _orgImage = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(pe As PaintEventArgs)
            MyBase.OnPaint(pe)
            If _orgImage Is Nothing OrElse _orgImage.Width = 0 OrElse _orgImage.Height = 0 Then Return
            Dim scale As Double = Math.Min(ClientSize.Width / _orgImage.Width, ClientSize.Height / _orgImage.Height)
            Dim w As Integer = CInt(_orgImage.Width * scale)
            Dim h As Integer = CInt(_orgImage.Height * scale)
            pe.Graphics.DrawImage(_orgImage, (ClientSize.Width - w) \ 2, (ClientSize.Height - h) \ 2, w, h)
        End Sub
    End Class
End Namespace
