Namespace Forms

    ''' <summary>The notes screen, hosted in the main window's extension panel.</summary>
    Public Class NotesList
        Inherits Form

        Public Sub New()
            Text = "Notes"
            FormBorderStyle = FormBorderStyle.None
        End Sub

    End Class

End Namespace
