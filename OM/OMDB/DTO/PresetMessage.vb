Namespace OMDB.DTO

    ''' <summary>A canned message with its shortcut.</summary>
    Public Class PresetMessage
        Public Property PresetMessageID As Long
        Public Property PresetMsg As String
        Public Property ShortcutKey As String
        Public Property InstantSend As String
    End Class

End Namespace
