Imports System.IO

Namespace Common

    ''' <summary>Image files of the chat pages: loading without locking, fitting into a box, file-type icons.</summary>
    Public NotInheritable Class ImageHandler

        ''' <summary>Loads an image through memory, so the file stays free to move or delete.</summary>
        Public Shared Function ImageFromStream(filePath As String) As Image
            Return Image.FromStream(New MemoryStream(IO.File.ReadAllBytes(filePath)))
        End Function

        ''' <summary>Shrinks the box w x h to the image's shape: 200x100 in a 24x24 box gives 24x12. Smaller images keep their size.</summary>
        Public Shared Sub GetAvgSize(imageWidth As Integer, imageHeight As Integer, ByRef w As Integer, ByRef h As Integer)
            If imageWidth <= 0 OrElse imageHeight <= 0 Then Return
            Dim scale As Double = Math.Min(1.0, Math.Min(w / imageWidth, h / imageHeight))
            w = Math.Max(1, CInt(imageWidth * scale))
            h = Math.Max(1, CInt(imageHeight * scale))
        End Sub

        Public Shared Sub GetAvgSize(filePath As String, ByRef w As Integer, ByRef h As Integer)
            Try
                Using img As Image = ImageFromStream(filePath)
                    GetAvgSize(img.Width, img.Height, w, h)
                End Using
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

        Public Shared Function IsValidImageExtension(filePath As String) As Boolean
            If String.IsNullOrEmpty(filePath) OrElse Not Path.HasExtension(filePath) Then Return False
            Return {"jpg", "jpeg", "gif", "png", "bmp"}.Contains(Path.GetExtension(filePath).Substring(1).ToLower())
        End Function

        ''' <summary>
        ''' A file:/// URI of a 32x32 icon for the file's type: a page with the extension written on
        ''' it, made once per extension in the temp folder.
        ''' </summary>
        Public Shared Function GetExtensionImgString(fullPath As String) As String
            Try
                If String.IsNullOrEmpty(fullPath) Then Return ""
                Dim ext As String = Path.GetExtension(fullPath).TrimStart("."c).ToLower()
                If ext = String.Empty Then ext = "file"
                Dim folder As String = If(String.IsNullOrEmpty(Modcommon.TEMP_PATH), Path.GetTempPath(), Modcommon.TEMP_PATH)
                Directory.CreateDirectory(folder)
                Dim iconPath As String = Path.Combine(folder, String.Format("ext_{0}.png", ext))
                If Not IO.File.Exists(iconPath) Then
                    Using bmp As New Bitmap(32, 32), g As Graphics = Graphics.FromImage(bmp), f As New Font("Arial", 7, FontStyle.Bold)
                        g.Clear(Color.White)
                        g.DrawRectangle(Pens.Gray, 4, 1, 23, 29)
                        g.DrawString(ext.ToUpper(), f, Brushes.DimGray, New RectangleF(4, 10, 24, 12), New StringFormat With {.Alignment = StringAlignment.Center})
                        bmp.Save(iconPath, Imaging.ImageFormat.Png)
                    End Using
                End If
                Return ConvertApostrophe(New Uri(iconPath).AbsoluteUri)
            Catch ex As Exception
                LogData(ex)
                Return ""
            End Try
        End Function

    End Class

End Namespace
