Imports System.IO

''' <summary>Image helpers of the log view and the user form.</summary>
Public Class ImageHandler

    ''' <summary>A URI of the icon shown for a file; "" for no path.</summary>
    Public Shared Function GetExtensionImgString(ByVal fullPath As String) As String
        If String.IsNullOrEmpty(fullPath) Then Return ""
        Return HtmlHelper.EmbedImageToSourcePath(My.Resources.file_32, "file_32.png")
    End Function

    Public Shared Function IsValidImageExtension(ByVal filePath As String) As Boolean
        If String.IsNullOrEmpty(filePath) OrElse Not Path.HasExtension(filePath) Then Return False
        Return {"jpg", "jpeg", "gif", "png", "bmp"}.Contains(Path.GetExtension(filePath).Substring(1).ToLower())
    End Function

    ''' <summary>Shrinks width and height (the largest box allowed) to the image's shape; images smaller than the box keep their size.</summary>
    Public Shared Sub GetAvgSize(ByVal imageWidth As Integer, ByVal imageHeight As Integer, ByRef width As Integer, ByRef height As Integer)
        If imageWidth <= 0 OrElse imageHeight <= 0 Then Return
        Dim ratio As Double = Math.Min(1.0, Math.Min(width / imageWidth, height / imageHeight))
        width = CInt(Math.Max(1, imageWidth * ratio))
        height = CInt(Math.Max(1, imageHeight * ratio))
    End Sub

    Public Shared Sub GetAvgSize(ByVal filePath As String, ByRef width As Integer, ByRef height As Integer)
        Try
            Using img As Image = ImageFromStream(filePath)
                GetAvgSize(img.Width, img.Height, width, height)
            End Using
        Catch ex As Exception
            Func.AppendFile("GetAvgSize", ex)
        End Try
    End Sub

    ''' <summary>Saves a copy of the image scaled to width by height.</summary>
    Public Shared Sub Resize(ByVal sourcePath As String, ByVal width As Integer, ByVal height As Integer, ByVal targetPath As String)
        Using img As Image = ImageFromStream(sourcePath)
            Using bmp As New Bitmap(img, width, height)
                Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
                bmp.Save(targetPath, Imaging.ImageFormat.Jpeg)
            End Using
        End Using
    End Sub

    ''' <summary>Loads an image without keeping its file open.</summary>
    Public Shared Function ImageFromStream(ByVal filePath As String) As Image
        Using ms As New MemoryStream(File.ReadAllBytes(filePath))
            Return New Bitmap(Image.FromStream(ms))
        End Using
    End Function

End Class
