' Treats any status except Offline as online; Mobile also counts as offline unless
' DISPLAY_MOBILE_STATUS_ONLINE is set.
Imports OM.User.UserStatus

Friend NotInheritable Class UserHelper

    Public Shared Function IsOnlineUser(ByVal us As OM.User.UserStatus)
        If DISPLAY_MOBILE_STATUS_ONLINE Then
            Return Offline <> us
        End If

        Return Offline <> us AndAlso Mobile <> us
    End Function

End Class
