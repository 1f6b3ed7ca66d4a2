''' <summary>
''' This follows the standard sender and event-args shape, so it can back an event declaration.
''' </summary>
Public Delegate Sub WindowMenuEventHandler(ByVal sender As System.Object, ByVal ev As WindowMenuEventArgs)

''' <summary>
''' The system command (SC_ value) chosen in a WindowMenu.
''' </summary>
Public Class WindowMenuEventArgs
    Inherits EventArgs

    Public ReadOnly Property SystemCommand As Integer

    Public Sub New(systemCommand As Integer)
        Me.SystemCommand = systemCommand
    End Sub
End Class
