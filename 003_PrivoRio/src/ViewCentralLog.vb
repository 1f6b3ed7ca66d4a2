' Loads a user's central chat logs for a date range into the log viewer form. It prefers monthly
' CSV files cached under a per-user folder in the temp path and otherwise asks DownloadLogsHelper
' to fetch them. The constructor stores the search settings and registers ProcessDownloadLogs as
' the download callback. It then either processes the cached files at once or sends the download
' request. The callback moves downloaded files into the cache folder and passes them on.
' ProcessFiles parses each file with ConvertFileToList and sends the merged messages to one of two
' form methods, depending on whether all days are searched.
Imports OM
Imports OM.IM
Imports System.IO
Imports OML.Ultility.String
Imports OM.OMDB.DTO
Imports OM.Common
Imports OM.Packet
Imports OM.User

Public Class ViewCentralLog
    Private _frmViewLog As frmViewLog
    Private _startDate As DateTime
    Private _endDate As DateTime
    Private _userID As Integer
    Private _isInsertMessage As Boolean
    Private _chatRoomKey As String
    Private _isAppendMessage As Boolean
    Private _isUnlimitSearch As Boolean
    Private _monthCnt As Short
    Private _firstMessageID As String
    Private _isAllSearch As Boolean

    ''' <summary>
    ''' Cached files sit under this root as &lt;userID&gt;\yyyyMM.csv, the layout the constructor
    ''' checks.
    ''' </summary>
    Public Shared ReadOnly Property CentralRootPath()
        Get
            Return Path.Combine(TEMP_PATH, "DownloadCentralLogs")
        End Get
    End Property

    ''' <summary>
    ''' _userID keeps the argument as passed, while the local userID is replaced by the current
    ''' user's ID when it is zero or less, so the cache folder names that user but the form still
    ''' receives 0.
    ''' </summary>
    Public Sub New(frmView As frmViewLog, startDate As DateTime, endDate As DateTime, Optional userID As Integer = 0, Optional isInsertMessage As Boolean = False, Optional chatRoomKey As String = "", Optional isAppendMessage As Boolean = False, Optional isUnlimitSearch As Boolean = False, Optional monthCnt As Short = 0, Optional firstMessageID As String = "", Optional isAllSearch As Boolean = False)
        Try
            Dim logType As Short = -1
            _frmViewLog = frmView : _startDate = startDate : _endDate = endDate : _userID = userID : _isInsertMessage = isInsertMessage : _chatRoomKey = chatRoomKey : _isAppendMessage = isAppendMessage
            _isUnlimitSearch = isUnlimitSearch : _monthCnt = monthCnt : _firstMessageID = firstMessageID : _isAllSearch = isAllSearch
            ' Registered before either branch, so a download started below reports back to this
            ' instance; the shared property holds only the latest registration.
            DownloadLogsHelper.DownloadCentralLogsDelegateFunction = AddressOf ProcessDownloadLogs
            Dim jKey As Jid = Nothing
            Dim fromName As String = UserServices.GetCurrentUser.Name
            If userID > 0 Then
                Dim fromUser As LUser = UserCollection.GetUser(userID)
                If Not fromUser Is Nothing Then
                    jKey = fromUser.JKey
                    fromName = fromUser.Name
                End If
            Else
                userID = UserServices.GetCurrentUser.UserId
            End If

            'Check Critical Circumstances
            Dim isSameScope As Boolean = True
            If startDate < Now.Date Then
                If endDate < Now.Date Then
                    isSameScope = False
                End If
            End If
            Dim tableMonth As String = OMLOGDB.CTableName(startDate)
            ' The cache is tried only when both dates fall before today, or when both dates give
            ' the same CTableName value and it differs from the value for Now; a range reaching
            ' into the current period otherwise always downloads.
            If Not isSameScope OrElse (tableMonth = OMLOGDB.CTableName(endDate) AndAlso tableMonth <> OMLOGDB.CTableName(Now)) Then
                Dim currentMonth As DateTime = startDate
                Dim filePath As String
                Dim shouldDownLoad As Boolean = True
                Dim allFiles As New List(Of FileInfo)
                ' Walks month by month through the range, including the end month: a start on the
                ' 15th of one month and an end on the 2nd of the month two later gives DateDiff
                ' values 2, 1, 0, so three files are checked. One missing file abandons the cache
                ' and falls through to a full download.
                While DateDiff(DateInterval.Month, currentMonth.Date, endDate.Date) >= 0
                    filePath = IO.Path.Combine(CentralRootPath, userID, String.Format("{0}.csv", currentMonth.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture)))
                    If File.Exists(filePath) = False Then
                        shouldDownLoad = False
                        Exit While
                    Else
                        allFiles.Add(New FileInfo(filePath))
                    End If
                    currentMonth = currentMonth.AddMonths(1)
                End While
                If shouldDownLoad Then
                    ' The cached path always reports 1 as the remaining file count, and Exit Sub
                    ' skips the download request.
                    ProcessFiles(allFiles.ToArray, fromName, 1)
                    Exit Sub
                End If
            End If
            ' jKey is still Nothing when no user ID was given or the user is not in the
            ' collection.
            DownloadLogsHelper.RequestDownloadLogs(logType, , , , True, jKey, startDate, endDate, frmView.SearchMsg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Sub ProcessDownloadLogs(dir As String, fromJid As Jid, reminaingFilesCount As Short)
        Try
            ' The cache folder is created before the directory check, so it exists even when
            ' nothing was downloaded.
            Dim userPathRoot As String = Path.Combine(CentralRootPath, UserID(fromJid))
            Func.CreateDir(userPathRoot)

            'Check Critical Circumstance
            If Not Directory.Exists(dir) Then Exit Sub

            Dim allFiles() As FileInfo = DownloadLogsHelper.GetLogFiles(dir)

            Dim newPath As String
            Dim newFiles As New List(Of FileInfo)
            For Each f As FileInfo In allFiles
                newPath = Path.Combine(userPathRoot, f.Name)
                ' Deleting first lets the move replace an older cached copy, since FileInfo.MoveTo
                ' fails when the target already exists; the new FileInfo objects point at the
                ' moved locations.
                File.Delete(newPath)
                f.MoveTo(newPath)
                newFiles.Add(New FileInfo(newPath))
            Next
            allFiles = newFiles.ToArray

            If Not allFiles Is Nothing AndAlso allFiles.Count > 0 Then
                Dim fromUser As LUser = UserCollection.GetUser(UserID(fromJid))
                ' The client display name is used when the sender is not in the user collection.
                Dim fromName As String = ExClient.Client.Displayname
                If Not fromUser Is Nothing Then
                    fromName = fromUser.Name
                End If

                ProcessFiles(allFiles, fromName, reminaingFilesCount)
            End If
            ' The download directory is removed after processing, including when it held no files.
            Func.DeleteDir(dir)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub ProcessFiles(allFiles() As FileInfo, fromName As String, reminaingFilesCount As Short)
        Try
            Dim allMessages As New List(Of UserViewLog)
            For Each f As FileInfo In allFiles
                Dim fileMessages As List(Of UserViewLog) = ConvertFileToList(f.FullName, fromName, _isAllSearch, _startDate, _endDate)
                If Not fileMessages Is Nothing Then allMessages.AddRange(fileMessages)
            Next
            ' Files are parsed before this check, so if the form closed in the meantime the
            ' results are simply dropped.
            If _frmViewLog.IsDisposed Then Exit Sub
            If _isAllSearch Then
                If allFiles.Length > 0 Then
                    ' For all-days searches the last file's name, with any "X" removed, gives the
                    ' year from its first four characters and the month from its last two.
                    ' _monthCnt becomes the number of months from that month to the current one,
                    ' e.g. 3 for a file three months back. An unparsable name leaves 0 values, the
                    ' DateTime constructor throws, and the form is not updated.
                    Dim monthNameAndType As String = Replace(IO.Path.GetFileNameWithoutExtension(allFiles(allFiles.Length - 1).Name), "X", String.Empty)
                    Dim m As String = Right(monthNameAndType, 2)
                    Dim mm As Short
                    Integer.TryParse(m, mm)
                    Dim y As String = Left(monthNameAndType, 4)
                    Dim yy As Short
                    Integer.TryParse(y, yy)

                    Dim mDate As New DateTime(yy, mm, 1)
                    Dim mCurrent As New DateTime(Now.Year, Now.Month, 1)
                    Dim mCount As Short = CType(DateDiff(DateInterval.Month, mDate, mCurrent), Short)

                    _monthCnt = mCount
                End If
                _frmViewLog.ThreadShowCentralLogforAllDaysWithoutSearchValue(allMessages, _userID, _monthCnt, _firstMessageID, _chatRoomKey, reminaingFilesCount)
            Else
                _frmViewLog.ThreadShowCentralLogforDays(allMessages, _startDate, _endDate, _userID, _isInsertMessage, , _isAppendMessage, _isUnlimitSearch)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The 1900 defaults mean no range; filtering applies only when both dates are later than 1900
    ''' and isAllSearch is False. A missing file returns an empty list, while an exception returns
    ''' Nothing, which ProcessFiles skips.
    ''' </summary>
    Public Shared Function ConvertFileToList(filaName As String, fromName As String, Optional isAllSearch As Boolean = False, Optional startDate As DateTime = #1/1/1900#, Optional endDate As DateTime = #1/1/1900#) As List(Of UserViewLog)
        Try
            Dim allMsgs As New List(Of UserViewLog)
            If Not File.Exists(filaName) Then Return allMsgs

            Using sr As New StreamReader(filaName)
                Dim textLine As String = String.Empty : Dim isInRange As Boolean = False
                If startDate.Year > 1900 AndAlso endDate.Year > 1900 Then
                    isInRange = True
                End If
                While DownloadLogsHelper.InlineAssignHelper(textLine, sr.ReadLine) IsNot Nothing
                    If Not String.IsNullOrEmpty(textLine) Then
                        ' Field 0 holds the message time, converted to local time for the range
                        ' check.
                        Dim textArr() As String = textLine.Split(",")

                        'Check Date
                        If Not isAllSearch Then
                            If isInRange Then
                                Dim msgDate As Date = DownloadLogsHelper.ConvertToLocalTime(textArr(0)).Date
                                If msgDate < startDate Then Continue While
                                ' Lines before startDate are skipped, but the first line after
                                ' endDate stops reading, which relies on the file being in
                                ' ascending time order.
                                If msgDate > endDate Then Exit While
                            End If
                        End If

                        Dim user As UserLog = DownloadLogsHelper.LineToUserLog(textArr, fromName)
                        If Not user Is Nothing Then
                            ' Every parsed entry gets IsAcknowledgement set to False, and empty
                            ' flags and descriptions are given False and empty values, so
                            ' consumers never see Nothing in them.
                            user.IsAcknowledgement = False
                            If user.IsChatRoom Is Nothing Then user.IsChatRoom = False
                            If user.IsMail Is Nothing Then user.IsMail = False
                            If user.IsAnnouncement Is Nothing Then user.IsAnnouncement = False
                            If user.IsFile Is Nothing Then user.IsFile = False
                            If user.FileDescription Is Nothing Then user.FileDescription = String.Empty
                            allMsgs.Add(user)
                        End If
                    End If
                End While
                Return allMsgs
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
End Class
Public Class ViewLogDownloadFileHelper
    ''' <summary>
    ''' AddFile ignores hashes already present; unlike the other members, ClearAll has no exception
    ''' handling.
    ''' </summary>
    Private Shared _downloadFilesHash As New List(Of String)
    Public Shared Function CheckFileExists(hash As String) As Boolean
        Try
            Return _downloadFilesHash.Contains(hash)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
    Public Shared Sub RemoveFile(hash As String)
        Try
            _downloadFilesHash.Remove(hash)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub AddFile(hash As String)
        Try
            'Check Existing
            If CheckFileExists(hash) = False Then
                _downloadFilesHash.Add(hash)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub ClearAll()
        _downloadFilesHash.Clear()
    End Sub
End Class
