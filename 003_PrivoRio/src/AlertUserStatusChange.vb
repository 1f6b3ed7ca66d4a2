''' <summary>
''' ALERTUSER_STATUS is comma-wrapped, e.g. ",5,12,". Matching ",id," keeps 5 from matching 15, and
''' removing 5 leaves ",12,".
''' </summary>
Public Class AlertUserStatusChange
    Public Shared Sub AddUser(userID As Long)
        If CheckUserExists(userID) = False Then
            ' Seeds the leading comma on first use, so adding 5 to an empty list gives ",5,"
            ' rather than "5,".
            If Modcommon.ALERTUSER_STATUS.Equals("") Then Modcommon.ALERTUSER_STATUS = ","
            Modcommon.ALERTUSER_STATUS = String.Format("{0}{1},", Modcommon.ALERTUSER_STATUS, userID)
        End If
    End Sub

    Public Shared Sub RemoveUser(userID As Long)
        Modcommon.ALERTUSER_STATUS = Replace(Modcommon.ALERTUSER_STATUS, String.Format(",{0},", userID), ",")
    End Sub

    Public Shared Function CheckUserExists(userID As Long) As Boolean
        ' InStr returns a 1-based position, or 0 when the text is absent, so any match gives True.
        Return InStr(Modcommon.ALERTUSER_STATUS, String.Format(",{0},", userID)) > 0
    End Function
End Class
