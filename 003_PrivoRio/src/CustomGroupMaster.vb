''' <summary>
''' Looks up a custom group by id and raises OnEditCusGroup with its name and sort order, so that
''' subscribers can start editing it.
''' </summary>
Public Class CustomGroupMaster
    Event OnEditCusGroup(ByVal customGroupId As Long, ByVal customGroupName As String, ByVal sortorder As Integer)
    Event ChatRoomSaved(ByVal roomId As Integer, ByVal roomName As String)
    Public Sub EditCusGroup(ByVal customGroupId As Long)
        Try
            Dim cg As OM.OMDB.DTO.CustomGroup = Modcommon.OMDB.GetCustomGroup(customGroupId)
            RaiseEvent OnEditCusGroup(customGroupId, cg.CustomGroupName, CInt(cg.SortOrder))
        Catch ex As Exception
            ' Lookup, conversion or handler exceptions are logged and swallowed, so callers get no
            ' error.
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public SelectedRoomId As Integer
End Class
