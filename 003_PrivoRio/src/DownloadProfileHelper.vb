' Queues user IDs whose profile photos are wanted, asks the server for them and stores the photos
' that come back as a zip. AddUser adds an ID to _users and schedules the "DOWNLOADUSERPROFILE"
' task that calls RequestDownloadUserProfile. That request moves the queued IDs into _tempUsers,
' sends them and empties _users. ProcessDownloadProfile later unpacks the zip, and ProcessFiles
' writes the photos only for IDs still in _tempUsers, removing them once done. Both lists are
' shared static state for this whole flow.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.Common
Imports Packet = OM.Packet.protocol.client

Public Class DownloadProfileHelper
    Private Shared _users As New List(Of Long)
    Private Shared _tempUsers As New List(Of Long)
    ''' <summary>
    ''' If an exception occurs, no value is returned, so the result is False.
    ''' </summary>
    Public Shared Function CheckUserExists(uID As Long) As Boolean
        Try
            Return _users.Contains(uID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    Public Shared Sub RemoveUser(uID As Long)
        Try
            _users.Remove(uID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    'remove processed user
    Public Shared Sub RemoveTempUsers(uIDs As Long())
        Try
            _tempUsers.RemoveAll(Function(u As Long) uIDs.Contains(u))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' After a request, RequestDownloadUserProfile passes False so the IDs awaiting a response stay
    ''' in _tempUsers.
    ''' </summary>
    Public Shared Sub ClearUsers(Optional tempUserAlso As Boolean = True)
        Try
            _users.Clear()
            If tempUserAlso Then _tempUsers.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub AddUser(uID As Long, Optional interval As Short = 5)
        Try
            If Not CheckUserExists(uID) Then
                _users.Add(uID)
            End If
            ' An interval of 0 is treated as the default of 5. The scheduled call sends all IDs
            ' queued by the time it runs, not just this one.
            If interval = 0 Then interval = 5
            ToDoIntervalTask.Add("DOWNLOADUSERPROFILE",
                Sub()
                    RequestDownloadUserProfile()
                End Sub, interval)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Besides returning a snapshot of the queue, this appends it to _tempUsers. Repeated calls
    ''' without a clear can leave the same ID there twice.
    ''' </summary>
    Public Shared Function GetUsers() As Long()
        _tempUsers.AddRange(_users)
        Return _users.ToArray()
    End Function
    ''' <summary>
    ''' With isAllUsers the body is "-1" and GetUsers is not called, so _tempUsers gains nothing.
    ''' Otherwise IDs 12 and 34 give the body "12,34".
    ''' </summary>
    Public Shared Sub RequestDownloadUserProfile(Optional isAllUsers As Boolean = False)
        Try
            Dim msg As New Packet.Message
            msg.Type = Packet.MessageType.get
            msg.From = ExClient.Client.MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 102) 'Download profile
            If isAllUsers Then
                msg.Body = "-1"
            Else
                msg.Body = String.Join(",", GetUsers())
            End If
            ClearUsers(False)
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub ProcessDownloadProfile(downloadFile As String)
        Try
            If Not File.Exists(downloadFile) Then Exit Sub
            Dim fZipper As New FastZip()
            Dim extractPath As String = Path.Combine(Path.GetDirectoryName(downloadFile), Path.GetFileNameWithoutExtension(downloadFile))
            SetICSharpCodeDefaultCodePage()
            fZipper.ExtractZip(downloadFile, extractPath, FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

            If Not Directory.Exists(extractPath) Then Exit Sub
            Dim allFiles As System.IO.FileInfo() = GetLogFiles(extractPath)

            If allFiles IsNot Nothing AndAlso allFiles.Count > 0 Then
                ProcessFiles(allFiles)
            End If
            ' Pending window messages are processed before the zip and extract folder are deleted.
            System.Windows.Forms.Application.DoEvents()
            DeleteFile(downloadFile)
            Directory.Delete(extractPath, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    'Save each Photo as DTO and resize
    Private Shared Sub ProcessFiles(allFiles As System.IO.FileInfo())
        Try
            ' With no pending IDs nothing is saved. The caller still deletes the downloaded
            ' photos.
            If _tempUsers Is Nothing OrElse _tempUsers.Count = 0 Then Exit Sub
            Dim uIDs = _tempUsers.ToArray()
            Dim allPhotos As OM.OMDB.DTO.Photo() = Modcommon.OMDB.GetPhotos(uIDs)
            Dim grpPhotos = allPhotos.GroupBy(Function(p) p.ServerUserID).ToDictionary(Function(g) g.Key, Function(g) g.First())
            Dim photoList As New List(Of OM.OMDB.DTO.Photo)
            AM_NEW_USER = False
            For Each actualFile In allFiles
                ' Names are "<userId>_<photoKey>", so "42_abc.jpg" gives user 42 and key "abc". A
                ' non-numeric or zero ID skips the file.
                Dim fileName As String() = Split(Path.GetFileNameWithoutExtension(actualFile.Name), "_")
                Dim profileUserId As Long
                If Long.TryParse(fileName(0), profileUserId) AndAlso profileUserId <> 0 Then
                    Dim user As LUser = UserCollection.GetUser(profileUserId)
                    If user Is Nothing Then Continue For
                    Dim photoInfo As OM.OMDB.DTO.Photo = Nothing
                    grpPhotos.TryGetValue(profileUserId, photoInfo)
                    Dim photoKey As String
                    ' Key choice: with no stored photo, the user's PhotoKey is used, else the key
                    ' from the file name. With a stored photo whose key differs from the user's,
                    ' the old photo is deleted and the user's key is used.
                    If photoInfo Is Nothing Then
                        If Not String.IsNullOrEmpty(user.PhotoKey) Then
                            photoKey = user.PhotoKey
                        Else
                            If fileName.Length <= 1 Then Continue For
                            photoKey = fileName(1)
                        End If
                    Else
                        photoKey = photoInfo.PhotoKey
                        If Not photoKey.Equals(user.PhotoKey) Then
                            Actions.DeleteUserPhoto(photoKey)
                            photoKey = user.PhotoKey
                        End If
                    End If

                    If Not String.IsNullOrEmpty(photoKey) Then
                        Actions.DeleteUserPhoto(photoKey)
                        'Save as big image
                        Dim photoPath = GetProfileBigPath(photoKey)
                        Try
                            ' The full-size copy is written first because the small PROFILE_SIZE
                            ' square image in PROFILE_PATH is resized from it. A denied write
                            ' clears HAVE_USER_PROFILE_WRITE_PERMISSION. Either failure is logged,
                            ' and the DTO and photo event below still follow.
                            DeleteFile(photoPath)
                            System.IO.File.Copy(actualFile.FullName, photoPath)

                            'Save as smaller image
                            Dim smalImagePath As String = Path.Combine(PROFILE_PATH, photoKey)
                            DeleteFile(smalImagePath)
                            OM.Common.ImageHelper.Resize(photoPath, PROFILE_SIZE, PROFILE_SIZE, smalImagePath, False)
                        Catch ex As UnauthorizedAccessException
                            HAVE_USER_PROFILE_WRITE_PERMISSION = False
                            LogData(photoPath, ex)
                        Catch ex As Exception
                            LogData(photoPath, ex)
                        End Try

                        photoList.Add(Actions.GetDTOPhoto(user, user.UserId, photoKey, ""))
                        Dim photo As Image = GetUserPhotofromkey(photoKey, profileUserId)
                        EventHandlers.RaiseSetUserPhoto(profileUserId, photo)
                    End If
                End If
            Next

            If photoList.Count > 0 Then
                Modcommon.OMDB.AddPhotos(photoList)
            End If
            ' Only the IDs snapshotted before the loop are removed, so IDs queued meanwhile stay
            ' pending.
            RemoveTempUsers(uIDs)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists only the top level of the extract folder, with file names in descending order.
    ''' </summary>
    Private Shared Function GetLogFiles(logPath As String) As System.IO.FileInfo()

        Dim allFiles As String() = Directory.GetFiles(logPath, "*", System.IO.SearchOption.TopDirectoryOnly)
        Return (From f In allFiles
               Select fi = New FileInfo(f)
               Order By fi.Name Descending).ToArray

    End Function

End Class
