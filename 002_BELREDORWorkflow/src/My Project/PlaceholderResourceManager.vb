Imports System.Globalization

Namespace My.Resources

    ''' <summary>
    ''' The part ships no .resx: GetObject gives the blank image the Resources module has under that
    ''' name, and Nothing for a name it does not have.
    ''' </summary>
    Friend Class PlaceholderResourceManager
        Inherits Global.System.Resources.ResourceManager

        Public Overrides Function GetObject(name As String, culture As CultureInfo) As Object
            Dim prop = GetType(PlaceholderResourceManager).Assembly.GetType("BELREDOR.Workflow.My.Resources.Resources").GetProperty(name, Global.System.Reflection.BindingFlags.Static Or Global.System.Reflection.BindingFlags.NonPublic Or Global.System.Reflection.BindingFlags.Public)
            If prop Is Nothing OrElse prop.PropertyType IsNot GetType(Bitmap) Then Return Nothing
            Return prop.GetValue(Nothing, Nothing)
        End Function

        ' GetResourceImage calls this form; the base one would look for a resource set there is none of.
        Public Overrides Function GetObject(name As String) As Object
            Return GetObject(name, Nothing)
        End Function

    End Class

End Namespace
