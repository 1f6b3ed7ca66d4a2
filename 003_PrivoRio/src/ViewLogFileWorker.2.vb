Imports OM.File
Imports OM.Common

''' <summary>
''' Links one FileTransfer to one frmViewLog. It registers itself in FileWorkers under the transfer
''' hash and subscribes to the transfer's events. It then writes the file block's HTML into the log
''' view and mirrors progress, status, size and completion into that view through script calls. When
''' the transfer completes, or the form turns out to be disposed, it unhooks itself again.
''' </summary>
Friend NotInheritable Class ViewLogFileWorker
    ''' <summary>
    ''' Shared by every worker instance, so only one worker at a time inserts its file block into a
    ''' chat window.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Form whose web view receives every script call. The progress, size and completion handlers
    ''' use it without a null check; only the status handler tests it for Nothing.
    ''' </summary>
    Private _fchat As frmViewLog 'Active form was opened
    Private _filechat As New FileTransfer 'File object
    Private _fileReceived As Boolean = False
    ''' <summary>
    ''' Display name of the sender. It is compared with the form's LogUserName to decide whether the
    ''' log user sent the file, and it is used as the un attribute and in the download link.
    ''' </summary>
    Private _fromDisplayname As String
    ''' <summary>
    ''' Set once in the constructor and read by both HTML builders and the completion handler.
    ''' Because the audio test runs only for non-images, this flag and _isAudioFile are never both
    ''' True.
    ''' </summary>
    Private _isImageFile As Boolean
    Private _isAudioFile As Boolean
    ''' <summary>
    ''' Creation time after the 1900 default has been replaced. IsSenderFileDownload uses it to pick
    ''' the log table.
    ''' </summary>
    Private _createdTime As Date
    ''' <summary>
    ''' Key of the chat this file belongs to. A key containing "conference" adds profile HTML. The
    ''' key is also embedded in the retry and download links and resolved through UserID for the log
    ''' lookup.
    ''' </summary>
    Public ChatKey As String

    ''' <summary>
    ''' Runs every setup step in order: register the worker, store the arguments, hook the events,
    ''' and build the HTML for the transfer's direction. It then inserts that HTML into the form for
    ''' download, retry or server-down files and starts the send. Finally it saves the log row, and
    ''' for a received file it either accepts at once or starts the timer. A pending file skips the
    ''' HTML, the log row and the accept step, and only gets registered and hooked.
    ''' </summary>
    Public Sub New(ByVal chatform As frmViewLog, ByVal flchat As FileTransfer, cKey As String,
                   Optional ByVal fromDisplayname As String = "",
                   Optional ByVal isPendingFile As Boolean = False,
                   Optional createdTime As Date = #1/1/1900#)
        Try
            Try
                ' Any exception from registration is swallowed, so the remaining setup still runs
                ' for this worker.
                FileWorkers.Add(flchat.Hash, Me)
            Catch ex As Exception

            End Try

            _fchat = chatform
            _filechat = flchat
            _fromDisplayname = fromDisplayname
            ' The optional default of 1 January 1900 acts as "no time given". Any date in year
            ' 1900 is replaced by Now. For example, passing 15 June 1900 also yields the current
            ' time.
            If createdTime.Year = 1900 Then
                createdTime = Now
            End If
            ' The local createdTime, not the field, is what the HTML builders and SaveLog receive.
            ' Both now hold the same value.
            _createdTime = createdTime
            'Assign ChatKey
            Me.ChatKey = cKey
            'Add event to handle file
            AddHandler flchat.FileProgress, AddressOf OnFileProgress
            AddHandler flchat.FileCompleted, Sub() OnFileCompleted()
            AddHandler flchat.FileStatus, AddressOf OnFileStatusChange
            AddHandler flchat.FileSize, AddressOf OnFileSize

            Dim fstatus As String
            Dim hasLogFile As Boolean
            ' fprogress stays 0 and is the progress written by SaveLog. sm becomes True only for a
            ' non-pending send and gates ThreadSendSiIq.
            Dim fprogress As Short = 0, sm As Boolean = False, isGroupFile As Boolean = False, msghtml As String = String.Empty
            Dim profileHtml As String = String.Empty

            ' Filled by reference through the builders' usernameHtml parameter. On the receive
            ' side it stays unset when no sender display name is given.
            Dim infoHtml As String
            _isImageFile = ImageHandler.IsValidImageExtension(_filechat.FileName)
            If Not _isImageFile Then
                _isAudioFile = ImageHandler.IsAudioFile(_filechat.FileName)
            End If

            ' The direction decides everything that follows. Sends get fstatus "S" and the upload
            ' block; everything else gets "R" and the receive block.
            If _filechat.FType = FileType.FileSend Then
                fstatus = "S"
                UserID(_filechat._to)
                If isPendingFile = False Then
                    hasLogFile = True
                    If Not flchat.IsChatRoom AndAlso Not flchat.IsGroupFile Then
                        isGroupFile = True
                    End If
                    ' If the builder throws, it logs and returns Nothing. Concatenating Nothing
                    ' gives an empty string, so the insertion and the ThreadSendSiIq call below
                    ' are both skipped.
                    msghtml = msghtml & FileUploadHTMLCode(createdTime, infoHtml, profileHtml)
                    sm = True
                End If
            Else
                UserID(_filechat._from)
                fstatus = "R"
                If isPendingFile = False Then
                    hasLogFile = True
                    msghtml = msghtml & FileUploadReceiveHTMLCode(createdTime, infoHtml, profileHtml)
                End If
            End If
            ' A non-empty block only exists for non-pending files. ThreadSendSiIq sits inside this
            ' test, so a send whose HTML could not be built is never started here.
            If Not String.IsNullOrEmpty(msghtml) Then
                SyncLock _lock
                    'Insert to active chat window
                    If _filechat.IsDownloadFile OrElse _filechat.IsRetryFile OrElse _filechat.IsServerDownFile Then
                        If _fchat IsNot Nothing Then
                            ' With a message ID, the block is loaded into the element c_MessageID
                            ' together with the c_SaveHash id. Without one, only c_SaveHash is
                            ' used, and the name and profile HTML are passed separately.
                            If Not String.IsNullOrEmpty(_filechat.MessageID) Then
                                _fchat.LoadContentToElement(String.Format("c_{0}", _filechat.MessageID),
                                                            String.Format("c_{0}", _filechat.SaveHash),
                                                            msghtml, _isImageFile, _filechat.FileDescription)
                            Else
                                _fchat.LoadContentToElementWithNameHTML(String.Format("c_{0}", _filechat.SaveHash),
                                                            msghtml, infoHtml, profileHtml, _isImageFile, _filechat.FileDescription)
                            End If
                        End If
                    End If
                End SyncLock
                ' Lets the form process pending messages, such as rendering the inserted block,
                ' before the send thread starts.
                Application.DoEvents()
                If sm Then flchat.ThreadSendSiIq()
            End If
            ' Every non-pending file writes exactly one log row here, whatever its direction.
            If hasLogFile Then
                Dim token As String = "Pending"

                ' The log token is "offline" when the client is not authenticated, or when this is
                ' a chat-room file on a peer client. In every other case it stays "Pending".
                If Not Client().Authenticated OrElse (flchat.IsChatRoom AndAlso Client().IsPeerClient) Then
                    token = "offline"
                End If
                _filechat.SaveLog(token, fprogress, createdTime, isGroupFile)
            End If
            ' Received, non-pending files are accepted at once when the client is active. They are
            ' also accepted when a form exists and the file belongs to a chat room or group.
            ' Otherwise the timer is started with False.
            If fstatus = "R" AndAlso Not isPendingFile Then
                If Client().IsActive OrElse (_fchat IsNot Nothing AndAlso (flchat.IsChatRoom OrElse flchat.IsGroupFile)) Then
                    _filechat.Acceptfile()
                Else
                    _filechat.StartTimer(False)
                End If
            End If
        Catch ex As Exception
            ' Any failure is only logged. The worker may then be registered and hooked without
            ' having inserted HTML or written a log row.
            LogData(ex)
        End Try
    End Sub

#Region "File Progress Handle"
    ''' <summary>
    ''' The progress argument only decides when to pump messages: every value divisible by 5, such
    ''' as 35 but not 37. The percentage sent to the page is always read from _filechat.PProgress.
    ''' </summary>
    Private Sub OnFileProgress(ByVal progress As Short)
        Try
            ' Calls from another thread are re-entered on the form's thread through
            ' Control.Invoke, with the same argument.
            If _fchat.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _fchat.Invoke(d, New Object() {progress})
            Else
                If progress Mod 5 = 0 Then
                    Application.DoEvents()
                End If
                'Check for form is closed or not
                If _fchat.IsDisposed Then
                    'Remove File Handle
                    RemoveFileHandler()
                Else
                    ' The script receives the transfer hash as text, which is the id of the file
                    ' block's outer div, together with the current progress.
                    _fchat.webViewLog.Document.InvokeScript("fileprogress", New String() {CStr(_filechat.Hash), CStr(_filechat.PProgress)})
                End If
            End If
        Catch ex As Exception
            ' A disposed form is detected by the exception text. Only that case unhooks the
            ' worker; any other exception from this handler is dropped without being logged.
            If ex.Message.Contains("Cannot access a disposed object") Then
                'Remove File Handle
                RemoveFileHandler()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Status changes are ignored once the form is gone or disposed. Otherwise the status string
    ''' goes unchanged to the page's filestatus script, keyed by the hash.
    ''' </summary>
    Private Sub OnFileStatusChange(ByVal status As String)
        Try
            If _fchat Is Nothing OrElse _fchat.IsDisposed Then
            ElseIf _fchat.InvokeRequired Then
                Dim d As New InvokeStatusChangeCallback(AddressOf OnFileStatusChange)
                _fchat.Invoke(d, New Object() {status})
            Else
                _fchat.webViewLog.Document.InvokeScript("filestatus", New String() {CStr(_filechat.Hash), CStr(status)})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The byte count is turned into readable text by HRSize before the page's updatefilesize
    ''' script shows it for this hash.
    ''' </summary>
    Private Sub OnFileSize(ByVal size As Long)
        Try
            If _fchat.IsDisposed Then
            ElseIf _fchat.InvokeRequired Then
                Dim d As New InvokeFizeSizeChangeCallback(AddressOf OnFileSize)
                _fchat.Invoke(d, New Object() {size})
            Else
                Dim sizeText As String = HRSize(size)
                _fchat.webViewLog.Document.InvokeScript("updatefilesize", New String() {CStr(_filechat.Hash), CStr(sizeText)})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches this worker everywhere it was registered: the transfer's four events, the
    ''' FileWorkers entry under Hash, and the ViewLogDownloadFileHelper entry under SaveHash. Errors
    ''' are swallowed, so repeated calls from normal and error paths do not throw.
    ''' </summary>
    Private Sub RemoveFileHandler()
        Try
            RemoveHandler _filechat.FileProgress, AddressOf OnFileProgress
            RemoveHandler _filechat.FileCompleted, Sub() OnFileCompleted()
            RemoveHandler _filechat.FileStatus, AddressOf OnFileStatusChange
            RemoveHandler _filechat.FileSize, AddressOf OnFileSize
            FileWorkers.Remove(_filechat.Hash)
            ViewLogDownloadFileHelper.RemoveFile(_filechat.SaveHash)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reports the final outcome to the page. The flags are tested in a fixed order: TimeOut, then
    ''' NoDevicesFound (sending only), LargerFile, Failed and Cancelled, and only when none is set
    ''' is the transfer a success. The first flag that is True picks the script. The worker unhooks
    ''' itself afterwards on every path, including errors.
    ''' </summary>
    Private Sub OnFileCompleted()
        Try
            If _fchat.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                _fchat.Invoke(d)
            Else
                Dim fstr As New System.Text.StringBuilder
                Dim extendStr As String = MODCommon.ICHAT_TABS.GetExtendsArg(Me.ChatKey)
                Dim msgStatusIcon As String = String.Empty
                If _filechat.FType = FileType.FileSend Then
                    UserID(_filechat._to)
                    ' In the send-side failure scripts, the third argument is CBit(Not
                    ' IsRetryFile) for timeout and no-device, the literal 2 for a file that is too
                    ' large, and 0 for a failure.
                    If _filechat.TimeOut Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Timeout", CBit(Not _filechat.IsRetryFile), msgStatusIcon})
                    ElseIf _filechat.NoDevicesFound Then
                        ' An empty ErrorMessage gets a default text with no extra class. An
                        ' existing message is kept and adds " status-alert", which is the only
                        ' path where msgStatusIcon is not empty.
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
                            _filechat.ErrorMessage = "No Device Found"
                        Else
                            msgStatusIcon = " status-alert"
                        End If
                        _fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, _filechat.ErrorMessage, CBit(Not _filechat.IsRetryFile), msgStatusIcon})
                    ElseIf _filechat.LargerFile Then
                        ' The default denial text is written back to the transfer only when no
                        ' error message is set yet.
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
                            _filechat.ErrorMessage = "Denied: Larger File Size"
                        End If
                        _fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, _filechat.ErrorMessage, CStr(2), msgStatusIcon})
                    ElseIf _filechat.Failed Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, "Failed", CStr(0), msgStatusIcon})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webViewLog.Document.InvokeScript("cancelsendingfile", New String() {_filechat.Hash})
                    Else
                        ' On success the page swaps the block from Hash to SaveHash. An audio file
                        ' also gets player HTML built from the file's URI, with its apostrophes
                        ' converted.
                        _fchat.webViewLog.Document.InvokeScript("sentfile", New String() {_filechat.Hash, _filechat.SaveHash})
                        If _isAudioFile Then
                            Dim audioHTML As String = HtmlHelper.GetAudioHTML(New Uri(_filechat.GetFullPath(_filechat.CreatedTime), True).AbsoluteUri.ConvertApostrophe())
                            _fchat.webViewLog.Document.InvokeScript("showaudiofile", New String() {_filechat.Hash, audioHTML})
                        End If

                    End If
                Else
                    UserID(_filechat._from)
                    ' Set for every completed receive, whatever the outcome tested below.
                    _fileReceived = True
                    If _filechat.TimeOut Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Timeout", CBit(Not _filechat.IsDownloadFile)})
                    ElseIf _filechat.LargerFile Then
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
                            _filechat.ErrorMessage = "Denied: Larger File Size"
                        End If
                        _fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, _filechat.ErrorMessage, CStr(0)})
                    ElseIf _filechat.Failed Then
                        _fchat.webViewLog.Document.InvokeScript("timeoutreceivingfile", New String() {_filechat.Hash, "Failed", CStr(0)})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webViewLog.Document.InvokeScript("cancelreceivingfile", New String() {_filechat.Hash})
                    Else
                        _fchat.webViewLog.Document.InvokeScript("filereceived", New String() {_filechat.Hash, _filechat.SaveHash})
                        ' Display width and height start at IMAGE_MAX_SIZE and go through
                        ' GetAvgSize for the saved file. They then size the thumbnail, and
                        ' GetOpenFileLeftTop derives its position from them.
                        If _isImageFile Then
                            Dim imgMaxW As Integer = IMAGE_MAX_SIZE
                            Dim imgMaxH As Integer = IMAGE_MAX_SIZE
                            Dim fPath As String = _filechat.GetFullPath(_filechat.CreatedTime)
                            ImageHelper.GetAvgSize(fPath, imgMaxW, imgMaxH)
                            Dim leftTop As Point = BrowserHelper.GetOpenFileLeftTop(imgMaxW, imgMaxH)
                            ' The fifth argument is 1 when the sender's display name equals the
                            ' form's LogUserName, and 0 otherwise.
                            _fchat.webViewLog.Document.InvokeScript("showsmallimage", New String() {_filechat.Hash, fPath, CStr(imgMaxW), CStr(imgMaxH), IIf(_fromDisplayname = _fchat.LogUserName, 1, 0), CStr(leftTop.X), CStr(leftTop.Y), _filechat.SaveHash, Actions.GetBigImageCss(imgMaxW, imgMaxH)})
                            ' Only downloaded files scroll. A forwarded image scrolls to
                            ' c_MessageID with 300 extra height, and any other image scrolls to
                            ' c_SaveHash. The audio branch below scrolls to the same ids without
                            ' extra height.
                            If _filechat.IsDownloadFile Then
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID), 300)
                                End If
                            End If
                        ElseIf _isAudioFile Then
                            Dim audioHTML As String = HtmlHelper.GetAudioHTML(New Uri(_filechat.GetFullPath(_filechat.CreatedTime), True).AbsoluteUri.ConvertApostrophe())
                            _fchat.webViewLog.Document.InvokeScript("receivershowaudiofile", New String() {_filechat.Hash, audioHTML})
                            If _filechat.IsDownloadFile Then
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID))
                                End If
                            End If
                        End If
                    End If
                End If
                ' Unhooks after reporting, so no further events from this transfer reach the form.
                RemoveFileHandler()
            End If
        Catch ex As Exception
            LogData(ex)
            ' Unhooks on error too, so a failing completion does not leave the worker registered.
            RemoveFileHandler()
        End Try
    End Sub

    ''' <summary>
    ''' True when the web view's body has any inner HTML, including an empty string. After a logged
    ''' exception the function returns its default, False.
    ''' </summary>
    Private Function HasContent() As Boolean
        Try
            Return _fchat.webViewLog.Document.Body.InnerHtml IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' True only for a downloaded, non-group file whose log row belongs to another user and has
    ''' type "S". The row is looked up in the table chosen from _createdTime, by the chat's user ID
    ''' and SaveHash. A missing row, any other case, or an exception gives False, the Boolean
    ''' default.
    ''' </summary>
    Private Function IsSenderFileDownload() As Boolean
        Try
            Dim downloadFile As Boolean = False
            If _filechat.IsDownloadFile AndAlso Not _filechat.IsGroupFile Then
                Dim logmsg As OM.OMDB.DTO.UserLog = OMLOGDB.GetLogMessage(OMLOGDB.CTableName(_createdTime), UserID(ChatKey), _filechat.SaveHash, "", False, False, True, 0L)
                If logmsg IsNot Nothing Then
                    If logmsg.UserID <> Client().UserId Then
                        downloadFile = logmsg.Type.Equals("S")
                    End If
                End If
            End If
            Return downloadFile
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' An omitted increaseHeight becomes 0, because Nothing converts to zero for Short. A missing
    ''' element is skipped silently.
    ''' </summary>
    Private Sub ScrollElement(id As String, Optional increaseHeight As Short = Nothing)
        Try
            Dim element As HtmlElement = _fchat.webViewLog.Document.GetElementById(id)
            If element IsNot Nothing Then
                _fchat.ScrollToElement(element, increaseHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "HTML"
    ''' <summary>
    ''' Builds the sender-side file block: an icon or thumbnail, the name and size, a "Preparing"
    ''' status, a 0% meter, cancel and retry controls, and for retries a refreshed bullet.
    ''' usernameHtml is always set; profileHtml is set only for conference keys. An exception
    ''' returns Nothing after logging.
    ''' </summary>
    Private Function FileUploadHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
        'filecontainer
        Try
            Dim fstr As New Text.StringBuilder()
            Dim cancelImagePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim fPath As String = _filechat.GetFullPath(_filechat.CreatedTime)
            ' filepath and fOpen begin as the same URI. filepath is then prepared for use inside
            ' single-quoted script strings, and fOpen for HTML attributes.
            Dim filepath As String = New Uri(fPath, True).AbsoluteUri
            Dim fOpen As String = New Uri(fPath, True).AbsoluteUri
            Dim fname As String = String.Empty
            Dim fext As String = System.IO.Path.GetFileName(_filechat.FileName)
            Dim fextHtml As String = System.Net.WebUtility.HtmlEncode(fext)
            Dim fsize As String = HRSize(_filechat._fileLength)
            Dim bim As String
            Dim user As LUser
            Dim sizeX As Long, sizeY As Long

            Dim fileClass As String
            Dim textSize As SizeF

            Dim strSize As String = String.Empty

            ' A conference key adds the profile HTML of the log user, since on this side the
            ' sender is the log user.
            If Me.ChatKey.Contains("conference") Then
                user = UserCollection.GetUser(CInt(_fchat.LogUserID))
                profileHtml = MODCommon.ICHAT_DESIGN.GetUserProfileHtml(user, _fchat.LogUserName)
            End If
            ' bim is the icon image for the file's extension; its bare file name is what
            ' errorimage falls back to when the thumbnail fails to load.
            bim = ImageHandler.GetExtensionImgString(fPath)
            fname = System.IO.Path.GetFileName(bim)

            Dim isImage As Boolean = ImageHandler.IsValidImageExtension(fPath)

            ' An apostrophe, or its percent-encoded typographic form, would end the quoted
            ' argument of OpenReceivedFile early. filepath therefore gets \' and the HTML entity
            ' 8217, while fOpen goes through ConvertCharacterToHTML.
            If filepath.Contains("'") OrElse filepath.Contains("%E2%80%99") Then
                fOpen = fOpen.ConvertCharacterToHTML
                filepath = filepath.Replace("'", "\'")
                filepath = filepath.Replace("’", "&#8217;")
                filepath = filepath.Replace("%E2%80%99", "&#8217;")
            End If
            ' %23 is the escaped '#', so this turns a mangled entity back into the apostrophe
            ' entity.
            If filepath.Contains("&%2339;") Then
                filepath = filepath.Replace("&%2339;", "&#39;")
            End If
            usernameHtml = MODCommon.ICHAT_DESIGN.GetDisplaynameHTML(_fchat.LogUserName, createdTime, "")
            With fstr
                Dim sentstatus As String
                ' Authenticated group files get the group chat's default bullet, unless this is a
                ' chat room on a peer client. Every other case shows "non-delivered".
                If Client().Authenticated AndAlso _filechat.IsGroupFile Then
                    If Not _filechat.IsChatRoom OrElse Not Client().IsPeerClient Then
                        sentstatus = HtmlHelper.GetBulletImage("", MODCommon.ICHAT_DESIGN.GetGroupChatDefaultMessageStatus())
                    Else
                        sentstatus = HtmlHelper.GetBulletImage("", "non-delivered")
                    End If
                Else
                    sentstatus = HtmlHelper.GetBulletImage("", "non-delivered")
                End If
                ' The outer div's id is the transfer hash, which the progress, status, size and
                ' completion scripts pass to the page. Images and audio also get s_file_container.
                .AppendFormat("<div id='{0}' class='file {1} {2}' onmouseover='showfilename(this)' onmouseout='hidefilename(this)'>", _filechat.Hash, fileClass, IIf(_isImageFile OrElse _isAudioFile, "s_file_container", "")).Append(vbCrLf)
                ' An image gets an inline thumbnail with id s_ followed by the hash. Its size
                ' comes from GetAvgSize, and clicking it opens the file through the host.
                If _isImageFile Then
                    Dim imgMaxW As Integer = IMAGE_MAX_SIZE
                    Dim imgMaxH As Integer = IMAGE_MAX_SIZE
                    ImageHelper.GetAvgSize(_filechat.GetFullPath(_filechat.CreatedTime), imgMaxW, imgMaxH)
                    .Append("<div class='small_file' style='display:inline;'>" & _
                            "<img id='s_" & _filechat.Hash & "' src=""" & fOpen & """ onerror=""javascript:errorimage(this, '" & fname & "')""  alt=""" & fextHtml & """ align=""absmiddle"" width='" & imgMaxW & "' height='" & imgMaxH & "' onclick=""window.external.OpenReceivedFile('" & filepath & "')"" />").Append(vbCrLf)
                    .Append("</div>")
                Else
                    .Append("<div class='file_format'><img src=""" & bim & """ alt=""" & fextHtml & """ align=""absmiddle"" onclick=""window.external.OpenReceivedFile('" & filepath & "')"" /></div>")
                    If _isAudioFile Then
                        .Append("<div class='audio_file'></div>")
                    End If
                End If
                ' For images, the width comes from the transfer's reported image size scaled by
                ' GetAvgSize. Audio keeps IMAGE_MAX_SIZE and adds 60. The right offset is that
                ' width plus 50, so an audio block ends up at IMAGE_MAX_SIZE plus 110.
                If _isImageFile OrElse _isAudioFile Then
                    Dim fileW As Integer = IMAGE_MAX_SIZE
                    Dim fileH As Integer = IMAGE_MAX_SIZE
                    If _isImageFile Then
                        _filechat.GetImageFileSize(sizeX, sizeY)
                        ImageHelper.GetAvgSize(CInt(sizeX), CInt(sizeY), fileW, fileH)
                    End If
                    textSize = GetTextSize(fext)
                    If _isAudioFile Then
                        fileW += 60
                    End If
                    strSize = String.Format(" w='{0}' style='right:{1}px'", textSize.Width, IIf(fileW > 0, fileW + 50, ""))
                End If
                ' isImage is tested on the full path, while _isImageFile was tested on the
                ' transfer's file name.
                .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(isImage, "s_file_block_size", ""), strSize)
                .Append("<div class='filename'>").Append(fextHtml).Append("</div>")
                .Append("<div class='filesize' style='display:none;'>").Append(fsize).Append("</div>")
                .Append("<div class='status'>" & ChangeLanguageForText("Preparing") & "</div>").Append(vbCrLf)
                .Append("<div class='sending'>")
                .Append("<div class='meter-container'>").Append(vbCrLf)
                ' The meter id carries the hash, so every transfer's meter has its own id.
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "' >").Append(vbCrLf)
                .Append("<div class='meter-value'>").Append(vbCrLf)
                .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='cancel_file' >").Append(vbCrLf)
                ' Cancelling updates the page first and then asks the host to cancel the send for
                ' this hash.
                .Append("<img src=""" & cancelImagePath & """ " & " alt=""Cancel"" onclick=""javascript:cancelsendingfile('" & _filechat.Hash & "');window.external.CancelSendingFile('" & _filechat.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>")
                .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                ' The hidden retry link passes the chat key, the standard date text, SaveHash and
                ' filepath, with every ' turned into the entity 39 so the single-quoted onclick
                ' stays intact.
                .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & Me.ChatKey & """,""" & ToStandardDateString(createdTime) & """, """ & _filechat.SaveHash & """, """ & filepath.Replace("'", "&#39;") & """) '>").Append(ChangeLanguageForText("Retry")).Append("</span>").Append(vbCrLf)
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")

                ' On a retry, the existing bubble b_ followed by SaveHash supplies its class and
                ' the class of its first image. A bullet with that status is then appended after
                ' the file block.
                If _filechat.IsRetryFile Then
                    Dim bubble As HtmlElement = _fchat.webViewLog.Document.GetElementById(String.Format("b_{0}", _filechat.SaveHash))
                    If bubble IsNot Nothing Then
                        Dim bubbleClass As String = bubble.GetAttribute("classname")
                        If Not String.IsNullOrEmpty(bubbleClass) Then
                            bubbleClass = bubbleClass.ToLower
                            If bubble.GetElementsByTagName("img").Count > 0 Then
                                Dim statusClass As String = bubble.GetElementsByTagName("img")(0).GetAttribute("classname")
                                If Not String.IsNullOrEmpty(statusClass) Then
                                    statusClass = statusClass.ToLower
                                    sentstatus = HtmlHelper.GetBulletImage("", statusClass)
                                    'Update bullet
                                    fstr.Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, bubbleClass, "", sentstatus, "", _filechat.IsChatRoom, createdTime, ChatKey, _fchat.LogUserName, False))
                                End If
                            End If
                        End If
                    End If
                End If
            End With
            Return fstr.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the receiver-side block: an icon and optional thumbnail or audio holder, name and
    ''' size, meter, accept and cancel controls, and hidden received, open, cancelled and download
    ''' sections. It ends with an optional status bullet. An exception returns Nothing after
    ''' logging.
    ''' </summary>
    Private Function FileUploadReceiveHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
        Try
            'OpenReceivedFile in Mod classes.
            Dim fstr As New System.Text.StringBuilder
            Dim acceptImagePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.accept, "accept.gif")
            Dim cancelImagePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim openFileImagePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            Dim fPath As String = _filechat.GetFullPath(_filechat.CreatedTime)
            Dim fOpen As String = New Uri(fPath, True).AbsoluteUri
            Dim filename As String
            Dim bim As String
            Dim isActiveWindow As Boolean = WinMod.IsActiveWindow(_fchat.Handle)
            ' Defaults to the "read" bullet; it is replaced only when IsSenderFileDownload finds a
            ' status class.
            Dim sentstatus As String = HtmlHelper.GetBulletImage("", "read")
            Dim fext As String = System.IO.Path.GetFileName(_filechat.FileName)
            Dim fextHtml As String = System.Net.WebUtility.HtmlEncode(fext)
            Dim fsize As String = HRSize(_filechat._fileLength)
            Dim strSize As String = String.Empty
            Dim sender As String = String.Empty
            Dim textSize As SizeF

            Dim user As LUser

            ' In a conference, the profile is looked up by the sender's display name, not by the
            ' log user.
            If Me.ChatKey.Contains("conference") Then
                user = UserCollection.GetUserByName(_fromDisplayname)
                profileHtml = MODCommon.ICHAT_DESIGN.GetUserProfileHtml(user, _fromDisplayname)
            End If

            bim = ImageHandler.GetExtensionImgString(fPath)
            filename = System.IO.Path.GetFileName(bim)

            ' Unlike the sender side, only fOpen is rewritten here, and it is what every
            ' receive-side onclick uses.
            If fOpen.Contains("'") OrElse fOpen.Contains("%E2%80%99") OrElse fOpen.Contains("’") Then
                fOpen = fOpen.ConvertCharacterToHTML
                fOpen = fOpen.Replace("%E2%80%99", "&#8217;")
            End If

            ' When the sender is the log user, the block shows a plain display name; otherwise it
            ' shows a "to" style name. With no sender name, usernameHtml is left as passed.
            If Not String.IsNullOrEmpty(_fromDisplayname) Then
                If _fchat.LogUserName.Equals(_fromDisplayname) Then
                    usernameHtml = MODCommon.ICHAT_DESIGN.GetDisplaynameHTML(_fromDisplayname, createdTime, "")
                Else
                    usernameHtml = MODCommon.ICHAT_DESIGN.GetToUserDisplaynameHTML(_fchat.LogUserName, _fromDisplayname, createdTime, "")
                End If
            End If

            With fstr
                ' The attribute helpers add tm and un. orghash is added only when SaveHash is set
                ' and differs from Hash.
                sender = GetTmArg(createdTime) & GetUnArg(_fromDisplayname)

                If _filechat.Hash <> _filechat.SaveHash AndAlso Not String.IsNullOrEmpty(_filechat.SaveHash) Then
                    sender &= GetOrgHashArg(_filechat.SaveHash)
                End If
                .AppendFormat("<div id='{0}' class='single_inline {2}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1}>", _filechat.Hash, sender, IIf(_isImageFile OrElse _isAudioFile, "r_file_container", "")).Append(vbCrLf)
                .Append("<div class='file_format'><img src=""" & bim & """ onclick='openreceivedfile(""" & _filechat.Hash & """,""" & fOpen & """)' alt=""" & fextHtml & """ align=""absmiddle"" /></div>")
                If _isImageFile Then
                    .Append("<div class='small_file'><img id='s_" & _filechat.Hash & "' onerror=""javascript:errorimage(this, '" & filename & "')"" alt=""" & fextHtml & """ onclick='openreceivedfile(""" & _filechat.Hash & """,""" & fOpen & """)' align=""absmiddle"" />")
                    .Append("</div>")
                ElseIf _isAudioFile Then
                    .Append("<div class='audio_file'></div>")
                End If
                'Check for sender.
                Dim isSender As Boolean = _fromDisplayname = _fchat.LogUserName

                ' The block width is the text width plus a margin. For example, text 150 wide
                ' gives 110+150=260, which is below 270, so 180 is added and w is 330. Text 200
                ' wide gives 310, so 140 is added and w is 340. Text 300 wide exceeds 270, so
                ' nothing is added and w is 300.
                If _isImageFile OrElse _isAudioFile Then
                    textSize = GetTextSize(fext & fsize)
                    Dim appendText As Short = 110
                    If _isImageFile OrElse _isAudioFile Then
                        If textSize.Width > 270 Then
                            appendText = 0
                        ElseIf appendText + textSize.Width < 270 Then
                            appendText += 70
                        Else
                            appendText += 30
                        End If
                    End If
                    strSize = String.Format(" w='{0}' ", textSize.Width + appendText)
                    strSize = MODCommon.ICHAT_DESIGN.GetChatStyles(strSize)
                    ' For the sender's own file, the styled width is replaced by an r attribute:
                    ' the text width, plus 10 when the message is forwarded.
                    If isSender Then
                        appendText = 0
                        If _filechat.IsForwardMessage Then
                            appendText = 10
                        End If
                        strSize = String.Format(" r='{0}' ", textSize.Width + appendText)
                    End If
                End If
                Dim leftStyle As String = String.Empty
                ' Outside the compact view, the sender's own block is shifted left by the text
                ' width plus 10. For a non-media file the width stays zero, giving left:-10px.
                If isSender AndAlso Not COMPACT_CHAT_VIEW Then
                    leftStyle = String.Format("left:-{0}px", textSize.Width + 10)
                End If
                .AppendFormat("<div class='single_inline_block {0}' {1} style='{2}'>", IIf(_isImageFile OrElse _isAudioFile, "r_file_block_size", ""), strSize, leftStyle)
                .Append("<div class='filename'>").Append(fextHtml).Append("</div>")
                .Append("<div class='filesize' style='display:none;'>").Append(fsize).Append("</div>")
                .Append("<div class='status'></div><br />").Append(vbCrLf)
                .Append("<div class='receiving'>")
                .Append("<div class='meter-container'>").Append(vbCrLf)
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "'>").Append(vbCrLf)
                .Append("<div class='meter-value'>").Append(vbCrLf)
                .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='accept' style='display:none'>").Append(vbCrLf)
                ' Accept starts hidden. Clicking it updates the page and then asks the host to
                ' accept this hash.
                .Append("<img src=""" & acceptImagePath & """ alt=""Accept"" onclick=""acceptfile('" & _filechat.Hash & "');window.external.Acceptfile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='cancel_file'>").Append(vbCrLf)
                .Append("<img src=""" & cancelImagePath & """ alt=""Cancel"" onclick=""javascript:cancelreceivingfile('" & _filechat.Hash & "');window.external.CancelReceivingFile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                .Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)

                ' The Open, Open Folder and Move links appear only for files the log user did not
                ' send. Each passes fOpen to the host.
                If Not isSender Then
                    .Append("<div class='openfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenReceivedFile('" & fOpen & "')"">" & ChangeLanguageForText("Open") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & fOpen & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & fOpen & "')"">" & ChangeLanguageForText("Move") & "</span>")
                    .Append("</div>")
                End If

                .Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                .Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='downloadfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                ' The hidden download link passes the chat key, the date, SaveHash, the file name
                ' and sender (quote-escaped, then HTML-encoded), the quote-escaped session ID, and
                ' three empty strings.
                .Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ViewLogDownloadFile('" & Me.ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(fext)) & "', '" & System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(_fromDisplayname)) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','','','') "">").Append(ChangeLanguageForText("Download")).Append("</span>").Append(vbCrLf)
                .Append("</div>")
                .Append("</div>")
                .Append("</div>").Append(vbCrLf)
                'sent bullet class
                If IsSenderFileDownload() Then
                    Dim msgStatus As String
                    _fchat.GetMessageStatusClass(_filechat.SaveHash, msgStatus)

                    If Not String.IsNullOrEmpty(msgStatus) Then
                        sentstatus = HtmlHelper.GetBulletImage("", msgStatus)
                        'Update bullet
                        .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, "filebullet", "", sentstatus, "", _filechat.IsChatRoom, createdTime, ChatKey, _fromDisplayname, False))
                    End If
                End If
            End With
            Return fstr.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Each helper pads its attribute with spaces, so appending several of them always yields
    ''' separate attributes.
    ''' </summary>
    Private Function GetTmArg(dt As Date) As String
        Return String.Format(" tm=""{0}"" ", dt.ToStandardDateString)
    End Function

    Private Function GetUnArg(name As String) As String
        ' The name is quote-escaped first and then HTML-encoded, so it fits both the attribute and
        ' any script that reads it.
        Return String.Format(" un=""{0}"" ", System.Net.WebUtility.HtmlEncode(name.EscapeSingleQuotes))
    End Function

    Private Function GetOrgHashArg(orgHash As String) As String
        Return String.Format(" orghash=""{0}"" ", orgHash.EscapeSingleQuotes)
    End Function


#End Region

#Region "Invoke Callback Methods"
    ''' <summary>
    ''' These delegate types let the handlers re-enter themselves on the form's thread through
    ''' Control.Invoke.
    ''' </summary>
    Delegate Sub InvokeProgressCallback(ByVal progress As Integer)
    Delegate Sub InvokeCompletedCallback()
    Delegate Sub InvokeStatusChangeCallback(status As String)
    Delegate Sub InvokeFizeSizeChangeCallback(size As Long)
#End Region
End Class
