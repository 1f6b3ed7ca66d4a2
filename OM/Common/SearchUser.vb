Namespace Common
    ''' <summary>
    ''' One entry of a user picker: a user, a department, a custom group or a chat room.
    ''' </summary>
    Public Class SearchUser
        Public Property UserId As Long
        Public Property Name As String
        ''' <summary>The group's own name when Name carries a member count.</summary>
        Public Property OriginalName As String
        Public Property UserKey As String
        Public Property Role As String
        Public Property Rank As Integer
        Public Property IsGroup As Boolean
        Public Property IsCustomGroup As Boolean
        Public Property IsChatRoom As Boolean
    End Class
End Namespace
