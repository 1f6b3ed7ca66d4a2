Namespace Plugin
    ''' <summary>
    ''' Passed to CloseTabValidator: a handler clears IsValid to keep the tab open.
    ''' </summary>
    Public Class ValidateEventArgs
        Inherits EventArgs

        Public Property IsValid As Boolean = True
        Public Property ShowAlert As Boolean
    End Class
End Namespace
