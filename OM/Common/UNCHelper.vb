Imports System.Runtime.InteropServices
Imports System.Text

Namespace Common

    ''' <summary>Network paths of mapped drives (Windows; elsewhere paths stay as they are).</summary>
    Public NotInheritable Class UNCHelper

        <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function WNetGetConnection(localName As String, remoteName As StringBuilder, ByRef length As Integer) As Integer
        End Function

        ''' <summary>A path on a mapped network drive as its \\server\share path; any other path as it is.</summary>
        Public Shared Function GetUNCPath(path As String) As String
            Try
                If String.IsNullOrEmpty(path) OrElse path.Length < 2 OrElse path(1) <> ":"c Then Return path
                Dim drive As New IO.DriveInfo(path.Substring(0, 1))
                If drive.DriveType <> IO.DriveType.Network Then Return path
                Dim sb As New StringBuilder(512)
                Dim len As Integer = sb.Capacity
                If WNetGetConnection(path.Substring(0, 2), sb, len) = 0 Then Return sb.ToString().TrimEnd("\"c) & path.Substring(2)
            Catch ex As Exception
                ' Not a mapped drive here.
            End Try
            Return path
        End Function

    End Class

End Namespace
