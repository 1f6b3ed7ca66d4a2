Namespace User
    ''' <summary>
    ''' The departments and custom groups of the user list, keyed by group name.
    ''' </summary>
    Public NotInheritable Class GroupCollection

        Private Shared ReadOnly _groups As New Dictionary(Of String, GroupInfo)
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        Public Shared Sub Add(groupName As String, group As GroupInfo)
            SyncLock _lock
                _groups(groupName) = group
            End SyncLock
        End Sub

        ''' <summary>
        ''' The group with this name, or Nothing.
        ''' </summary>
        Public Shared Function GetGroup(groupName As String) As GroupInfo
            If groupName Is Nothing Then Return Nothing
            SyncLock _lock
                Dim group As GroupInfo = Nothing
                _groups.TryGetValue(groupName, group)
                Return group
            End SyncLock
        End Function

        Public Shared Function CheckGroupExists(groupName As String) As Boolean
            Return GetGroup(groupName) IsNot Nothing
        End Function

        Public Shared Function GetGroups() As GroupInfo()
            SyncLock _lock
                Return _groups.Values.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' The departments only, without the custom groups.
        ''' </summary>
        Public Shared Function GetUserGroupsOnly() As List(Of GroupInfo)
            SyncLock _lock
                Return _groups.Values.Where(Function(g) Not g.IsCustomGroup).ToList()
            End SyncLock
        End Function
    End Class
End Namespace
