Imports System.Reflection
Imports OM.Common

Namespace PluginService
    ''' <summary>
    ''' Loads plug-in classes from their assemblies for the server tools.
    ''' </summary>
    Public NotInheritable Class PluginServices

        Private Sub New()
        End Sub

        ''' <summary>
        ''' An instance of className from the assembly at assemblyPath, or Nothing when the class
        ''' name is empty, the class is missing or loading fails (logged).
        ''' </summary>
        Public Shared Function CreateInstance(assemblyPath As String, className As String) As Object
            Try
                If String.IsNullOrEmpty(className) Then Return Nothing
                Return Assembly.LoadFrom(assemblyPath).CreateInstance(className)
            Catch ex As Exception
                LogData("CreateInstance", ex)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
