' Saves an image into the application temp folder and returns its file URI for use as an HTML
' image source, optionally passing it through apostrophe conversion.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Newtonsoft.Json
Imports OM.Common.ImportExport
Imports OM.Plugin
Imports OM.PluginInterface

Partial Public Class HtmlHelper


#Region "静态区域"

	Public Shared Function EmbedImageToSourcePath(img As Image, fileName As String, Optional ByVal needApostropheConvert As Boolean = True) As String
		Try
			'将处理过的图片放入临时文件夹下，以便下文获取图片的地址
			Dim imagePath As String = IO.Path.Combine(APP_TEMP_PATH, fileName)
			' An existing file with the same name is reused, not overwritten, so repeated calls
			' with one fileName keep the first image.
			If Not File.Exists(imagePath) Then
				img.Save(imagePath)
			End If
			' Turns the local path into a file URI string.
			imagePath = (New Uri(imagePath, True)).AbsoluteUri
			If needApostropheConvert Then imagePath = ConvertApostrophe(imagePath)
			Return imagePath
		Catch ex As Exception
			' Any failure while saving or building the URI returns an empty string.
			Return ""
		End Try
	End Function


#End Region

End Class
