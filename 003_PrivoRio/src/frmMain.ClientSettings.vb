' Applies the company's client settings, which arrive as a positional string array, to the
' client's shared flags, its server version and the registry. ApplyClientSettings reads each field
' at the index of the matching SuccessMessageDetail member. It turns permission fields into
' Booleans, and keeps an idle time only when it is positive. It stores the server version for
' protocol checks and also saves it to the registry. It writes the web API settings only when the
' array is long enough and the port is positive.
Imports NAudio
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports OM
Imports OM.Common
Imports OM.Common.Imaging
Imports OM.DragDrop
Imports OM.DragDrop.Classes
Imports OM.DragDrop.Core
Imports OM.Helper
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.iq_version
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.iq.message.offsetmessages
Imports OM.Packet.protocol.iq.version
Imports OM.Packet.protocol.stream
Imports OM.Plugin
Imports OM.User
Imports Message = OM.Packet.protocol.client.Message
Imports Action = OM.Packet.protocol.iq.myprofile.iq_request.Action

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost
    ''' <summary>
    ''' Each member's value is the index of its field in the array. CompanyID is 0, IdleMinutes is
    ''' 15, ServerVersion is 26, AcknowledgementMessage is 32 and WebApiPort is 45. Reordering or
    ''' inserting members shifts every later index.
    ''' </summary>
    Private Enum SuccessMessageDetail
        CompanyID
        UserID
        UserKey
        UserName
        DisplayName
        GroupName
        Gender
        Email
        MobilePhone
        PersonalMessage
        Status
        CompanyName
        Role
        BlockFile
        VoiceServerIP
        IdleMinutes
        ChangePassword
        ChangePhone
        RemoteDesktop
        VoiceChat
        VideoChat
        ConfidenticalMessage
        DisplayMobileStatusOnline
        ChangeProfilePicture
        DisableSignout
        ServerDate
        ServerVersion
        SaveFile
        Buzz
        PreviousGroupChatMessage
        ServerLessCommunication
        SaveLog
        AcknowledgementMessage
        CopyPasteMessage
        CreateChatRoom
        EditDeleteMessage
        IPRange
        NetworkID
        HideUserProfile
        DisplayAllUsersTab
        ChatWindowBackground
        SSLVoipServer
        AudioRecord
		DisableExit
        IsSSLWebApi
        WebApiPort
        IsManagerForAll
        LogAndFileStorageInLocal
        DeviceID
        AccessKey
        Title
        DonotFileAutoDownload
        EditDeleteMinutes
        DisablePersonalMessage
        CustomDepartments
        CreateGroupChat
        ServerTimeZone
        EnableWorkflow
        AllowAIAssistants
    End Enum

    ''' <summary>
    ''' The company's client settings among the sign-in fields (ServerManager's Client Settings); the
    ''' server sends the same fields again when they are saved (CAD.ClientSettings).
    ''' </summary>
    Public Shared Sub ApplyClientSettings(f As String())
        Try
            ' Requires at least 33 fields, indexes 0 to 32, so every read below except the web API
            ' pair has its element. A shorter or null array leaves all settings unchanged.
            If f Is Nothing OrElse f.Length <= SuccessMessageDetail.AcknowledgementMessage Then Exit Sub
            ' A field counts as on only when it is exactly "1". Values such as "0", "" or "true"
            ' give False.
            Dim b = Function(d As SuccessMessageDetail) f(d) = "1"
            ' 0 minutes: the server sets no idle time, the user's own applies.
            IDLE_MIN = If(Val(f(SuccessMessageDetail.IdleMinutes)) > 0, f(SuccessMessageDetail.IdleMinutes), "")
            ' Each permission flag is overwritten on every call, so a setting the server turns off
            ' takes effect when settings are saved again.
            CHANGE_PASSWORD = b(SuccessMessageDetail.ChangePassword)
            CHANGE_EMAIL_AND_PHONE = b(SuccessMessageDetail.ChangePhone)
            ENABLE_REMOTE_DESKTOP = b(SuccessMessageDetail.RemoteDesktop)
            ENABLE_VOICE_CHAT = b(SuccessMessageDetail.VoiceChat)
            ENABLE_VIDEO_CHAT = b(SuccessMessageDetail.VideoChat)
            ENABLE_CONFIDENTICAL_MESSAGE = b(SuccessMessageDetail.ConfidenticalMessage)
            DISPLAY_MOBILE_STATUS_ONLINE = b(SuccessMessageDetail.DisplayMobileStatusOnline)
            CHANGE_PROFILE_PICTURE = b(SuccessMessageDetail.ChangeProfilePicture)
            DISABLE_SIGNOUT = b(SuccessMessageDetail.DisableSignout)
            ENABLE_BUZZ = b(SuccessMessageDetail.Buzz)
            PREVIOUS_GROUP_CHAT_MESSAGE = b(SuccessMessageDetail.PreviousGroupChatMessage)
            SERVER_LESS_COMMUNICATION = b(SuccessMessageDetail.ServerLessCommunication)
            ENABLED_ACKNOWLEDGEMENT_MESSAGE = b(SuccessMessageDetail.AcknowledgementMessage)
            ' The server's version decides which of its protocols the client speaks (Is_Above_*).
            Modcommon.SERVER_VERSION = Modcommon.ToVersion(f(SuccessMessageDetail.ServerVersion))
            ' The login screen's Forgot Password reads the server's version and web API from here.
            RegistryHelper.SetValue(RegistrySection.Security, RegistryKeyword.ServerVersion, f(SuccessMessageDetail.ServerVersion))
            ' Needs at least 46 fields so both IsSSLWebApi (44) and WebApiPort (45) exist. For a
            ' shorter array, or a port that is zero or not a number, the registry keeps its
            ' earlier values.
            If f.Length > SuccessMessageDetail.WebApiPort AndAlso Val(f(SuccessMessageDetail.WebApiPort)) > 0 Then
                RegistryHelper.SetValue(RegistrySection.Security, RegistryKeyword.IsSSLWebApi, f(SuccessMessageDetail.IsSSLWebApi))
                RegistryHelper.SetValue(RegistrySection.Security, RegistryKeyword.WebApiPort, f(SuccessMessageDetail.WebApiPort))
            End If
        Catch ex As Exception
            ' Flags assigned before a failing step keep their new values, and the steps after it
            ' are skipped.
            LogData("ApplyClientSettings", ex)
        End Try
    End Sub
End Class
