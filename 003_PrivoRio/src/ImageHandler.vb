' Turns file paths into image sources for HTML and into images for the UI. GetExtensionImgString
' first asks GetAssociatedIconPath for the icon IconHelper gives for the file, cached as a PNG
' under TEMP_PATH. Only when that yields nothing does it fall back to a bundled resource image
' chosen by extension, reusing a PNG already in TEMP_PATH or else handing the resource to
' HtmlHelper. The remaining functions classify extensions, pick theme glyphs and fit profile
' images into a maximum box.
Imports System.IO
Imports OM.Common
Imports OM.Common.Func

Public Class ImageHandler

    Public Shared Function GetExtensionImgString(ByVal fullPath As String) As String
        Dim strRet As String = Nothing
        Try
            ' A null or empty path returns "" without logging.
            If String.IsNullOrEmpty(fullPath) Then Return ""

            strRet = GetAssociatedIconPath(fullPath)

            If String.IsNullOrEmpty(strRet) Then
                Dim img As Image
                Dim extension As String
                ' The check avoids calling Substring(1) on an empty extension; otherwise the
                ' leading dot is dropped and case folded, so "Song.MP3" gives "mp3".
                If System.IO.Path.GetExtension(fullPath).Equals("") Then
                    extension = ""
                Else
                    extension = System.IO.Path.GetExtension(fullPath).Substring(1).ToLower()
                End If

                Select Case extension
                    Case "dat"
                        img = My.Resources.fdat
                        Exit Select
                    Case "jpg"
                        img = My.Resources.fjpg
                        Exit Select
                    Case "mp3"
                        img = My.Resources.fmp3
                        Exit Select
                    Case "wmv"
                        img = My.Resources.fwmv
                        Exit Select
                    Case ""
                        ' The extension is renamed so the cache name becomes "epty_extension.png";
                        ' the same happens below with "brokn", so every unknown extension shares
                        ' one cached file.
                        extension = "epty"
                        img = My.Resources.fileempty
                        Exit Select
                    Case Else
                        extension = "brokn"
                        img = My.Resources.fileimage
                        Exit Select
                End Select

                Dim imagePath As String = String.Format("{0}_extension.png", extension)
                Dim fullImagePath As String = Path.Combine(TEMP_PATH, imagePath)
                ' A PNG cached earlier is reused as a file URI; otherwise the result comes from
                ' HtmlHelper.
                If File.Exists(fullImagePath) Then
                    strRet = ConvertApostrophe(New Uri(fullImagePath, True).AbsoluteUri)
                Else
                    strRet = HtmlHelper.EmbedImageToSourcePath(img, imagePath)
                End If
            End If
        Catch ex As Exception
            ' On an error strRet keeps whatever it held, which may be Nothing.
            LogData(ex)
        End Try
        Return strRet
    End Function

    Private Shared Function GetAssociatedIconPath(ByVal fullPath As String) As String
        Try
            If System.IO.Path.HasExtension(fullPath) = False Then Return ""

            Dim extension As String = System.IO.Path.GetExtension(fullPath).Substring(1).ToLower()
            Dim icoFullPath As String = Path.Combine(TEMP_PATH, String.Format("{0}.png", extension))
            Dim randomIcoFullPath As String = Path.Combine(TEMP_PATH, String.Format("{0}.png", Path.GetFileNameWithoutExtension(fullPath)))
            Try
                ' For other extensions the icon is cached once per extension, so "report.PDF" maps
                ' to TEMP_PATH\pdf.png. An exe's icon is fetched on every call and saved under the
                ' file's own base name, so "C:\a\Setup.exe" maps to TEMP_PATH\Setup.png.
                If File.Exists(icoFullPath) = False OrElse extension.Equals("exe") Then
                    Using icon As Icon = IconHelper.GetFileIcon(fullPath, IconHelper.IconSize.Large, False)

                    If icon IsNot Nothing Then
                        ' Whatever size the icon has, it is scaled to 32 by 32.
                        Using srcBmp As Bitmap = icon.ToBitmap(), bmp As New Bitmap(srcBmp, New Size(32, 32))
                            If extension.Equals("exe") Then
                                ' An existing PNG with that base name is kept, not overwritten.
                                If Not File.Exists(randomIcoFullPath) Then
                                    bmp.Save(randomIcoFullPath)
                                End If
                                icoFullPath = randomIcoFullPath
                            Else
                                bmp.Save(icoFullPath)
                            End If
                        End Using
                    End If
                    End Using
                End If
            Catch ex As Exception
                ' Clearing the path makes the File.Exists test below fail, so an icon failure
                ' yields "" and lets the caller fall back to the resource images.
                icoFullPath = String.Empty
            End Try

            If File.Exists(icoFullPath) Then
                Return ConvertApostrophe(New Uri(icoFullPath, True).AbsoluteUri)
            End If

            Return ""

        Catch ex As Exception
            LogData(ex)
            Return ""
        End Try
    End Function

    Public Shared Function IsValidImageExtension(ByVal filePath As String) As Boolean
        Try
            ' A missing extension returns False before Substring(1) could run on an empty string.
            If String.IsNullOrEmpty(filePath) OrElse System.IO.Path.HasExtension(filePath) = False Then Return False

            ' On an exception the Catch swallows it and the function returns the Boolean default,
            ' False.
            Return {"jpg", "jpeg", "gif", "png", "bmp"}.Contains(System.IO.Path.GetExtension(filePath).Substring(1).ToLower())

        Catch ex As Exception
        End Try
    End Function

    Public Shared Function IsAudioFile(ByVal filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) OrElse System.IO.Path.HasExtension(filePath) = False Then Return False

            Return {"mp3"}.Contains(System.IO.Path.GetExtension(filePath).Substring(1).ToLower())

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>A glyph of the resources for the active theme: its "_dark" copy in the dark theme when there is one.</summary>
    Public Shared Function GetThemeGlyph(name As String) As Image
        Dim img As Image = Nothing
        ' In the dark theme the "_dark" variant is tried first; a missing or non-image resource
        ' falls back to the plain name, and Nothing is returned if neither exists.
        If Template.IS_DARK_THEME Then img = TryCast(My.Resources.ResourceManager.GetObject(name & "_dark"), Image)
        If img Is Nothing Then img = TryCast(My.Resources.ResourceManager.GetObject(name), Image)
        Return img
    End Function

    Public Shared Function GetProfileImage(ByVal pluginFullPath As String, Optional ByVal maxW As Short = 26, Optional ByVal maxH As Short = 26) As Image
        Try
            ' If the file is missing or an error is logged, the function returns Nothing.
            If System.IO.File.Exists(pluginFullPath) Then
                'adjusts the size to the image's proportions
                ImageHelper.GetAvgSize(pluginFullPath, maxW, maxH)

                Return ImageFromFile(pluginFullPath, New Size(maxW, maxH))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetProfileImagePath(ByVal pluginFullPath As String, Optional ByVal maxW As Short = 24, Optional ByVal maxH As Short = 24) As String
        Try
            ' maxW and maxH go to GetAvgSize before they are used for the HTML image; a missing
            ' file or an error returns Nothing.
            If System.IO.File.Exists(pluginFullPath) Then
                ImageHelper.GetAvgSize(pluginFullPath, maxW, maxH)
                Return HtmlHelper.EmbedImageToHtmlImage(pluginFullPath, "", "middle", "", maxW, maxH)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

End Class
