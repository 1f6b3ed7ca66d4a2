' Drives the import of message history from the server: it sends the request, unpacks the returned
' zip, parses its files into the local log database and mirrors progress on the DownloadLogs form.
' All state is Shared: the form reference, the file worker, a cancel flag polled by every parsing
' loop, the current status, and progress counters that outlive the form so a reopened form can
' show them. RequestDownloadLogs starts a cycle. The reply arrives either at ResponseDownloadLogs
' when there are no logs, or as a zip path at ProcessDownloadLogs. That method hands central-log
' and report requests elsewhere and otherwise runs ProcessFiles over each group of files.
Imports System.IO
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.Packet
Imports OM.OMDB
Imports OM.OMDB.DTO

Public Class DownloadLogsHelper
    ''' <summary>
    ''' The single form instance; Nothing or disposed means no form is open, and
    ''' ShowDownloadLogsForm rebuilds it on demand.
    ''' </summary>
    Private Shared _fDownloadLogs As DownloadLogs
    ''' <summary>
    ''' Used only by CancelDownloadLogs, and only while the status is StartLogDownload.
    ''' </summary>
    Private Shared _fDownloadLogsFileWorker As DownloadLogsFileWorker
    ''' <summary>
    ''' Polled by ProcessFiles, every parser loop and the room-folder loop; once True, each stops at
    ''' its next check.
    ''' </summary>
    Private Shared _isCancel As Boolean
    Private Shared _downloadLogStatusEnum As DownloadLogStatusEnum
    ''' <summary>
    ''' Progress is kept apart from the form so that a newly opened form can be brought up to date.
    ''' </summary>
    Private Shared _progress As Long
    ''' <summary>
    ''' Maximum for the progress bar: 100 after a reset or a download-phase status, and the total
    ''' file count while processing.
    ''' </summary>
    Private Shared _progressMaxValue As Int16
    ''' <summary>
    ''' Set from outside; when present it receives extracted central-log folders instead of their
    ''' being imported here.
    ''' </summary>
    Public Shared DownloadCentralLogsDelegateFunction As DownloadCentralLogsDelegate
    Public Delegate Sub DownloadCentralLogsDelegate(ByVal dir As String, ByVal fromJid As OM.Packet.Jid, ByVal reminaingFilesCount As Int16)
#Region "Form, General"
    ''' <summary>
    ''' Reuses the open form or creates one. A new form resumes the stored progress and title while
    ''' a download or processing is under way; otherwise all progress state is reset, which also
    ''' clears the cancel flag.
    ''' </summary>
    Public Shared Sub ShowDownloadLogsForm()
        Try
            If _fDownloadLogs Is Nothing OrElse _fDownloadLogs.IsDisposed Then
                _fDownloadLogs = New DownloadLogs
                AddHandler _fDownloadLogs.FormClosed, AddressOf OnDownloadLogsFormClosed
                _fDownloadLogs.Show()

                Select Case _downloadLogStatusEnum
                    Case DownloadLogStatusEnum.StartLogDownload, DownloadLogStatusEnum.FinishedLogDownload, DownloadLogStatusEnum.StartProcessFile
                        SetProgressMaxValue(_progressMaxValue)
                        SetProgressValue(_progress)

                        If IsShowingDownloadLogsForm() Then
                            _fDownloadLogs.UpdateProgressBar(_progress)
                        End If
                        _fDownloadLogs.ChangeProgressTitle(_downloadLogStatusEnum)
                    Case Else
                        ResetDownloadLogsValue()
                End Select
            End If
            ' Runs for new and existing forms alike, so the form comes to the front either way.
            _fDownloadLogs.Activate()
            _fDownloadLogs.BringToFront()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub OnDownloadLogsFormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        Try
            ' Unhooking and clearing the field lets the next ShowDownloadLogsForm build a new
            ' form. Processing carries on without it, because every form update first checks
            ' IsShowingDownloadLogsForm.
            RemoveHandler _fDownloadLogs.FormClosed, AddressOf OnDownloadLogsFormClosed
            _fDownloadLogs = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Idle defaults: no cancel, zero progress, maximum 100, status None.
    ''' </summary>
    Private Shared Sub ResetDownloadLogsValue()
        _isCancel = False
        _progress = 0
        _progressMaxValue = 100
        _downloadLogStatusEnum = DownloadLogStatusEnum.None
    End Sub
    ''' <summary>
    ''' True while a form exists and is not disposed, whether or not it is visible. Every form call
    ''' is guarded by this because the user can close the form mid-processing.
    ''' </summary>
    Public Shared Function IsShowingDownloadLogsForm()
        If _fDownloadLogs Is Nothing OrElse _fDownloadLogs.IsDisposed Then
            Return False
        End If
        Return True
    End Function
    Public Shared Function GetDownloadLogForm()
        Return _fDownloadLogs
    End Function
    Public Shared Sub SetDownloadLogsFileWorker(fDownloadLogsFileWorker As DownloadLogsFileWorker)
        _fDownloadLogsFileWorker = fDownloadLogsFileWorker
    End Sub
    Private Shared Sub ClearDownloadLogsFileWorker()
        _fDownloadLogsFileWorker = Nothing
    End Sub
    ''' <summary>
    ''' Stores the maximum and pushes it to the form when one is open.
    ''' </summary>
    Public Shared Sub SetProgressMaxValue(ByVal val As Int16)
        Try
            _progressMaxValue = val

            If IsShowingDownloadLogsForm() Then
                _fDownloadLogs.SetProgressBarMaxValue(val)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only stores the value; the form's bar is moved separately through UpdateProgressBar or
    ''' IncreaseProgressBarValue.
    ''' </summary>
    Public Shared Sub SetProgressValue(ByVal val As Int16)
        Try
            _progress = val
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Records the phase. The two download phases reset the stored maximum to 100 without touching
    ''' an open form.
    ''' </summary>
    Public Shared Sub SetDownloadLogStatusEnum(ByVal downloadLogStatusEnum As DownloadLogStatusEnum)
        Try
            _downloadLogStatusEnum = downloadLogStatusEnum
            Select Case _downloadLogStatusEnum
                Case DownloadLogStatusEnum.StartLogDownload, DownloadLogStatusEnum.FinishedLogDownload
                    _progressMaxValue = 100
            End Select
        Catch ex As Exception

        End Try
    End Sub

#End Region
#Region "Request Download logs, Download Logs"
    ''' <summary>
    ''' Stops the worker only while the file is still downloading; in later phases the cancel flag
    ''' alone stops processing.
    ''' </summary>
    Public Shared Sub CancelDownloadLogs()
        Try
            Select Case _downloadLogStatusEnum
                Case DownloadLogStatusEnum.StartLogDownload
                    If _fDownloadLogsFileWorker IsNot Nothing Then
                        _fDownloadLogsFileWorker.CancelFile()
                    End If
                Case Else

            End Select
            ' ResetDownloadLogsValue clears _isCancel, so the flag has to be raised after this
            ' call.
            ResetDownloadLogsValue()
            ' The flag stays True until a new download is requested, or until
            ' ShowDownloadLogsForm creates a form while no download or import is running.
            _isCancel = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds and sends the chat request for logs of the given month. Clears the cancel flag and
    ''' deletes the DownloadLogs temp folder first. Activity, starred and chat-room parts are
    ''' requested only when their flags are on, and the central-log option can add a date range,
    ''' search text and recipient.
    ''' </summary>
    Public Shared Sub RequestDownloadLogs(month As Int16, Optional ByVal needActivityLog As Boolean = True, Optional ByVal needChatRoom As Boolean = True, Optional ByVal needStarLog As Boolean = True, Optional centralLog As Boolean = False, Optional toJid As Jid = Nothing, Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional searchText As String = "")
        Try
            _isCancel = False
            Func.DeleteDir(IO.Path.Combine(TEMP_PATH, "DownloadLogs"))
            Dim msgXML = New OM.Packet.protocol.client.Message()
            msgXML.Type = OM.Packet.protocol.client.MessageType.chat
            msgXML.From = ExClient.Client.MyJid
            msgXML.SetAttribute("mt", 5)
            msgXML.SetAttribute("cmd", 90)
            msgXML.SetAttribute("month", month)
            If needActivityLog = True Then
                msgXML.SetAttribute("activitylog", "1")
            End If
            If needStarLog Then
                msgXML.SetAttribute("starlog", "1")
            End If
            If centralLog Then
                msgXML.SetAttribute("viewcentrallog", "1")
                ' Dates left at their default, in year 1900, mean no range. Both must be later for
                ' a range to be sent, and search text is sent only with a range. The range is
                ' widened to whole months: start moves to day 1, and end to one month after day 1
                ' of its month minus a day. For example, an end date in a 30-day month becomes day
                ' 30.
                If startDate.Year > 1900 AndAlso endDate.Year > 1900 Then
                    endDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, New Date(endDate.Year, endDate.Month, 1)))
                    startDate = New Date(startDate.Year, startDate.Month, 1)
                    ' Invariant culture keeps the yyyy-MM-dd text fixed whatever the user's
                    ' locale.
                    msgXML.SetAttribute("sdate", startDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
                    msgXML.SetAttribute("edate", endDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
                    If Not String.IsNullOrEmpty(searchText) Then
                        msgXML.SetAttribute("searchtext", searchText)
                    End If
                End If
                ' Only central-log requests can set a recipient; otherwise To is left unset.
                If toJid IsNot Nothing Then
                    msgXML.To = toJid
                End If
            End If
            If needChatRoom Then
                ' Room keys are attached only when GetChatRoomsKey returns a non-empty string.
                Dim chatRoomCSV = Actions.GetChatRoomsKey()
                If Not String.IsNullOrEmpty(chatRoomCSV) Then
                    msgXML.SetAttribute("rooms", chatRoomCSV)
                End If
            End If
            ExClient.Client.Send(msgXML)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A reply with a body is ignored here. An empty body means the server has no logs: the form
    ''' shows NoLogs, and for a central-log request the view-log window is told if it is visible.
    ''' </summary>
    Public Shared Sub ResponseDownloadLogs(ByVal m As OM.Packet.protocol.client.Message)
        Try
            If Not String.IsNullOrEmpty(m.Body) Then
                Return
            End If
            If _fDownloadLogs IsNot Nothing Then
                _fDownloadLogs.ChangeProgressTitle(DownloadLogStatusEnum.NoLogs)
            End If
            If m.HasAttribute("viewcentrallog") Then
                If frmViewLog.Visible Then
                    frmViewLog.ServerNoLogResponse()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks a downloaded log zip and imports it. An empty path matters only for report requests,
    ''' whose plugin is sent an empty path; otherwise a missing file ends the call. Central-log and
    ''' report requests return right after extraction, so their zip and folder are not deleted here.
    ''' </summary>
    Public Shared Sub ProcessDownloadLogs(downloadFile As String, isViewcentrallog As Boolean, fromJid As OM.Packet.Jid, reminaingFilesCount As Int16, isReportLog As Boolean, pluginID As String)
        Try
            If String.IsNullOrEmpty(downloadFile) Then
                If isReportLog Then
                    SendReportLogToPlugin(fromJid, String.Empty)
                    Return
                End If
            End If
            If Not IO.File.Exists(downloadFile) Then
                Return
            End If
            Dim fz = New ICSharpCode.SharpZipLib.Zip.FastZip()
            Dim sameDir = IO.Path.GetDirectoryName(downloadFile)
            If String.IsNullOrEmpty(sameDir) Then
                Return
            End If
            ' Extracts beside the zip into a folder named after it, overwriting existing files,
            ' applying no name filter and restoring the entries' timestamps.
            Dim extractDir = IO.Path.Combine(sameDir, IO.Path.GetFileNameWithoutExtension(downloadFile))
            SetICSharpCodeDefaultCodePage()
            fz.ExtractZip(downloadFile, extractDir, ICSharpCode.SharpZipLib.Zip.FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

            If isViewcentrallog Then
                If DownloadCentralLogsDelegateFunction IsNot Nothing Then
                    DownloadCentralLogsDelegateFunction.Invoke(extractDir, fromJid, reminaingFilesCount)
                End If
                Return
            ElseIf isReportLog Then
                SendReportLogToPlugin(fromJid, extractDir)
                Return
            End If
            ' If extraction produced no folder, the zip is simply deleted.
            If Not (IO.Directory.Exists(extractDir)) Then
                Func.DeleteFile(downloadFile)
                Return
            End If
            ' The maximum counts every file in the tree, including ones no getter selects, so the
            ' bar is set to the full total after the loops.
            Dim totalFile = GetTotalFiles(extractDir)
            SetProgressMaxValue(totalFile)
            SetProgressValue(0)
            SetDownloadLogStatusEnum(DownloadLogStatusEnum.StartProcessFile)
            If IsShowingDownloadLogsForm() Then
                _fDownloadLogs.ChangeProgressTitle(DownloadLogStatusEnum.StartProcessFile)
            End If
            ' Order: top-level message logs, then starred messages, after which
            ' StarredMessagesHelper reinitialises, then activity logs, then each subfolder. A
            ' subfolder's name is used as the chat-room key for its message and activity logs.
            Dim allFiles = GetLogFiles(extractDir)
            If allFiles IsNot Nothing Then
                If allFiles.Count > 0 Then
                    ProcessFiles(allFiles)
                End If
            End If
            allFiles = GetStarredMessageLogFiles(extractDir)
            If allFiles IsNot Nothing Then
                If allFiles.Count > 0 Then
                    ProcessFiles(allFiles, False, "", True)
                    StarredMessagesHelper.Init()
                End If
            End If
            allFiles = GetActivityLogFiles(extractDir)
            If allFiles IsNot Nothing Then
                If allFiles.Count > 0 Then
                    ProcessFiles(allFiles, False, "", False, True)
                End If
            End If
            ' Cancel is checked per folder here and per file and line below. A cancel still falls
            ' through to the cleanup, so the zip and folder are deleted, the status becomes
            ' FinishedProcessFile and both last-sync IDs are cleared.
            For Each dir As String In IO.Directory.GetDirectories(extractDir)
                If _isCancel Then Exit For
                allFiles = GetLogFiles(dir)
                Dim roomKey As String = IO.Path.GetFileName(dir)
                If allFiles IsNot Nothing Then
                    If allFiles.Count > 0 Then
                        ProcessFiles(allFiles, True, roomKey)
                    End If
                End If
                allFiles = GetActivityLogFiles(dir)
                If allFiles IsNot Nothing Then
                    If allFiles.Count > 0 Then
                        ProcessFiles(allFiles, True, roomKey, False, True)
                    End If
                End If
            Next
            SetProgressValue(totalFile)

            If IsShowingDownloadLogsForm() Then
                _fDownloadLogs.UpdateProgressBar(totalFile)
            End If
            ' Processes pending window messages so the form can show the full bar before the
            ' deletes run.
            Application.DoEvents()
            Func.DeleteFile(downloadFile)
            IO.Directory.Delete(extractDir, True)
            SetDownloadLogStatusEnum(DownloadLogStatusEnum.FinishedProcessFile)
            If IsShowingDownloadLogsForm() Then
                _fDownloadLogs.ChangeProgressTitle(DownloadLogStatusEnum.FinishedProcessFile)
            End If
            Actions.ClearLastSyncMessageID()
            Actions.ClearChatRoomLastSyncMessageID()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the Report plugin the folder of extracted logs, or an empty string when nothing was
    ''' downloaded, in the message body. The message is tagged downloadlog 1 and carries the
    ''' requester's Jid as From.
    ''' </summary>
    Private Shared Sub SendReportLogToPlugin(ByVal fromJid As OM.Packet.Jid, ByVal logPath As String)
        Try
            Dim msgXML As OM.Packet.protocol.client.Message = New OM.Packet.protocol.client.Message()
            msgXML.From = fromJid
            msgXML.SetAttribute("downloadlog", 1)
            msgXML.Body = logPath
            PluginServices.SendMessageToPlugin("Report", msgXML)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts files recursively through every subfolder. More than 32767 files overflow the Int16
    ''' counter; that or any other exception is logged and makes the function return 0.
    ''' </summary>
    Private Shared Function GetTotalFiles(path As String) As Int16
        Try
            Dim counter As Int16
            counter = Directory.GetFiles(path).Count
            Dim directories = Directory.GetDirectories(path)
            If directories.Count > 0 Then
                For Each subDir In directories
                    counter += GetTotalFiles(subDir)
                Next
            End If
            Return counter
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs one group of files through the matching parser and advances the stored progress and the
    ''' form's bar by one per file. The flags are tested in order, so the starred flag wins over
    ''' activity, and chat-room activity files get the room key instead of the index. fileIndex
    ''' counts 1, 2 and so on through the descending-sorted list and matters only to
    ''' ParseActivityLogFile.
    ''' </summary>
    Private Shared Sub ProcessFiles(allFiles As FileInfo(), Optional isChatRoom As Boolean = False, Optional roomKey As String = "", Optional isStarredMessageFile As Boolean = False, Optional isActivityLog As Boolean = False)
        Dim fileIndex As Int16
        Try
            For Each logFile In allFiles
                If _isCancel Then Return
                fileIndex += 1
                If isStarredMessageFile Then
                    ParseStarredMessageFile(logFile.FullName)
                ElseIf isActivityLog Then
                    If isChatRoom Then
                        ParseChatroomActivityLogFile(logFile.FullName, roomKey)
                    Else
                        ParseActivityLogFile(logFile.FullName, fileIndex)
                    End If
                Else
                    ParseFile(logFile.FullName, isChatRoom, roomKey)
                End If
                SetProgressValue(_progress + 1)
                If IsShowingDownloadLogsForm() Then
                    _fDownloadLogs.IncreaseProgressBarValue()
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a message log into UserLog entries and inserts them all with one call after the whole
    ''' file is read. Splitting on every comma works because commas inside fields arrive as
    ''' &gt;C&gt; and are restored by ReadReplaceData. A cancel mid-file returns before the insert,
    ''' so nothing from that file is saved.
    ''' </summary>
    Private Shared Sub ParseFile(filaName As String, Optional isChatRoom As Boolean = False, Optional roomKey As String = "")
        Try
            Using reader As New StreamReader(filaName)
                Dim line As String = String.Empty
                Dim logEntry As UserLog
                Dim logEntries As New List(Of UserLog)
                While InlineAssignHelper(line, reader.ReadLine()) IsNot Nothing
                    If _isCancel Then Return
                    If Not String.IsNullOrEmpty(line) Then
                        logEntry = LineToUserLog(line.Split(","c), ExClient.Client.Displayname)
                        If logEntry IsNot Nothing Then
                            ' Imported entries are never marked as acknowledgements, whatever
                            ' column 31 held.
                            logEntry.IsAcknowledgement = False
                            ' Files in a room subfolder are forced into that room, with the folder
                            ' name as its key.
                            If isChatRoom Then
                                logEntry.GroupChatKey = roomKey
                                logEntry.IsChatRoom = True
                                logEntry.IsGroupChat = True
                            End If
                            logEntries.Add(logEntry)
                        End If
                    End If
                End While
                If logEntries.Count > 0 Then
                    Modcommon.OMLOGDB.InsertUserLogTable(logEntries, False, Nothing, "")
                End If
            End Using
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same read-all-then-save pattern as ParseFile; starred messages are saved in one batch, and a
    ''' cancel mid-file saves none.
    ''' </summary>
    Private Shared Sub ParseStarredMessageFile(filaName As String)
        Try
            Using reader As New StreamReader(filaName)
                Dim line As String = String.Empty
                Dim starred As StarredMessages
                Dim starredList As New List(Of StarredMessages)
                While InlineAssignHelper(line, reader.ReadLine()) IsNot Nothing
                    If _isCancel Then Return
                    If Not String.IsNullOrEmpty(line) Then
                        starred = LineToStarredMessageLog(line.Split(","c))
                        If starred IsNot Nothing Then
                            starredList.Add(starred)
                        End If
                    End If
                End While
                If starredList.Count > 0 Then
                    Modcommon.OMLOGDB.SaveStarredMessageByPatch(starredList)
                End If
            End Using
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads an activity log whose column 0 gives the entry kind: A and GA are acknowledgements, S
    ''' and R are sent and received read records, and other kinds are ignored. Entries are batched
    ''' by kind and handed to ActivityLogHelper after the file is read, group acknowledgements
    ''' first. A line too short for its columns throws, and every batch from that file is then
    ''' dropped.
    ''' </summary>
    Private Shared Sub ParseActivityLogFile(filaName As String, Optional fileIndx As Int16 = 0)
        Dim ackLine As String
        Try
            Using reader As New StreamReader(filaName)
                Dim line As String = String.Empty
                Dim cols As String()
                Dim ackMessages As New List(Of String)
                Dim groupAckMessages As New List(Of String)
                Dim sentLogs As New List(Of SentMessageActivityLog)
                Dim receivedLogs As New List(Of SentMessageActivityLog)
                While InlineAssignHelper(line, reader.ReadLine()) IsNot Nothing
                    If _isCancel Then Return
                    If Not String.IsNullOrEmpty(line) Then
                        cols = line.Split(","c)
                        Select Case cols(0)
                            Case "A", "GA"
                                Dim tableName As String = String.Empty
                                If cols.Length > 5 Then
                                    tableName = ReadReplaceData(cols(5))
                                End If
                                ' An acknowledgement becomes ID|local time|column 2|column
                                ' 3|table, with an empty table when column 5 is missing.
                                ackLine = String.Format("{0}|{1}|{2}|{3}|{4}", cols(1), ConvertToLocalTime(cols(4)), cols(2), cols(3), tableName)
                        End Select
                        Select Case cols(0)
                            Case "A"
                                ackMessages.Add(ackLine)
                            Case "GA"
                                groupAckMessages.Add(ackLine)
                            Case "S"
                                ' S and R records come only from the first two files of the
                                ' descending list, and the second only when the date seven days
                                ' ago falls in the previous month. On days 1 to 7 of a month, file
                                ' 2 is read; from the 8th it is skipped. A fileIndx of 0 keeps
                                ' all.
                                If fileIndx > 2 Then Continue While
                                If fileIndx = 2 Then
                                    If DateAdd(DateInterval.Day, -7, Now).Month = Now.Month Then Continue While
                                End If
                                ' Only the local calendar date of column 4 is kept.
                                sentLogs.Add(New SentMessageActivityLog With {.MessageID = cols(1), .ReadDate = ConvertToLocalTime(cols(4)).Date})
                            Case "R"
                                If fileIndx > 2 Then Continue While
                                If fileIndx = 2 Then
                                    If DateAdd(DateInterval.Day, -7, Now).Month = Now.Month Then Continue While
                                End If
                                receivedLogs.Add(New SentMessageActivityLog With {.MessageID = cols(1), .ReadDate = ConvertToLocalTime(cols(4)).Date})
                        End Select
                    End If
                End While
                If groupAckMessages.Count > 0 Then
                    ActivityLogHelper.UpdateGroupChatAckMessages(groupAckMessages)
                End If
                If ackMessages.Count > 0 Then
                    ActivityLogHelper.ProcessAcknowledgementMessage(ackMessages)
                End If
                If sentLogs.Count > 0 Then
                    ActivityLogHelper.ProcessSentReceiveMessageActivityLog("S", sentLogs)
                End If
                If receivedLogs.Count > 0 Then
                    ActivityLogHelper.ProcessSentReceiveMessageActivityLog("R", receivedLogs)
                End If
            End Using
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a chat-room activity file, taking every non-empty line without checking a kind column.
    ''' Column 1 is the message ID, column 2 the user ID, column 4 the read time and optional column
    ''' 5 the table. A missing table is derived from the local read time through CTableName, and the
    ''' display name is looked up only for a positive user ID, otherwise left empty.
    ''' </summary>
    Private Shared Sub ParseChatroomActivityLogFile(filaName As String, roomKey As String)
        Try
            Dim chatRoomLogs As New List(Of LastChatRoomLog)
            Using reader As New StreamReader(filaName)
                Dim line As String = String.Empty
                Modcommon.Is_Above_1_5_0_Server()
                While InlineAssignHelper(line, reader.ReadLine()) IsNot Nothing
                    If _isCancel Then Return
                    If Not String.IsNullOrEmpty(line) Then
                        Dim messageID As String
                        Dim readDate As DateTime
                        Dim userID As Long
                        Dim displayName As String
                        Dim cols As String() = line.Split(","c)
                        displayName = String.Empty
                        Dim tableName As String = String.Empty
                        messageID = cols(1)
                        readDate = ConvertToLocalTime(cols(4))
                        If cols.Length > 5 Then
                            tableName = ReadReplaceData(cols(5))
                        End If
                        If String.IsNullOrEmpty(tableName) Then
                            tableName = Modcommon.OMLOGDB.CTableName(readDate)
                        End If
                        Long.TryParse(cols(2), userID)
                        If userID > 0 Then
                            Dim chatUser = UserCollection.GetUser(CInt(userID))
                            If chatUser IsNot Nothing Then
                                displayName = chatUser.Name
                            End If
                        End If
                        chatRoomLogs.Add(New LastChatRoomLog With {.GroupChatKey = roomKey, .MessageID = messageID, .ReadDate = readDate, .DisplayName = displayName, .TableName = tableName})
                    End If
                End While
            End Using
            If chatRoomLogs.Count > 0 Then
                ' Rows are sorted by room, message and read time before the single update, and the
                ' acknowledgement messages are then reloaded. A cancel mid-file returns earlier,
                ' so nothing from that file is applied.
                chatRoomLogs = chatRoomLogs.OrderBy(Function(r) r.GroupChatKey).ThenBy(Function(r) r.MessageID).ThenBy(Function(r) r.ReadDate).ToList()
                Modcommon.OMLOGDB.UpdateChatRoomAcknowledgedUsers(ExClient.Client.Displayname, chatRoomLogs)
                AckActions.LoadAcknowledgementMessages()
            End If
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
End Class
