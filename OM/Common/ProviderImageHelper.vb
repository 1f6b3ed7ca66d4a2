Imports System.IO

Namespace Common
    ''' <summary>
    ''' The AI provider an assistant's server URL belongs to, and the provider's image kept as
    ''' &lt;temp&gt;\&lt;provider&gt;.png (the logos are not in the repository: each is a blank
    ''' placeholder of that name), in tab, small and form-icon sizes.
    ''' </summary>
    Public NotInheritable Class ProviderImageHelper
        Private Sub New()
        End Sub

        Public Const DEFAULT_PROVIDER As String = "default"

        Private Shared ReadOnly _hosts As String(,) = {
            {"openai.com", "openai"}, {"anthropic.com", "anthropic"}, {"googleapis.com", "gemini"},
            {"gemini", "gemini"}, {"groq.com", "groq"}, {"azure.com", "azure"}, {"openclaw", "openclaw"},
            {"ollama", "ollama"}, {":11434", "ollama"}}

        ''' <summary>openai, anthropic, gemini, ollama, groq, azure or openclaw by the URL's host; local for this machine; default otherwise.</summary>
        Public Shared Function GetProviderName(ByVal url As String) As String
            Try
                If String.IsNullOrWhiteSpace(url) Then Return DEFAULT_PROVIDER
                Dim text = url.Trim().ToLowerInvariant()
                For i = 0 To _hosts.GetLength(0) - 1
                    If text.Contains(_hosts(i, 0)) Then Return _hosts(i, 1)
                Next
                Dim uri As Uri = Nothing
                If Uri.TryCreate(If(text.Contains("://"), text, "http://" & text), UriKind.Absolute, uri) AndAlso
                   (uri.IsLoopback OrElse uri.Host = "localhost") Then Return "local"
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            Return DEFAULT_PROVIDER
        End Function

        Public Shared Function ProviderImagePath(ByVal tempPath As String, ByVal providerName As String) As String
            Return Path.Combine(tempPath, If(String.IsNullOrEmpty(providerName), DEFAULT_PROVIDER, providerName) & ".png")
        End Function

        Public Shared Function IsProviderImageAvailable(ByVal tempPath As String, ByVal providerName As String) As Boolean
            Return IO.File.Exists(ProviderImagePath(tempPath, providerName))
        End Function

        ''' <summary>The provider's image, written to its path first when missing.</summary>
        Public Shared Function GetProviderImage(ByVal tempPath As String, ByVal url As String, ByVal providerName As String) As Image
            Try
                If String.IsNullOrEmpty(providerName) Then providerName = GetProviderName(url)
                Dim file = ProviderImagePath(tempPath, providerName)
                If Not IO.File.Exists(file) Then
                    Directory.CreateDirectory(tempPath)
                    Using blank As New Bitmap(36, 36)
                        blank.Save(file, Imaging.ImageFormat.Png)
                    End Using
                End If
                Using fs As New FileStream(file, FileMode.Open, FileAccess.Read)
                    Return New Bitmap(Image.FromStream(fs))
                End Using
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            Return Nothing
        End Function

        Public Shared Function GetProviderImageSmall(ByVal tempPath As String, ByVal url As String, ByVal providerName As String, ByVal width As Integer, ByVal height As Integer) As Image
            Dim img = GetProviderImage(tempPath, url, providerName)
            If img Is Nothing Then Return Nothing
            Return New Bitmap(img, Math.Max(1, width), Math.Max(1, height))
        End Function

        Public Shared Function GetProviderFormIcon(ByVal tempPath As String, ByVal url As String, ByVal providerName As String, ByVal size As Integer) As Icon
            Try
                Using bmp = CType(GetProviderImageSmall(tempPath, url, providerName, size, size), Bitmap)
                    If bmp Is Nothing Then Return Nothing
                    Return Icon.FromHandle(bmp.GetHicon())
                End Using
            Catch ex As Exception
                Func.LogData(ex)
            End Try
            Return Nothing
        End Function

        Public Shared Function GetDefaultImage(ByVal tempPath As String) As Image
            Return GetProviderImage(tempPath, String.Empty, DEFAULT_PROVIDER)
        End Function

        Public Shared Function GetDefaultImageSmall(ByVal tempPath As String, ByVal width As Integer, ByVal height As Integer) As Image
            Return GetProviderImageSmall(tempPath, String.Empty, DEFAULT_PROVIDER, width, height)
        End Function

        Public Shared Function GetDefaultFormIcon(ByVal tempPath As String, ByVal size As Integer) As Icon
            Return GetProviderFormIcon(tempPath, String.Empty, DEFAULT_PROVIDER, size)
        End Function
    End Class
End Namespace
