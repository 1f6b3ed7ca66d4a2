Imports OM.Common
Imports OM.OMDB.DTO

''' <summary>
''' Writes the log rows of files that reach the client outside a chat window (files received while
''' offline): one row per file in the month's log table, for a single chat or a group chat / room.
''' </summary>
Friend NotInheritable Class DBHelper

    ''' <summary>A file of a single chat; userID is the other side.</summary>
    Public Shared Sub SaveFileLog(createdTime As Date, userID As Long, type As FileType, toName As String, fromName As String,
                                  fileName As String, filePath As String, fileSize As String, fileMode As String, messageID As String,
                                  hasSaveLog As Boolean, imgWidth As Long, imgHeight As Long, isUnread As Boolean, extraInfo As String,
                                  fileDescription As String, msgFormat As String, isPluginFile As Boolean, remoteServerID As Long,
                                  replyMessageID As String)
        Try
            Dim log = NewFileLog(createdTime, type, fromName, fileName, filePath, fileSize, fileMode, messageID, imgWidth, imgHeight,
                                 isUnread, fileDescription, msgFormat, isPluginFile, remoteServerID, replyMessageID)
            log.UserID = userID
            log.ToName = toName
            Save(log, hasSaveLog, createdTime)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A file of a group chat or room (groupKey).</summary>
    Public Shared Sub SaveGroupFileLog(createdTime As Date, groupKey As String, type As FileType, fromName As String,
                                       fileName As String, filePath As String, fileSize As String, fileMode As String, messageID As String,
                                       isGroupChat As Boolean, isChatRoom As Boolean, hasSaveLog As Boolean, imgWidth As Long, imgHeight As Long,
                                       extraInfo As String, isUnread As Boolean, fileDescription As String, msgFormat As String,
                                       isPluginFile As Boolean, remoteServerID As Long, replyMessageID As String)
        Try
            Dim log = NewFileLog(createdTime, type, fromName, fileName, filePath, fileSize, fileMode, messageID, imgWidth, imgHeight,
                                 isUnread, fileDescription, msgFormat, isPluginFile, remoteServerID, replyMessageID)
            log.GroupChatKey = groupKey
            log.IsGroupChat = isGroupChat
            log.IsChatRoom = isChatRoom
            Save(log, hasSaveLog, createdTime)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function NewFileLog(createdTime As Date, type As FileType, fromName As String, fileName As String, filePath As String,
                                       fileSize As String, fileMode As String, messageID As String, imgWidth As Long, imgHeight As Long,
                                       isUnread As Boolean, fileDescription As String, msgFormat As String, isPluginFile As Boolean,
                                       remoteServerID As Long, replyMessageID As String) As UserLog
        Dim size As Long
        Long.TryParse(fileSize, size)
        Return New UserLog With {.MessageID = messageID, .CreatedTime = ToStandardDateString(createdTime),
            .Type = If(type = FileType.Send, "S", "R"), .FromName = fromName, .Message = fileName,
            .IsFile = True, .FileName = fileName, .FilePath = filePath, .FileSize = size, .FileMode = fileMode,
            .ImageWidth = CInt(imgWidth), .ImageHeight = CInt(imgHeight), .IsUnread = isUnread,
            .FileDescription = fileDescription, .MsgFormat = msgFormat, .IsPluginFile = isPluginFile,
            .RemoteServerID = remoteServerID, .ReplyMessageID = replyMessageID}
    End Function

    ''' <summary>Only when the row is to be kept and the user keeps a chat log.</summary>
    Private Shared Sub Save(log As UserLog, hasSaveLog As Boolean, createdTime As Date)
        If Not hasSaveLog OrElse Not CHATLOG_SAVE Then Exit Sub
        Modcommon.OMLOGDB.InsertUserLogTable(Modcommon.OMLOGDB.CTableName(createdTime), log)
    End Sub

End Class
