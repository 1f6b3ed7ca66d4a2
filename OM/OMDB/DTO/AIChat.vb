Namespace OMDB.DTO

    ''' <summary>An AI chat the user set up.</summary>
    Public Class AIChat
        Public Property AIChatID As Long
        Public Property AIChatName As String
        Public Property ProviderName As String
        Public Property ModelName As String
        Public Property ServerUrl As String
        Public Property ApiKey As String
        Public Property SystemPrompt As String
        Public Property Temperature As Double?
        Public Property MaxHistoryMessages As Integer?
        Public Property IsActive As Boolean?
    End Class

End Namespace
