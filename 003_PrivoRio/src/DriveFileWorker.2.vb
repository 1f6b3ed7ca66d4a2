' Shows and tracks a drive file download inside a WebBrowser that belongs to either a chat form or
' a view-log form. Construction attaches the transfer's events, injects a progress block through
' the page script "appenddrivefileprogress", and accepts the file when FType is Ours. Progress
' events are marshalled to the UI thread and pushed to the script "fileprogress". On completion
' the worker detaches its handlers, hides the page entry, moves the finished file into
' TEMP_DRIVE_PATH, opens it and records it through OMDB.AddDriveFile. Handlers are also detached
' once the browser is disposed.
Imports OM.Common
Public Class DriveFileWorker
    Delegate Sub InvokeProgressCallback(ByVal val As Short)
    Delegate Sub InvokeCompletedCallback()
    ''' <summary>
    ''' The constructor replaces this initial instance with the transfer it is given.
    ''' </summary>
    Private _fTransfer As New OM.File.FileTransfer
    Private _fchat As ChatMaster
    Private _fViewLog As frmViewLog
    Private _webBrowser As WebBrowser

    Public Sub New(ByVal fTransfer As OM.File.FileTransfer, ByVal chatForm As ChatMaster)
        Try
            _fTransfer = fTransfer
            _fchat = chatForm
            _webBrowser = _fchat.webChat
            Init()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub New(ByVal fTransfer As OM.File.FileTransfer, ByVal fViewLog As frmViewLog)
        Try
            _fTransfer = fTransfer
            _fViewLog = fViewLog
            _webBrowser = _fViewLog.webViewLog
            Init()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub Init()
        Try
            SetFileHandler()
            ' The page element id is "c_" followed by MessageID. Handlers are attached before
            ' Acceptfile runs, so events raised once the transfer starts reach this worker.
            _webBrowser.Document.InvokeScript("appenddrivefileprogress", New String() {String.Format("c_{0}", _fTransfer.MessageID), GetProgressContent()})
            If _fTransfer.FType = OM.File.FileType.Ours Then
                _fTransfer.Acceptfile()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Has no declared type, so it returns Object. If building the markup throws, the error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Private Function GetProgressContent()
        Try
            Dim cancelImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim sbFileProgress As New System.Text.StringBuilder
            sbFileProgress.Append("<div class='single_inline_block drive_file'>")
            sbFileProgress.Append("<div class='receiving'>")
            sbFileProgress.Append("<div class='meter-container' style='display:block'>").Append(vbNewLine)
            sbFileProgress.AppendFormat("<div class='meter-wrap' id='meter-ex_{0}'>", _fTransfer.Hash).Append(vbNewLine)
            sbFileProgress.Append("<div class='meter-value'>").Append(vbNewLine)
            sbFileProgress.Append("<div class='meter-text'>0%</div>").Append(vbNewLine)
            sbFileProgress.Append("</div>").Append(vbNewLine)
            sbFileProgress.Append("</div>").Append(vbNewLine)
            sbFileProgress.Append("</div>").Append(vbNewLine)

            sbFileProgress.Append("<div class='cancel_file' >").Append(vbNewLine)
            ' The cancel image first hides the entry through page script, then calls
            ' CancelReceivingFile(Hash) on the browser's scripting object through window.external.
            sbFileProgress.AppendFormat("<img src=""{0}""  alt=""Cancel"" onclick=""javascript:hidedrivefile('{1}','{2}', event);window.external.CancelReceivingFile('{2}')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />", cancelImage, _fTransfer.MessageID, _fTransfer.Hash).Append(vbNewLine)
            sbFileProgress.Append("</div>").Append(vbNewLine)
            sbFileProgress.Append("</div>")
            sbFileProgress.Append("</div>")
            Return sbFileProgress.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Sub SetFileHandler()
        Try
            AddHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            AddHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub CancelFile()
        Try
            _fTransfer.CancelReceivingFile()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveFileHandler()
        Try
            If _fTransfer Is Nothing Then Return
            RemoveHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            RemoveHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
            ' Also removes the transfer's MessageID from ViewLogDownloadFileHelper, so detaching
            ' ends this worker's tracking of the download.
            ViewLogDownloadFileHelper.RemoveFile(_fTransfer.MessageID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnFileProgress(ByVal progress As Short)
        Try
            ' When raised off the UI thread, the method calls itself again through a synchronous
            ' Invoke on the browser's thread.
            If _webBrowser.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _webBrowser.Invoke(d, New Object() {progress})
            Else
                ' Pumps the message queue only on multiples of 5, for example 0, 5, 10, and not on
                ' every event.
                If progress Mod 5 = 0 Then
                    Application.DoEvents()
                End If

                If _webBrowser IsNot Nothing AndAlso _webBrowser.IsDisposed Then
                    RemoveFileHandler()
                    Return
                End If
                ' Sends the transfer's PProgress value rather than the progress argument.
                _webBrowser.Document.InvokeScript("fileprogress", New String() {_fTransfer.Hash, _fTransfer.PProgress})
            End If
        Catch ex As Exception
            ' Detaches only on disposed-object errors. Other exceptions are dropped without
            ' logging.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandler()
            End If
        End Try
    End Sub

    Private Sub OnFileCompleted()
        Try
            If _webBrowser.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                _webBrowser.Invoke(d)
            Else
                ' Detaching first stops progress updates from reaching an entry that is about to
                ' be hidden.
                RemoveFileHandler()
                ' Hides the entry using SaveHash, while progress updates used Hash.
                _webBrowser.Document.InvokeScript("hidedrivefile", New String() {_fTransfer.MessageID, _fTransfer.SaveHash})
                If _fTransfer.IsCompleted Then
                    ' Only the file-name part of FileName is kept. An existing file at the
                    ' destination is deleted first because File.Move fails when the target already
                    ' exists.
                    Dim dstFilePath As String = System.IO.Path.Combine(TEMP_DRIVE_PATH, System.IO.Path.GetFileName(_fTransfer.FileName))
                    If System.IO.File.Exists(dstFilePath) Then
                        System.IO.File.Delete(dstFilePath)
                    End If
                    System.IO.File.Move(_fTransfer.GetFullPath(_fTransfer.CreatedTime), dstFilePath)
                    OpenFile(dstFilePath)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file with the shell's default handler. The drive record is saved only if the file
    ''' exists and Process.Start did not throw.
    ''' </summary>
    Private Sub OpenFile(ByVal filePath As String)
        Try
            If IO.File.Exists(filePath) Then
                Process.Start(filePath)
                SaveDriveFile()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SaveDriveFile()
        Try
            Dim driveFromKey = String.Empty
            Dim userID As Long
            ' For example, DriveFromKey "42", save hash h and name "a.pdf" give the path
            ' "42\h\a.pdf".
            Dim filePath = IO.Path.Combine(_fTransfer.DriveFromKey, _fTransfer.SaveHash, _fTransfer.OrgFileName)

            ' A key containing "conference" is stored as RoomKey with UserID left at 0. Any other
            ' key is read by Val, so "42" gives 42 and a non-numeric key gives 0.
            If _fTransfer.DriveFromKey.Contains("conference") Then
                driveFromKey = _fTransfer.DriveFromKey
            Else
                userID = Val(_fTransfer.DriveFromKey)
            End If

            OMDB.AddDriveFile(New OM.OMDB.DTO.DriveFiles With {.UserID = userID _
                                               , .RoomKey = driveFromKey _
                                               , .FileKey = _fTransfer.SaveHash _
                                               , .FileName = _fTransfer.OrgFileName _
                                               , .FilePath = filePath _
                                               , .ModifiedDate = Now _
                                               , .FileSize = _fTransfer._fileLength _
                                               , .VersionKey = _fTransfer.DriveVersionKey _
                                               , .CreatedBy = _fTransfer.DriveCreatedBy _
                                               , .CreatedByName = _fTransfer.DriveCreatedByName _
                                               , .RemoteServerID = _fTransfer.RemoteServerID})

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
