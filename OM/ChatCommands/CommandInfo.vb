Namespace ChatCommands

    ''' <summary>A registered chat command.</summary>
    Public Class CommandInfo
        Public Property Name As String
        Public Property Help As String
        Public Property ShowInHelp As Boolean
        Public Property Handler As ChatCommandHandler
        Public Property Args As ChatCommandArgs()
    End Class

End Namespace
