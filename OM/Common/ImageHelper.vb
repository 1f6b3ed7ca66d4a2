Imports System.IO

Namespace Common

    ''' <summary>Sizes, scaled copies and orientation of the photos and pictures the chats show.</summary>
    Public NotInheritable Class ImageHelper

        ''' <summary>Shrinks width and height (the largest box allowed) to the image's shape; images smaller than the box keep their size.</summary>
        Public Shared Sub GetAvgSize(imageWidth As Integer, imageHeight As Integer, ByRef width As Integer, ByRef height As Integer)
            If imageWidth <= 0 OrElse imageHeight <= 0 Then Return
            Dim ratio As Double = Math.Min(1.0, Math.Min(width / imageWidth, height / imageHeight))
            width = CInt(Math.Max(1, imageWidth * ratio))
            height = CInt(Math.Max(1, imageHeight * ratio))
        End Sub

        Public Shared Sub GetAvgSize(filePath As String, ByRef width As Integer, ByRef height As Integer)
            Try
                Using img As Image = Modcommon.ImageFromFile(filePath)
                    If img IsNot Nothing Then GetAvgSize(img.Width, img.Height, width, height)
                End Using
            Catch ex As Exception
                LogData(filePath, ex)
            End Try
        End Sub

        ''' <summary>Saves a copy of the picture at width by height (inside that box when keepAspectRatio) as JPEG.</summary>
        Public Shared Sub Resize(sourcePath As String, width As Integer, height As Integer, targetPath As String, keepAspectRatio As Boolean)
            Try
                Using ms As New MemoryStream(IO.File.ReadAllBytes(sourcePath)), img As Image = Image.FromStream(ms)
                    Rotate(img)
                    Dim w As Integer = width, h As Integer = height
                    If keepAspectRatio Then GetAvgSize(img.Width, img.Height, w, h)
                    Using bmp As New Bitmap(w, h)
                        Using g As Graphics = Graphics.FromImage(bmp)
                            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g.DrawImage(img, 0, 0, w, h)
                        End Using
                        Dim dir As String = Path.GetDirectoryName(targetPath)
                        If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
                        bmp.Save(targetPath, Imaging.ImageFormat.Jpeg)
                    End Using
                End Using
            Catch ex As Exception
                LogData(sourcePath, ex)
            End Try
        End Sub

        ''' <summary>Turns a camera photo upright by its EXIF orientation (tag 0x0112), and drops the tag.</summary>
        Public Shared Sub Rotate(img As Image)
            Try
                If img Is Nothing OrElse Not img.PropertyIdList.Contains(&H112) Then Exit Sub
                Select Case img.GetPropertyItem(&H112).Value(0)
                    Case 2 : img.RotateFlip(RotateFlipType.RotateNoneFlipX)
                    Case 3 : img.RotateFlip(RotateFlipType.Rotate180FlipNone)
                    Case 4 : img.RotateFlip(RotateFlipType.Rotate180FlipX)
                    Case 5 : img.RotateFlip(RotateFlipType.Rotate90FlipX)
                    Case 6 : img.RotateFlip(RotateFlipType.Rotate90FlipNone)
                    Case 7 : img.RotateFlip(RotateFlipType.Rotate270FlipX)
                    Case 8 : img.RotateFlip(RotateFlipType.Rotate270FlipNone)
                End Select
                img.RemovePropertyItem(&H112)
            Catch ex As Exception
                LogData(ex)
            End Try
        End Sub

    End Class

End Namespace
