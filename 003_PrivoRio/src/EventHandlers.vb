' Gives shared events that act as an application-wide broadcast channel. Any code can subscribe
' and any code can call the matching Raise method. Each Raise method calls RaiseEvent inside a Try
' block and sends any exception to LogData, so callers never see handler errors. Handlers run
' synchronously on the raising thread. If one handler throws, the handlers after it are skipped
' for that raise. Because the events are Shared, a subscriber stays referenced until it removes
' its handler.
Imports OM.Packet.protocol.client
Imports OM.Common.Func

Public Class EventHandlers

    Public Delegate Sub SearchBoxFocusEventHandler(ByVal isAlt As Boolean, ByVal isControl As Boolean, ByVal isShift As Boolean, keyCode As Keys)
    Public Shared Event SearchBoxFocus As SearchBoxFocusEventHandler


    ''' <summary>
    ''' Set user/bot photoimage
    ''' </summary>
    Public Delegate Sub SetUserPhotoEventHandler(ByVal userID As Integer, ByVal img As Image)
    Public Shared Event SetUserPhoto As SetUserPhotoEventHandler

    Public Delegate Sub SetRoomPhotoEventHandler(ByVal roomKey As String, ByVal img As Image, ByVal path As String)
    Public Shared Event SetRoomPhoto As SetRoomPhotoEventHandler

    Public Delegate Sub SetWallNotificationCountEventHandler(ByVal wallArg As WallNotificationCountArgs)
    Public Shared Event SetWallNotificationCount As SetWallNotificationCountEventHandler

    Public Delegate Sub FinishedDownloadFileEventHandler(m As Message)
    Public Shared Event FinishedDownloadFile As FinishedDownloadFileEventHandler

    ''' <summary>
    ''' The event is declared before its delegate type, which Visual Basic allows within a class.
    ''' </summary>
    Public Shared Event MonitorChanged As MonitorChangedEventHandler
    Public Delegate Sub MonitorChangedEventHandler(ByVal workingSize As Drawing.Size)

    Public Delegate Sub SetUserLeavesEventHandler(ByVal userIDs As List(Of Long))
    Public Shared Event SetUserLeaves As SetUserLeavesEventHandler

    Public Delegate Sub SetUserLeaveEventHandler(ByVal userID As Long)
    Public Shared Event SetUserLeave As SetUserLeaveEventHandler

    Public Delegate Sub CustomizeReactEmojisChangedEventHandler()
    Public Shared Event CustomizeReactEmojisChanged As CustomizeReactEmojisChangedEventHandler


    ''' <summary>
    ''' Raising an event with no subscribers does nothing, so this is harmless before any form has
    ''' attached.
    ''' </summary>
    Public Shared Sub RaiseSearchBoxFocus(isAlt As Boolean, isControl As Boolean, isShift As Boolean, keyCode As Keys)
        Try


            RaiseEvent SearchBoxFocus(isAlt, isControl, isShift, keyCode)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub




    Public Shared Sub RaiseSetUserPhoto(userID As Integer, img As Image)
        Try


            ' userID is an Integer here, while the leave events below carry Long IDs, so callers
            ' may need to convert.
            RaiseEvent SetUserPhoto(userID, img)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub RaiseSetRoomPhoto(roomKey As String, img As Image, path As String)
        Try


            ' The image and path go to handlers as given; the event does not keep them.
            RaiseEvent SetRoomPhoto(roomKey, img, path)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub RaiseWallNotificationCount(wallArg As WallNotificationCountArgs)
        Try


            RaiseEvent SetWallNotificationCount(wallArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseFinishedDownloadFile(m As Message)
        Try

            RaiseEvent FinishedDownloadFile(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseMonitorChanged(workingSize As Drawing.Size)
        Try

            RaiseEvent MonitorChanged(workingSize)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Shared Sub RaiseSetUserLeaves(userIDs As List(Of Long))
        Try

            ' The whole list goes to each handler in one call, so handlers see the same list
            ' instance.
            RaiseEvent SetUserLeaves(userIDs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RaiseSetUserLeave(userID As Long)
        Try

            ' This is the single-user form of SetUserLeaves; the two events are raised
            ' independently and neither calls the other.
            RaiseEvent SetUserLeave(userID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub



    Public Shared Sub RaiseCustomizeReactEmojisChanged()
        Try

            ' There are no arguments; handlers must read the current reaction settings themselves.
            RaiseEvent CustomizeReactEmojisChanged()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
