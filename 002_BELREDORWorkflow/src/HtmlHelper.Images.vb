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
			Dim tmp2 As String = IO.Path.Combine(APP_TEMP_PATH, fileName)
			' An existing file with this name is kept as is, even if img differs.
			If Not File.Exists(tmp2) Then
				img.Save(tmp2)
			End If
			tmp2 = (New Uri(tmp2, True)).AbsoluteUri
			If needApostropheConvert Then tmp2 = ConvertApostrophe(tmp2)
			Return tmp2
		Catch ex As Exception
			' Any failure gives an empty string rather than an exception.
			Return ""
		End Try
	End Function


#End Region

End Class
