' Adds a delegate type to the partial form class for subs that take a room name and a room key.
Imports NAudio.Wave
Imports OM.ChatCommands
Imports OM.Common
Imports OM.Client
Imports OM.Plugin
Imports OM.User
Imports OM.DragDrop
Imports OM.RD
Imports OM.OMDB.ModuleDB
Imports OM.Packet.ModulePacket
Imports OM.FileOM.classXK
Imports OM.Presentation.Role
Partial Public Class frmUsers
    Inherits Form

#Region "User Controls"

    ''' <summary>
    ''' Any Sub with two String parameters, name first and key second, can be bound to this
    ''' delegate.
    ''' </summary>
    Public Delegate Sub DelegateDeleteChatRoom(roomName As String, roomKey As String)

#End Region

End Class
