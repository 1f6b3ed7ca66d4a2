' Unpacks a downloaded zip of offline files into a folder beside it, then copies each top-level
' entry whose name holds "@D@" into the received-files area and records it. For each entry,
' GetOfflineFileInfo reads a description from a matching text file in the extract folder's "Info"
' subfolder. GetPath, CheckFilename and IsPathInsideFolder decide where the copy goes. SaveLog
' writes the database log unless that description asks for silent mode. The copy is also
' registered with the offline-file list, the chat room or group helpers and the message-file
' collection. Afterwards the extract folder and the zip are deleted, and RequestViewLog raises the
' finished-download event whatever the outcome.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.Common
Imports OM.File
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports MessageGroup = OM.Packet.protocol.client.Message

Public Class DownloadOfflineFileHelper
    ''' <summary>
    ''' Entries are handled one at a time, each in its own Try, so a failing entry is logged and the
    ''' loop moves on. An exception outside that loop skips the deletion of the zip and the extract
    ''' folder. The Finally still raises the view request, even after an early Exit Sub.
    ''' </summary>
    Public Shared Sub ProcessDownloadOfflineFile(downloadFile As String)
        Try
            If Not File.Exists(downloadFile) Then Exit Sub
            Dim fZipper As New FastZip()
            ' The extract folder is the zip's path without its extension, so "C:\dl\abc.zip"
            ' extracts to "C:\dl\abc".
            Dim extractPath As String = Path.Combine(Path.GetDirectoryName(downloadFile), Path.GetFileNameWithoutExtension(downloadFile))
            SetICSharpCodeDefaultCodePage()
            ' Existing files in the extract folder are overwritten, and the final True restores
            ' each entry's stored timestamp.
            fZipper.ExtractZip(downloadFile, extractPath, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

            If Not Directory.Exists(extractPath) Then Exit Sub
            Dim dirInfo As New System.IO.DirectoryInfo(extractPath)
            ' Only the top level is listed, so the description files in the "Info" subfolder are
            ' never treated as entries themselves.
            Dim allFiles As System.IO.FileInfo() = dirInfo.GetFiles("*.*")
            If allFiles.Length = 0 Then Exit Sub

            For Each actualFile In allFiles
                Try
                    If Not IO.File.Exists(actualFile.FullName) Then Continue For
                    ' The open stream is used only to pass the file's length to SaveLog.
                    Using fStream As IO.FileStream = actualFile.OpenRead()
                        Dim allUserChats As String() = Split(actualFile.Name, "@D@")
                        ' Without its description the file is still saved, in this month's folder,
                        ' and not logged (silent mode), as its sender is unknown.
                        Dim offlineInfo = If(GetOfflineFileInfo(actualFile.FullName), New OfflineFileInfo With {.IsSilentMode = True, .CreatedTime = OM.Packet.util.Time.ISO_8601Date(Now)})
                        If allUserChats.Length > 1 Then
                            'Filename based on createdDate
                            Dim createdDate As DateTime = StringHelper.UTCFormatDate(offlineInfo.CreatedTime).ToLocalTime
                            Dim folderPath As String = GetPath(offlineInfo.CustomFolder, createdDate)
                            ' CheckFilename returns only a free file name, not a path, so the path
                            ' is built again below.
                            Dim name As String = CheckFilename(Path.Combine(folderPath, allUserChats(1)))
                            Dim saveName As String = Path.Combine(folderPath, name)
                            ' A saved name that resolves outside the target folder skips the
                            ' entry; "..\a.txt" would be one example.
                            If Not IsPathInsideFolder(folderPath, saveName) Then Continue For
                            CreateDir(folderPath)
                            ' No overwrite flag is needed, because CheckFilename has already
                            ' picked a name that is not taken.
                            File.Copy(actualFile.FullName, saveName)
                            Dim senderJid As Jid = New Jid(String.Format("{0}/{1}", offlineInfo.FromKey, offlineInfo.FromResource))
                            Dim chatKey = senderJid.Bare
                            OFFLINE_FILE_LIST.Add(offlineInfo.OrginalHash)
                            'Save UserLog
                            If offlineInfo.IsChatRoom Then
                                NewMessageChatroomHelper.AddChatroom(chatKey)
                            ElseIf chatKey.ToString().Contains("conference.") Then
                                NewGroupChatHelper.AddGroup(chatKey)
                                If Not CHATLOG_SAVE Then
                                    ChatLogHelper.AddUserLog(ParseFileMessageIQ(senderJid, offlineInfo.OrginalHash, name, createdDate))
                                End If
                            End If
                            ' The mapping from message ID to old and new names lets a file renamed
                            ' by CheckFilename still be found by its message.
                            If Not String.IsNullOrEmpty(offlineInfo.MessageID) Then
                                Dim mfInfo As New MessageFileInfo
                                mfInfo.FilePath = folderPath
                                mfInfo.OldFilename = allUserChats(1)
                                mfInfo.NewFilename = name
                                MessageFileCollection.Add(offlineInfo.MessageID, mfInfo)
                            End If
                            ' Files arriving this way are always logged as unread.
                            SaveLog(saveName, senderJid, ExClient.Client.MyJid, fStream.Length, offlineInfo.IsSilentMode, offlineInfo.IsChatRoom, offlineInfo.OrginalHash, createdDate, offlineInfo.FileDescription, True, offlineInfo.ReplyMessageID)
                        End If
                    End Using
                Catch ex As Exception
                    LogData(ex)
                End Try
            Next

            ' This removes the description files and any skipped entries along with the folder.
            Directory.Delete(extractPath, True)
            File.Delete(downloadFile)
        Catch ex As Exception
            LogData(ex)
        Finally
            RequestViewLog()
        End Try
    End Sub

    ''' <summary>
    ''' Silent mode returns before anything is written. In the group branch the group key and the
    ''' display name come from whichever JID contains "conference.". In the one-to-one branch the
    ''' sender's user ID is logged instead.
    ''' </summary>
    Private Shared Sub SaveLog(fullPath As String, fromJid As Jid, toJid As Jid, Optional fileLength As Long = 0, Optional isSilentMode As Boolean = False, Optional isChatRoom As Boolean = False, Optional saveHash As String = "", Optional createdTime As DateTime = #1/1/1900#, Optional fileDescription As String = "", Optional isUnread As Boolean = False, Optional replyMessageID As String = "")
        Try
            If isSilentMode Then Exit Sub
            Dim isGroupChat As Boolean
            Dim fromUserId As Long
            Dim groupKey As String = String.Empty
            Dim groupName As String = String.Empty
            Dim fType As String = CStr(FileType.Transferred)
            Dim message As String = "file received"
            Dim hasSaveLog As Boolean = True
            Dim extraInfo As String
            If fromJid.ToString().Contains("conference.") OrElse toJid.ToString().Contains("conference.") Then
                isGroupChat = True
                ' If the sender is the conference, the group name comes from the resource part of
                ' the sender's JID. For chat rooms, a user found by that resource supplies the
                ' name instead; otherwise the resource itself is used.
                If fromJid.ToString().Contains("conference.") Then
                    groupKey = fromJid.BareJid.ToString
                    Dim resource As String = fromJid.Resource
                    If isChatRoom Then
                        Dim usrInfo As OM.User.UserInfo = Nothing
                        If resource Is Nothing Then resource = String.Empty
                        If Not String.IsNullOrEmpty(resource) Then usrInfo = OM.User.UserServices.GetUser(UserID(resource))
                        If usrInfo IsNot Nothing Then
                            groupName = usrInfo.Name
                        Else
                            groupName = resource
                        End If
                    Else
                        groupName = resource
                    End If
                Else
                    groupKey = toJid.BareJid.ToString
                    groupName = OM.User.UserServices.GetUser(fromJid.User).Name
                End If
            End If
            If Not isGroupChat Then
                fromUserId = fromJid.User
            End If
            Dim imgWidth As Long = 0
            Dim imgHeight As Long = 0
            ' Width and height are measured only for jpg, jpeg, gif, png and bmp files. Every
            ' other file keeps 0 for both.
            If IsValidImageExtension(fullPath) Then
                GetImageFileSize(fullPath, imgWidth, imgHeight)
            End If
            ' The default argument #1/1/1900# acts as "no time given" and is replaced with the
            ' current time.
            If createdTime.Year <= 1900 Then
                createdTime = Now
            End If
            If isGroupChat Then
                DBHelper.SaveGroupFileLog(createdTime, groupKey, CType(fType, FileType), groupName, Path.GetFileName(fullPath), fullPath, CStr(fileLength), message, saveHash, 1, isChatRoom, hasSaveLog, imgWidth, imgHeight, extraInfo, isUnread, fileDescription, "", False, 0, replyMessageID)
            Else
                Dim uinfo = OM.User.UserServices.GetUser(toJid.User)
                Dim toUserName As String = String.Empty
                ' If the receiving user can't be found, the log gets an empty receiver name rather
                ' than failing.
                If uinfo IsNot Nothing Then
                    toUserName = uinfo.Name
                End If
                DBHelper.SaveFileLog(createdTime, fromUserId, CType(fType, FileType), toUserName, OM.User.UserServices.GetUser(fromJid.User).Name, Path.GetFileName(fullPath), fullPath, CStr(fileLength), message, saveHash, hasSaveLog, imgWidth, imgHeight, isUnread, extraInfo, fileDescription, "", False, 0, replyMessageID)
            End If
        Catch ex As Exception
            LogData("File Transfer-SaveLog", ex)
        End Try
    End Sub

    ''' <summary>The name the file can be saved under in its folder: its own, or "name (n).ext" when that is taken.</summary>
    Private Shared Function CheckFilename(fullPath As String) As String
        Dim folder As String = Path.GetDirectoryName(fullPath)
        Dim name As String = Path.GetFileName(fullPath)
        Dim n As Integer = 1
        While File.Exists(Path.Combine(folder, name))
            ' The counter is tried until a name is free: with "a.txt" and "a (1).txt" taken, the
            ' result is "a (2).txt".
            name = String.Format("{0} ({1}){2}", Path.GetFileNameWithoutExtension(fullPath), n, Path.GetExtension(fullPath))
            n += 1
        End While
        Return name
    End Function

    Private Shared Function GetOfflineFileInfo(fileName As String) As OfflineFileInfo
        Try
            Dim infoPath As String = Path.Combine(Path.GetDirectoryName(fileName), "Info", String.Format("{0}.txt", Path.GetFileNameWithoutExtension(fileName)))
            If Not File.Exists(infoPath) Then Return Nothing
            Dim parts As String() = Split(File.ReadAllText(infoPath), "@D@")
            If parts.Length = 1 Then Return Nothing
            Dim oFileInfo As New OfflineFileInfo
            ' The description file's creation time is the default created time. A tenth field,
            ' when present, overrides it.
            Dim cTime = File.GetCreationTime(infoPath)
            Dim totalLength As Int16 = parts.Length
            oFileInfo.FromKey = parts(0)
            oFileInfo.FromResource = parts(1)
            oFileInfo.FromDisplayname = parts(2)
            ' The flag fields are converted from text such as "True" or "False". Other text throws
            ' and is caught below.
            oFileInfo.IsSilentMode = parts(3)
            oFileInfo.CustomFolder = parts(4)
            oFileInfo.MessageID = parts(5)
            oFileInfo.IsChatRoom = parts(6)
            oFileInfo.EncKey = parts(7)
            oFileInfo.CreatedTime = OM.Packet.util.Time.ISO_8601Date(cTime)
            If totalLength > 8 Then
                oFileInfo.OrginalHash = parts(8)
                oFileInfo.IsRetryFile = parts(9)
                If totalLength > 10 Then
                    oFileInfo.CreatedTime = parts(10)
                    If totalLength > 11 Then
                        oFileInfo.FileDescription = parts(11)
                        If totalLength > 12 Then
                            oFileInfo.ReplyMessageID = parts(12)
                        End If
                    End If
                End If
            End If
            Return oFileInfo
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A custom folder is used only if it resolves inside FILE_PATH. Otherwise files go to
    ''' "Received Files" under a six-digit folder made of the year and the two-digit month of the
    ''' created time.
    ''' </summary>
    Private Shared Function GetPath(customFolder As String, Optional createdTime As DateTime = #1/1/1900#) As String
        Dim logPath As String = Path.Combine(FILE_PATH, "Received Files")
        If Not String.IsNullOrEmpty(customFolder) AndAlso IsPathInsideFolder(FILE_PATH, Path.Combine(FILE_PATH, customFolder)) Then
            logPath = Path.Combine(FILE_PATH, customFolder)
        Else
            logPath = Path.Combine(logPath, createdTime.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture))
        End If
        Return logPath
    End Function

    ''' <summary>
    ''' Both paths are made absolute, trailing separators are trimmed and exactly one is added back.
    ''' This keeps "C:\f" from matching "C:\fx". The prefix test ignores case, and a path equal to
    ''' the base counts as inside. For example, "C:\f\..\g" becomes "C:\g\", which does not start
    ''' with "C:\f\", so the result is False.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(basePath As String, candidatePath As String) As Boolean
        Dim separators As Char() = {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}
        ' Combining with "." lets a Nothing base resolve to the current directory instead of
        ' throwing.
        Dim fullBase As String = Path.GetFullPath(Path.Combine(If(basePath, String.Empty), ".")).TrimEnd(separators) & Path.DirectorySeparatorChar
        Dim fullCandidate As String = Path.GetFullPath(candidatePath).TrimEnd(separators) & Path.DirectorySeparatorChar
        Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Any load error is swallowed, leaving the caller's width and height unchanged (0 from
    ''' SaveLog). Disposing the bitmap releases the file.
    ''' </summary>
    Private Shared Sub GetImageFileSize(fullPath As String, ByRef width As Long, ByRef height As Long)
        Try
            Using img = New Bitmap(fullPath)
                width = img.Width
                height = img.Height
            End Using
        Catch ex As Exception

        End Try

    End Sub

    Private Shared Function IsValidImageExtension(filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) OrElse Not System.IO.Path.HasExtension(filePath) Then Return False
            Dim validExtensions As String() = {"jpg", "jpeg", "gif", "png", "bmp"}
            ' HasExtension guarantees a character after the dot. The comparison ignores case, so
            ' "a.JPG" gives "jpg" and matches.
            Dim ext As String = IO.Path.GetExtension(filePath).Substring(1).ToLower()
            Return validExtensions.Contains(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds a received ("R") group-chat file entry: the sender's bare JID is the group key, its
    ''' resource is the sender name, the hash is the message ID and the saved file name is the
    ''' message text.
    ''' </summary>
    Private Shared Function ParseFileMessageIQ(fJid As Jid, hash As String, fName As String, createdTime As DateTime) As OM.OMDB.DTO.UserLog
        Dim userLog As OM.OMDB.DTO.UserLog = Nothing
        Try
            userLog = New OM.OMDB.DTO.UserLog With {
                .Type = "R",
                .CreatedTime = createdTime,
                .GroupChatKey = fJid.Bare,
                .MessageID = hash,
                .FromName = fJid.Resource,
                .Message = fName,
                .IsGroupChat = True,
                .IsChatRoom = False,
                .IsFile = True
            }
        Catch ex As Exception
            LogData(ex)
        End Try
        Return userLog
    End Function

    ''' <summary>
    ''' The message is addressed to the user's own JID with attributes mt 5 and cmd 43. It is not
    ''' sent through the client; it is only handed to the finished-download event.
    ''' </summary>
    Private Shared Sub RequestViewLog()
        Try
            Dim msg As New MessageGroup With {.Type = MessageType.get}
            msg.To = ExClient.Client.MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 43)
            EventHandlers.RaiseFinishedDownloadFile(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Holds one parsed description file. CreatedTime stays an ISO 8601 string until
''' ProcessDownloadOfflineFile converts it.
''' </summary>
Friend Class OfflineFileInfo

    Public FromKey As String
    Public FromResource As String
    Public FromDisplayname As String
    Public IsSilentMode As Boolean
    Public CustomFolder As String
    Public MessageID As String
    Public SIID As String
    Public IsChatRoom As Boolean
    Public EncKey As String
    Public Filename As String
    Public CreatedTime As String
    Public OrginalHash As String
    Public IsRetryFile As Boolean
    Public FileDescription As String
    Public ReplyMessageID As String
End Class
