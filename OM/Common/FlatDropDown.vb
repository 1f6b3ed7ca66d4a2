Namespace Common
    ''' <summary>
    ''' The square-cornered form of Roundedcombobox.
    ''' </summary>
    Public Class FlatDropDown
        Inherits Roundedcombobox

        Public Sub New()
            CornerRadius = 0
        End Sub
    End Class
End Namespace
