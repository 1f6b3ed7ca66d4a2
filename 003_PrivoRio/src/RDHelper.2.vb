Imports OM.Common

''' <summary>
''' Passes call, screen-sharing and video setting changes straight to ICHAT_TABS, without checking
''' or changing them.
''' </summary>
Class RDHelper
    Public Shared Sub UpdateSoundSettings(rdType As UpdateRDType, value As Short)
        ICHAT_TABS.UpdateSoundSettings(rdType, value)
    End Sub

    Public Shared Sub UpdateRemoteDesktopSettings(rdType As UpdateRDType, value As String)
        ICHAT_TABS.UpdateRemoteDesktopSettings(rdType, value)
    End Sub

    Public Shared Sub UpdateVideoSettings(rdType As UpdateRDType, value As String)
        ICHAT_TABS.UpdateVideoSettings(rdType, value)
    End Sub
End Class
