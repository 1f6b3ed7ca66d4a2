Imports System.IO
Imports System.Text
Imports OM.File
Imports OM.OMDB.DTO
Imports OM.Common.Func

''' <summary>
''' Runs one drive-file transfer shown in a WebBrowser. It attaches the progress and completion
''' handlers and injects the meter markup. On completion it moves the file to TEMP_DRIVE_PATH, opens
''' it and records it through OMDB.AddDriveFile.
''' </summary>
Public Class DriveFileWorker
    Dim _fTransfer As New FileTransfer
    Dim _fchat As ChatMaster
    Dim _fViewLog As frmViewLog
    Dim _webBrowser As WebBrowser

    ''' <summary>
    ''' These delegates match the handler signatures so each handler can re-invoke itself on the
    ''' browser's thread.
    ''' </summary>
    Public Delegate Sub InvokeProgressCallback(val As Int16)
    Public Delegate Sub InvokeCompletedCallback()

    Public Sub New(fTransfer As FileTransfer, chatForm As ChatMaster)
        Try
            _fTransfer = fTransfer
            _fchat = chatForm
            ' Only one of _fchat and _fViewLog is set in an instance, and every later page call
            ' goes through _webBrowser.
            _webBrowser = _fchat.webChat

            ' Init must run after _webBrowser is assigned, because it scripts that browser's
            ' document.
            Init()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub New(fTransfer As FileTransfer, fViewLog As frmViewLog)
        Try
            _fTransfer = fTransfer
            _fViewLog = fViewLog
            _webBrowser = _fViewLog.webViewLog

            Init()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Init()
        Try

            ' Handlers are attached before the meter is inserted and before the transfer is
            ' accepted, so no early progress or completion event is missed.
            SetFileHandler()
            ' Appends the meter block under the key "c_<MessageID>". The meter inside it is keyed
            ' by Hash.
            _webBrowser.Document.InvokeScript("appenddrivefileprogress", New String() {String.Format("c_{0}", _fTransfer.MessageID), CStr(GetProgressContent())})

            ' Only SendFile transfers are accepted here; other types are left as they are.
            If Me._fTransfer.FType = FileType.SendFile Then
                'just accept the file automatically for here since it is drive file.
                _fTransfer.Acceptfile()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the meter and cancel-button HTML, or Nothing if building it throws.
    ''' </summary>
    Private Function GetProgressContent()
        Try
            Dim fileCancelImageHTML As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

            Dim sb As New StringBuilder()
            sb.Append("<div class='single_inline_block drive_file'>")
            sb.Append("<div class='receiving'>")
            sb.Append("<div class='meter-container' style='display:block'>").Append(vbNewLine)
            sb.AppendFormat("<div class='meter-wrap' id='meter-ex_{0}'>", _fTransfer.Hash).Append(vbNewLine)
            sb.Append("<div class='meter-value'>").Append(vbNewLine)
            sb.Append("<div class='meter-text'>0%</div>").Append(vbNewLine)
            sb.Append("</div>").Append(vbNewLine)
            sb.Append("</div>").Append(vbNewLine)
            sb.Append("</div>").Append(vbNewLine)
            sb.Append("<div class='cancel_file' >").Append(vbNewLine)
            ' The cancel click first hides the block through hidedrivefile(MessageID, Hash), then
            ' calls the host's CancelReceivingFile with the same Hash.
            sb.AppendFormat("<img src=""{0}""  alt=""Cancel"" onclick=""javascript:hidedrivefile('{1}','{2}', event);window.external.CancelReceivingFile('{2}')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />", fileCancelImageHTML, _fTransfer.MessageID, _fTransfer.Hash).Append(vbNewLine)
            sb.Append("</div>").Append(vbNewLine)
            sb.Append("</div>")
            sb.Append("</div>")

            Return sb.ToString()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub SetFileHandler()
        Try

            AddHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            AddHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub CancelFile()
        Try
            _fTransfer.CancelReceivingFile()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveFileHandler()
        Try

            ' This runs both on completion and on disposal paths, so it tolerates a missing
            ' transfer.
            If _fTransfer Is Nothing Then Return

            RemoveHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            RemoveHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted

            ' Drops this message's entry from ViewLogDownloadFileHelper whenever the handlers are
            ' detached.
            ViewLogDownloadFileHelper.RemoveFile(CStr(_fTransfer.MessageID)) 'remove files from the list

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFileProgress(progress As Int16)
        Try

            ' Events can arrive off the UI thread. Invoke blocks until the call re-enters this
            ' method on the browser's thread.
            If _webBrowser.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _webBrowser.Invoke(d, New Object() {progress})
            Else
                ' Pumps the message loop only on multiples of 5, such as 0, 5 and 10, which keeps
                ' the UI responsive without doing so on every event.
                If progress Mod 5 = 0 Then
                    Application.DoEvents()
                End If

                ' Once the hosting form's browser is disposed, the worker stops listening instead
                ' of scripting a dead document.
                If _webBrowser IsNot Nothing AndAlso _webBrowser.IsDisposed Then
                    RemoveFileHandler()
                    Return
                End If

                ' Sends the transfer's own PProgress to the page, not the progress argument,
                ' together with Hash to locate the meter.
                _webBrowser.Document.InvokeScript("fileprogress", New String() {CStr(_fTransfer.Hash), CStr(_fTransfer.PProgress)})
            End If

        Catch ex As Exception
            ' Disposed-object errors detach the handlers. Any other error is swallowed without
            ' being logged.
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
                ' Handlers are removed before the block is hidden, so no late progress event can
                ' touch the page.
                RemoveFileHandler()
                _webBrowser.Document.InvokeScript("hidedrivefile", New String() {CStr(_fTransfer.MessageID), CStr(_fTransfer.SaveHash)})

                ' A transfer that is not completed only has its block hidden, with nothing moved
                ' or opened.
                If _fTransfer.IsCompleted Then
                    ' Keeps only the name part of FileName, so "a\b\report.pdf" becomes
                    ' TEMP_DRIVE_PATH\report.pdf.
                    Dim filePath As String = Path.Combine(TEMP_DRIVE_PATH, Path.GetFileName(_fTransfer.FileName))

                    ' An existing copy is deleted first, because File.Move throws when the
                    ' destination exists.
                    If IO.File.Exists(filePath) Then
                        IO.File.Delete(filePath)
                    End If

                    IO.File.Move(_fTransfer.GetFullPath(_fTransfer.CreatedTime), filePath)
                    OpenFile(filePath)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OpenFile(filePath As String)
        Try

            If IO.File.Exists(filePath) Then
                Process.Start(filePath)
                ' The file is recorded only if it exists and Process.Start did not throw.
                SaveDriveFile()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveDriveFile()
        Try

            Dim userID As Long, roomKey As String = String.Empty
            ' The stored path is DriveFromKey\SaveHash\OrgFileName, with SaveHash also used as
            ' FileKey.
            Dim dbPath As String = Path.Combine(_fTransfer.DriveFromKey, CStr(_fTransfer.SaveHash), _fTransfer.OrgFileName)

            ' A key containing "conference" is stored as a room key with UserID 0. Any other key
            ' goes through Val, so "123" gives 123 and "abc" gives 0, with RoomKey left empty.
            If _fTransfer.DriveFromKey.Contains("conference") Then
                roomKey = _fTransfer.DriveFromKey
            Else
                userID = CLng(Val(_fTransfer.DriveFromKey))
            End If

            OMDB.AddDriveFile(New DriveFiles With {.UserID = userID, .RoomKey = roomKey, .FileKey = CStr(_fTransfer.SaveHash), .FileName = _fTransfer.OrgFileName, .FilePath = dbPath, .ModifiedDate = Now, .FileSize = _fTransfer._fileLength, .VersionKey = _fTransfer.DriveVersionKey, .CreatedBy = _fTransfer.DriveCreatedBy, .CreatedByName = _fTransfer.DriveCreatedByName, .RemoteServerID = _fTransfer.RemoteServerID})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
