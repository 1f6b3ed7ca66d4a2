' Sends drive-sharing commands as chat messages addressed to the client's own JID, with the file
' key as the message ID and a JSON body of shared users who are all given role "R". The
' single-user overload sends dtype "addshareduser" with one JSON object, and the array overload
' sends "addnewsharedusers" with a JSON array. Any exception is logged and not rethrown.
Imports OM.Client
Imports OM.Common
Imports OM.Plugin
Imports OM.Packet.protocol.client
Imports Newtonsoft.Json
Public Class DriveActions
    Public Shared Sub AddDriveSharedUser(ByVal fileKey As String, userID As Long)
        Try
            Dim pkt As New OM.Packet.protocol.client.Message
            pkt.Id = fileKey
            ' The message goes to the sender's own JID, so the packet's attributes, not the
            ' recipient, tell the handler what to do.
            pkt.To = ExClient.Client().MyJid
            pkt.Type = MessageType.chat
            pkt.SetAttribute("mt", 5)
            pkt.SetAttribute("cmd", 124)
            pkt.SetAttribute("dtype", "addshareduser")
            pkt.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Drive"))
            Dim sharedUser = New SharedUser With {.UserID = userID, .Role = "R"}
            pkt.Body = JsonConvert.SerializeObject(sharedUser)
            ExClient.Client().Send(pkt)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddDriveSharedUser(ByVal fileKey As String, userIDs() As Long)
        Try
            Dim pkt As New OM.Packet.protocol.client.Message
            pkt.Id = fileKey
            pkt.To = ExClient.Client().MyJid
            pkt.Type = OM.Packet.protocol.client.MessageType.chat
            pkt.SetAttribute("mt", 5)
            pkt.SetAttribute("cmd", 124)
            pkt.SetAttribute("dtype", "addnewsharedusers")
            pkt.SetAttribute("pluginid", PluginServices.GetPluginID("OM.Drive"))
            ' An empty array still sends a body of "[]". A null array makes Select throw, and the
            ' catch below logs that.
            Dim listUser = userIDs.Select(Function(uid) New SharedUser With {.UserID = uid, .Role = "R"}).ToList
            pkt.Body = JsonConvert.SerializeObject(listUser)
            ExClient.Client().Send(pkt)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
