Imports OM.Common

''' <summary>
''' The groups of the contact list the user has collapsed (hidden), kept as the ";"-separated
''' HideGroups setting. Names match exactly.
''' </summary>
Public Class HideGroupHelper

    Private Shared _groups As New List(Of String)

    Public Shared Function CheckGroupExists(group As String) As Boolean
        Try
            Return _groups.Contains(group)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Shared Sub AddGroup(group As String)
        Try
            If Not CheckGroupExists(group) Then _groups.Add(group)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RemoveGroup(group As String)
        Try
            _groups.Remove(group)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetGroups(groups As String)
        _groups = If(String.IsNullOrEmpty(groups), New List(Of String), groups.Split(";"c).ToList())
    End Sub

    Public Shared Function GetGroups() As String
        Return String.Join(";", _groups)
    End Function

End Class
