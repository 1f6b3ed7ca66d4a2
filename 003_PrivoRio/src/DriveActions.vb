Imports OM.Packet.protocol.client
Imports OM.Packet.protocol
Imports Newtonsoft.Json
Imports OM.Common.Func

''' <summary>
''' Sends drive messages about shared users.
''' </summary>
Public Class DriveActions
    ''' <summary>
    ''' Builds a drive message whose Id is the file key and sends it to the client's own JID. The
    ''' body is one user serialized as a JSON object. Exceptions are logged and not rethrown, so
    ''' callers get no failure signal.
    ''' </summary>
    Public Shared Sub AddDriveSharedUser(fileKey As String, userID As Long)
        Try

            Dim msg As New Message
            msg.Id = fileKey
            msg.To = ExClient.Client.MyJid
            msg.Type = MessageType.drive
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 124)
            msg.SetAttribute("dtype", "addshareduser")
            msg.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Drive"))

            Dim sharedUser As New SharedUser()
            sharedUser.UserID = userID
            ' Every user added through either overload gets the fixed role "R".
            sharedUser.Role = "R"

            msg.Body = JsonConvert.SerializeObject(sharedUser)
            ExClient.Client.Send(msg)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the same message as the single-user overload, but with dtype "addnewsharedusers" and a
    ''' JSON array body. An empty array sends "[]". A Nothing array throws inside Select and the
    ''' error is only logged.
    ''' </summary>
    Public Shared Sub AddDriveSharedUser(fileKey As String, userIDs As Long())
        Try

            Dim msg As New Message
            msg.Id = fileKey
            msg.To = ExClient.Client.MyJid
            msg.Type = MessageType.drive
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 124)
            msg.SetAttribute("dtype", "addnewsharedusers")
            msg.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Drive"))

            Dim sharedUsers As List(Of SharedUser) = userIDs.Select(Function(uid) New SharedUser() With {.UserID = uid, .Role = "R"}).ToList()
            msg.Body = JsonConvert.SerializeObject(sharedUsers)
            ExClient.Client.Send(msg)

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
End Class
