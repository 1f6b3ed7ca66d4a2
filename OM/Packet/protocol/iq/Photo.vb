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

        ''' <summary>The format named by TYPE (image/png, image/jpeg, ...); Nothing when unknown.</summary>
        Public ReadOnly Property ImageFormat As Imaging.ImageFormat
            Get
                Dim t = GetTag("TYPE")
                If String.IsNullOrEmpty(t) Then Return Nothing
                Select Case t.ToLowerInvariant().Replace("image/", "").Trim()
                    Case "png" : Return Imaging.ImageFormat.Png
                    Case "jpeg", "jpg" : Return Imaging.ImageFormat.Jpeg
                    Case "gif" : Return Imaging.ImageFormat.Gif
                    Case "bmp" : Return Imaging.ImageFormat.Bmp
                    Case "icon", "x-icon" : Return Imaging.ImageFormat.Icon
                    Case "tiff" : Return Imaging.ImageFormat.Tiff
                    Case Else : Return Nothing
                End Select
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
