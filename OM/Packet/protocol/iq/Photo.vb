Imports System.IO

Namespace Packet.protocol.iq

    ''' <summary>The PHOTO field of a vCard: TYPE and BINVAL (base64 image).</summary>
    Public Class Photo
        Inherits Element

        Public Sub New()
            MyBase.New("PHOTO")
        End Sub

        Public ReadOnly Property Image As Image
            Get
                Dim b64 = GetTag("BINVAL")
                If String.IsNullOrEmpty(b64) Then Return Nothing
                Using ms As New MemoryStream(Convert.FromBase64String(b64))
                    Return New Bitmap(Image.FromStream(ms))
                End Using
            End Get
        End Property

        Public Sub SetImage(img As Image, format As Imaging.ImageFormat)
            Using ms As New MemoryStream()
                img.Save(ms, format)
                SetTag("BINVAL", Convert.ToBase64String(ms.ToArray()))
            End Using
            SetTag("TYPE", "image/" & format.ToString().ToLowerInvariant())
        End Sub

    End Class

End Namespace
