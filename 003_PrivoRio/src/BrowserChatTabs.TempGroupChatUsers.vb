' Keeps an in-memory list of temporary group-chat entries, each keyed by a string and holding an
' owner, a remote-server flag and a list of distinct user names. It also forwards chat-argument
' lookups to IBROWSER_WINDOW_VIEW. Adding looks an entry up by key and creates it when absent,
' then merges in the owner, flag and name. Removal and clearing act on the same shared
' _groupChatTempUsers list. Every member catches and logs its own exceptions through Func.LogData
' instead of throwing.
Imports OM
Imports OM.Common
Imports OM.PacketHandler.PacketFramework
Imports OM.DXM
Imports PrivoRio.Common.Enums
Imports OM.Controls
Imports OM.Structure

Partial Public Class BrowserChatTabs
    Implements IChatTabs

    Public Delegate Sub BeginInvokeCallback(cForm As ChatMaster, u As OM.User.UserInfo)

#Region "Temp GroupChat User"
    Private Sub AddTempGroupChatUser(key As String, name As String, Optional ownerID As Long = 0, Optional isRSSingleChat As Boolean = False, Optional remoteServerID As Long = 0)
        Try
            Dim g As GroupChatTempUser = GetTempGroupChatUser(key)

            If g Is Nothing Then
                g = New GroupChatTempUser() With {.Key = key}
            End If

            ' An ownerID of 0 or less leaves any owner already set on the entry unchanged.
            If ownerID > 0 Then
                g.OwnerID = ownerID
            End If
            ' Passing False never resets a flag set earlier, so the flag and server ID only change
            ' when True is passed.
            If isRSSingleChat Then
                g.IsRSSingleChat = isRSSingleChat
                g.RemoteServerID = remoteServerID
            End If
            _groupChatTempUsers.Add(g)
            ' Names stay distinct within an entry, and Contains compares them case-sensitively, so
            ' "Ann" and "ann" are both kept.
            If g.Users.Contains(name) = False Then
                g.Users.Add(name)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Function GetTempGroupChatUser(key As String) As GroupChatTempUser
        Dim g As GroupChatTempUser

        Try
            ' Yields the first entry with a matching key, or Nothing when none matches or the
            ' query throws.
            g = (From bb In _groupChatTempUsers
                 Where bb.Key = key).FirstOrDefault
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return g
    End Function
    Private Sub RemoveTempGroupChatUser(key As String)
        Try
            ' Drops every entry whose Key equals key; an unknown key leaves the list unchanged.
            _groupChatTempUsers.RemoveAll(Function(g) g.Key = key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ClearAllTempGroupChatUser()
        Try
            _groupChatTempUsers.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Interface Functions"
    Public Function GetChatExtendsArg(cMaster As ChatMaster, cKey As String) As ExtendsChatArgs Implements IChatTabs.GetChatExtendsArg
        Try
            ' If the view call throws, the function returns Nothing.
            GetChatExtendsArg = IBROWSER_WINDOW_VIEW.GetChatExtendsArg(cMaster, cKey)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
#End Region

End Class
#Region "ChatTopIcons"
Class ChatTopIconsType
    Public Const ADD_USER As String = "AddUser"
    Public Const [NOTIFY] As String = "Notify"
    Public Const CHAT_EXIT As String = "Exit"
End Class
#End Region

#Region "Group Chat Temp User"
Class GroupChatTempUser
    Public Key As String

    Public OwnerID As Long

    Public IsRSSingleChat As Boolean

    Public RemoteServerID As Long

    Public Users As System.Collections.Generic.List(Of String)

    Public Sub New()
        ' Users starts empty so AddTempGroupChatUser can append names without a null check.
        Users = New List(Of String)
    End Sub
End Class
#End Region
