Namespace Common

    ''' <summary>The JSON body of a reply or forward: the new text and the quoted messages it answers.</summary>
    Public Class JsonMessage

        Public Property Message As String
        Public Property FileID As String
        Public Property RoomID As String
        Public Property UsersMessages As New List(Of JsonMessageDetails)

    End Class

End Namespace
