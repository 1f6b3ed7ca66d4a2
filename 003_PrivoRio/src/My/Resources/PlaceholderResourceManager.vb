' The project ships no .resx or image files: a resource that is not embedded comes back as a
' blank placeholder (an empty bitmap or icon), so the screens that read it still open.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Resources

Namespace My.Resources

    Friend Class PlaceholderResourceManager
        Inherits ResourceManager

        Private Shared ReadOnly _placeholders As New Dictionary(Of String, Object)

        Public Sub New(baseName As String, assembly As Assembly)
            MyBase.New(baseName, assembly)
        End Sub

        Public Overrides Function GetObject(name As String, culture As CultureInfo) As Object
            Try
                Dim obj = MyBase.GetObject(name, culture)
                If obj IsNot Nothing Then Return obj
            Catch ex As MissingManifestResourceException
            End Try
            SyncLock _placeholders
                If Not _placeholders.ContainsKey(name) Then _placeholders(name) = CreatePlaceholder(name)
                Return _placeholders(name)
            End SyncLock
        End Function

        Public Overrides Function GetString(name As String, culture As CultureInfo) As String
            Try
                Return MyBase.GetString(name, culture)
            Catch ex As MissingManifestResourceException
                Return String.Empty
            End Try
        End Function

        ' The type the resource module declares for the name decides the placeholder.
        Private Shared Function CreatePlaceholder(name As String) As Object
            Dim prop = GetType(PlaceholderResourceManager).Assembly.GetType("PrivoRio.My.Resources.Resources")?.GetProperty(name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            If prop IsNot Nothing AndAlso prop.PropertyType Is GetType(Icon) Then Return BlankIcon()
            Return New Bitmap(16, 16)
        End Function

        ' A 16x16 transparent icon written as an .ico stream (header, directory entry, 32-bit DIB).
        Private Shared Function BlankIcon() As Icon
            Dim ms As New MemoryStream()
            Dim w As New BinaryWriter(ms)
            Dim dibSize As Integer = 40 + 16 * 16 * 4 + 16 * 4
            w.Write(CShort(0)) : w.Write(CShort(1)) : w.Write(CShort(1))
            w.Write(CByte(16)) : w.Write(CByte(16)) : w.Write(CByte(0)) : w.Write(CByte(0))
            w.Write(CShort(1)) : w.Write(CShort(32)) : w.Write(dibSize) : w.Write(22)
            w.Write(40) : w.Write(16) : w.Write(32) : w.Write(CShort(1)) : w.Write(CShort(32))
            w.Write(0) : w.Write(16 * 16 * 4) : w.Write(0) : w.Write(0) : w.Write(0) : w.Write(0)
            w.Write(New Byte(16 * 16 * 4 + 16 * 4 - 1) {})
            ms.Position = 0
            Return New Icon(ms)
        End Function

    End Class

End Namespace
