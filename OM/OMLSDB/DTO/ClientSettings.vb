Namespace OMLSDB.DTO

    ''' <summary>What the clients of a company may do.</summary>
    Public Class ClientSettings
        Public Property CompanyID As Long
        Public Property Idle As Boolean
        Public Property IdleMinutes As Long
        Public Property ChangePassword As Boolean
        Public Property ChangePhone As Boolean
        Public Property RemoteDesktop As Boolean?
        Public Property VoiceChat As Boolean?
        Public Property VideoChat As Boolean?
        Public Property ConfidenticalMessage As Boolean?
        Public Property DisplayMobileStatusOnline As Boolean?
        Public Property ChangeProfilePicture As Boolean?
        Public Property DisableSignout As Boolean?
        Public Property BuzzMessage As Boolean?
        Public Property PreviousGroupChatMessage As Boolean?
        Public Property ServerLessCommunication As Boolean?
        Public Property AcknowledgementMessage As Boolean?
    End Class

End Namespace
