Imports ICSharpCode.SharpZipLib.Core
Imports Microsoft.VisualBasic.ApplicationServices
Imports OM.File
Imports OM.OMDB
Imports System.IO
Imports OM.Common
''' <summary>
''' Drives one file transfer in a chat window. It registers itself in Util.FileWorkers under the
''' transfer Hash and writes the file bubble HTML into the window's browser. It then mirrors the
''' transfer's progress, status, size and completion events into page scripts, and detaches itself
''' once the transfer ends.
''' </summary>
Friend NotInheritable Class FileWorker
    ''' <summary>
    ''' The chat form whose webChat browser shows the bubble. Every event handler reaches the page
    ''' through it, so most handlers touch it without a null check.
    ''' </summary>
    Dim _fchat As ChatMaster = Nothing
    ''' <summary>
    ''' The transfer this worker tracks. Its Hash identifies the bubble elements that page scripts
    ''' update. Its SaveHash is the key used for logs, unread tracking and acknowledgements.
    ''' </summary>
    Dim _filechat As New FileTransfer
    ''' <summary>
    ''' Set to True only in the receive branch of OnFileCompleted, once a completion event for an
    ''' incoming file has been handled.
    ''' </summary>
    Dim _fileReceived As Boolean = False
    ''' <summary>
    ''' The sender's display name. Comparing it with Client.Displayname decides whether the local
    ''' user sent the file, which controls the Open/Move links and the bubble style.
    ''' </summary>
    Private _fromDisplayname As String
    ''' <summary>
    ''' Image detection runs first, and audio detection runs only when the file is not an image, so
    ''' at most one of these two flags is True.
    ''' </summary>
    Private _isImageFile As Boolean
    Private _isAudioFile As Boolean
    ''' <summary>
    ''' Creation time, with the 1900 sentinel already replaced by Now. OMLOGDB.CTableName uses it to
    ''' pick the log table for acknowledgements and log lookups.
    ''' </summary>
    Private _createdTime As DateTime
    ''' <summary>
    ''' Key of the chat tab. It is used to look up ExtendsChatArgs again later, and it is embedded
    ''' in the onclick handlers of the generated HTML.
    ''' </summary>
    Public ChatKey As String
    ''' <summary>
    ''' Shared by all instances, so only one worker at a time inserts its bubble into any chat
    ''' document.
    ''' </summary>
    Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Registers the worker and attaches the transfer events. It builds and inserts the bubble
    ''' unless the file is pending, then sends the provisional request for outgoing files and writes
    ''' the log. Offline sends are completed at once. New incoming files are accepted, put on a
    ''' timer, or dropped. A createdTime whose year is 1900 (the default) means "use the current
    ''' time".
    ''' </summary>
    Public Sub New(ByVal chatform As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal flchat As FileTransfer, Optional ByVal fromDisplayname As String = "", Optional ByVal isPendingFile As Boolean = False, Optional ByVal createdTime As Date = #1/1/1900#)
        Try
            ' Failures while registering the unread ID or adding to Util.FileWorkers are
            ' swallowed, so the worker still builds its bubble and attaches its handlers.
            Try
                chatform.AddUnReadMessageID(xArg, CType(flchat.Hash, String), True)
                Util.FileWorkers.Add(flchat.Hash, Me)
            Catch ex As Exception

            End Try
            _fchat = chatform
            _filechat = flchat
            _fromDisplayname = fromDisplayname
            ' The optional parameter defaults to 1/1/1900. Any date in that year is treated as
            ' "not given" and replaced with Now before it is stored or used in HTML and logs.
            If createdTime.Year = 1900 Then
                createdTime = Now
            End If
            _createdTime = createdTime
            ChatKey = xArg.Key
            ' Despite its name, this flag is the client's "do not auto-download" setting. A file
            ' the user explicitly asked to download (IsDownloadFile) always clears it. When the
            ' flag stays True, an incoming file is logged as "file received" and its handlers are
            ' removed instead of being accepted.
            Dim completeSilentMode As Boolean = Client().IsDonotFileAutoDownload
            If _filechat.IsDownloadFile Then
                completeSilentMode = False
            End If
            ' The handlers are attached before any HTML is built. RemoveFileHandler detaches all
            ' four later, on completion, in silent mode, or when the browser is gone.
            AddHandler flchat.FileCompleted, AddressOf OnFileCompleted
            AddHandler flchat.FileProgress, AddressOf OnFileProgress
            AddHandler flchat.FileStatus, AddressOf OnFileStatusChange
            AddHandler flchat.FileSize, AddressOf OnFileSize
            ' This local is passed unchanged to SaveLog as 0.
            Dim filesize As Short = 0
            Dim isProvisional = False
            Dim isSaveLog As Boolean = False
            Dim executeSaveLog As Boolean = False
            Dim message As String = String.Empty
            Dim id As Long
            Dim type As String
            Dim name As String
            Dim profilehtml As String = String.Empty
            _isImageFile = ImageHandler.IsValidImageExtension(_filechat.FileName)
            If Not _isImageFile Then
                _isAudioFile = ImageHandler.IsAudioFile(_filechat.FileName)
            End If

            ' The direction decides everything below. "S" uses the recipient id, the upload HTML
            ' and the provisional send. "R" uses the sender id and the receive HTML. Pending files
            ' get no HTML and no log entry in either branch.
            If _filechat.FType = FileType.Send Then
                type = "S"
                id = Modcommon.UserID(_filechat._to)
                If Not isPendingFile Then
                    isSaveLog = True
                    ' For outgoing files the log write is executed only in one-to-one chats. Room
                    ' and group sends are still logged, but SaveLog receives False for
                    ' executeSaveLog.
                    If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                        executeSaveLog = True
                    End If

                    ' The builder fills name and profilehtml through ByRef parameters. The
                    ' LoadContentToElementWithNameHTML call below needs them when no MessageID
                    ' exists.
                    message += FileUploadHTMLCode(createdTime, name, profilehtml)
                    ' Marks that ThreadSendSiIq must run after the bubble has been inserted into
                    ' the page.
                    isProvisional = True
                End If
            Else
                id = Modcommon.UserID(_filechat._from)
                type = "R"
                If Not isPendingFile Then
                    isSaveLog = True
                    ' FileUploadReceiveHTMLCode also marks the tab unread when the window is not
                    ' active. This runs before NewMessageExists is read a few lines below.
                    message += FileUploadReceiveHTMLCode(createdTime, name, profilehtml)
                End If

                ' For incoming files the log write executes only when the tab has new messages
                ' pending.
                If _fchat IsNot Nothing Then
                    executeSaveLog = xArg.NewMessageExists
                End If
            End If
            If Not String.IsNullOrEmpty(message) Then
                SyncLock _lock
                    ' Retry, explicit download, server-down and user-offline files already have an
                    ' element in the page. Their markup is loaded into that element instead of
                    ' being appended as a new message. The page is asked for any description and
                    ' workflow flag it holds for SaveHash, and these are appended first.
                    If _filechat.IsDownloadFile OrElse _filechat.IsRetryFile OrElse _filechat.IsServerDownFile OrElse _filechat.UserOfflineFile Then
                        If _fchat IsNot Nothing Then
                            Dim description As String = String.Empty
                            description = _fchat.webChat.Document.InvokeScript("getfiledescription", New String() {_filechat.SaveHash})
                            If Not String.IsNullOrEmpty(description) Then
                                message &= ICHAT_DESIGN.GetFileDescriptionHtml(description)
                            End If

                            ' The script result is converted with CBitToBoolean, so the page
                            ' returns a bit-like value rather than a Boolean.
                            Dim isWorkflow = CBitToBoolean(_fchat.webChat.Document.InvokeScript("isworkflowfile", New String() {_filechat.SaveHash}))
                            If isWorkflow Then
                                message &= BrowserHelper.GetWorkflowHtml()
                            End If

                            Dim loadsuccess As Boolean
                            ' With a MessageID, the existing container is found by the
                            ' c_<MessageID> id and retargeted to c_<SaveHash>. Without one, the
                            ' name and profile HTML produced by the builder are passed along so
                            ' the header can be rebuilt.
                            If Not String.IsNullOrEmpty(_filechat.MessageID) Then
                                loadsuccess = _fchat.LoadContentToElement(String.Format("c_{0}", _filechat.MessageID), String.Format("c_{0}", _filechat.SaveHash), message, _isImageFile, _filechat.FileDescription)
                            Else
                                loadsuccess = _fchat.LoadContentToElementWithNameHTML(String.Format("c_{0}", _filechat.SaveHash), message, name, profilehtml, _isImageFile, _filechat.FileDescription)
                            End If
                            'Load normally if script crash
                            If type = "R" AndAlso Not loadsuccess AndAlso _filechat.IsRetryFile AndAlso String.IsNullOrEmpty(_filechat.FileID) AndAlso _fchat IsNot Nothing Then
                                ' Fallback for an incoming retry with no FileID whose load into an
                                ' existing element failed. The receive HTML is rebuilt with
                                ' includeNameHeaderHtml True, so it carries its own header and
                                ' closing tags, and it is appended as a normal message with a date
                                ' header.
                                message = FileUploadReceiveHTMLCode(createdTime, name, profilehtml, True)
                                _fchat.DisplayDateHeader(xArg.Key, createdTime, False, False)
                                ' ignoreMark is True for received files; both Load_Content
                                ' overloads receive it.
                                Dim ignoreMark As Boolean = type = "R"
                                If Not String.IsNullOrEmpty(ChatKey) Then
                                    _fchat.Load_Content(xArg, ChatKey, message, ignoreMark, _filechat.SaveHash)
                                Else
                                    _fchat.Load_Content(message, ignoreMark, _filechat.SaveHash)
                                End If
                                ' The fallback also refreshes the recent tab entry, because the
                                ' file is shown as a new message rather than an update.
                                Actions.UpdateFileInRecentTab(xArg, _filechat._from, _filechat.FileName, fromDisplayname, _filechat.IsGroupFile)
                            End If
                        End If
                    Else
                        'Normal file
                        If _fchat IsNot Nothing Then
                            ' A fresh file gets a date header first, then its bubble is appended.
                            ' The keyed overload is used when ChatKey is set, otherwise the one
                            ' without xArg.
                            _fchat.DisplayDateHeader(xArg.Key, createdTime, False, False)
                            Dim ignoreMark As Boolean = type = "R"
                            If Not String.IsNullOrEmpty(ChatKey) Then
                                _fchat.Load_Content(xArg, ChatKey, message, ignoreMark, _filechat.SaveHash)
                            Else
                                _fchat.Load_Content(message, ignoreMark, _filechat.SaveHash)
                            End If
                        End If
                    End If
                End SyncLock
                ' Pumps the UI message queue after the insertion, before the send request thread
                ' is started.
                Application.DoEvents()

                ' Only non-pending outgoing files set isProvisional, so ThreadSendSiIq is reached
                ' only after their bubble exists in the page.
                If isProvisional Then
                    flchat.ThreadSendSiIq()
                End If
            End If
            If isSaveLog Then
                ' The status is chosen in order. It starts as "Pending" and becomes "file
                ' received" in silent mode. It is forced to "offline" when the client is not
                ' authenticated, or when this is a chat room and the client is a peer client; the
                ' offline case wins.
                Dim status As String = "Pending"
                If completeSilentMode Then
                    status = "file received"
                End If
                If Not Client().Authenticated OrElse (xArg.IsChatRoom AndAlso Client().IsPeerClient) Then
                    status = "offline"
                End If
                _filechat.SaveLog(status, filesize, createdTime, executeSaveLog)
            End If
            Try
                ' The same offline condition as the log status. In that case the transfer is
                ' completed immediately, stored as an offline message and closed. Exit Sub then
                ' skips the accept logic below.
                If Not Client().Authenticated OrElse (xArg.IsChatRoom AndAlso Client().IsPeerClient) Then
                    ' OnFileCompleted runs synchronously here, so the bubble switches to its final
                    ' state before the offline message is saved.
                    OnFileCompleted()
                    If xArg.IsChatRoom Then
                        ' A chat room stores the room id and tab key. The one-to-one branch stores
                        ' the recipient id and the names of both users looked up by id. Both pass
                        ' the file name, path, size, SilentMode, SID and IsRetryFile.
                        frmMain.Saveofflinemsg(Now, Client().UserId, chatform.chatRoomID1, xArg.Key, UserCollection.GetUser(Modcommon.UserID(_filechat._from)).Name, _filechat.SaveHash, "", "", "", "", "", False, False, False, True, "", IO.Path.GetFileName(_filechat.FileName), _filechat.FileName, _filechat.GetFileSize, _filechat.SilentMode, 0, "", True, "", "", "", xArg.IsChatRoom, _filechat.SID, _filechat.IsRetryFile, "", False, False)
                    Else
                        frmMain.Saveofflinemsg(Now, Client().UserId, CType(Modcommon.UserID(_filechat._to), Long), UserCollection.GetUser(CType(Modcommon.UserID(_filechat._to), Long)).Name, UserCollection.GetUser(CType(Modcommon.UserID(_filechat._from), Long)).Name, _filechat.SaveHash, "", "", "", "", "", False, False, False, True, "", IO.Path.GetFileName(_filechat.FileName), _filechat.FileName, _filechat.GetFileSize, _filechat.SilentMode, 0, "", True, "", "", "", xArg.IsChatRoom, _filechat.SID, _filechat.IsRetryFile, "", False, False)
                    End If
                    _filechat.CloseFile(True)
                    Exit Sub
                End If
            Catch ex As Exception
                ' Any failure in the offline path is logged, the file is closed, and construction
                ' stops before the accept logic.
                LogData(ex)
                _filechat.CloseFile(True)
                Exit Sub
            End Try


            ' Only brand-new incoming files reach this point: received, not pending, and not
            ' user-offline.
            If type = "R" AndAlso Not isPendingFile AndAlso Not _filechat.UserOfflineFile Then
                If Not completeSilentMode Then
                    ' Accept at once when the client is active, or when the file belongs to a room
                    ' or group shown in a chat form. Otherwise StartTimer(False) defers handling.
                    If Client().IsActive OrElse (_fchat IsNot Nothing AndAlso (xArg.IsChatRoom OrElse xArg.IsGroupChat)) Then
                        _filechat.Acceptfile()
                    Else
                        _filechat.StartTimer(False)
                    End If
                Else
                    ' In silent mode the worker detaches its handlers and the transfer is removed
                    ' from its collection, so no progress or completion reaches the page.
                    RemoveFileHandler()
                    _filechat.RemoveFromCollection()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Delegate Sub InvokeProgressCallback(ByVal progress As Integer)
    ''' <summary>
    ''' Forwards progress to the page's fileprogress script. The displayed value comes from
    ''' _filechat.PProgress; the progress argument only decides when to pump messages. Does nothing
    ''' for a user-offline file while the form is not loaded.
    ''' </summary>
    Private Sub OnFileProgress(ByVal progress As Short)
        Try
            If _filechat.UserOfflineFile AndAlso Not _fchat.IsLoaded Then
                Exit Sub
            End If
            ' Progress events can arrive off the UI thread. The call is re-posted through
            ' Control.Invoke so the browser document is touched only on its own thread.
            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _fchat.webChat.Invoke(d, New Object() {progress})
            Else
                ' Pumps UI messages on every value divisible by 5. For example, 0, 5, 10 … 100
                ' each trigger DoEvents, while 3 or 7 do not.
                If progress Mod 5 = 0 Then
                    Application.DoEvents()
                End If
                ' If the browser control has been disposed, the worker detaches itself, so later
                ' events stop reaching a dead control.
                If _fchat.webChat IsNot Nothing AndAlso _fchat.webChat.IsDisposed Then
                    RemoveFileHandler()
                    Exit Sub
                End If
                _fchat.webChat.Document.InvokeScript("fileprogress", New String() {_filechat.Hash, _filechat.PProgress})
            End If
        Catch ex As Exception
            ' A disposed-object exception is recognised by its message text and also detaches the
            ' handlers. Other exceptions are silently ignored here.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandler()
            End If
        End Try
    End Sub

    Public Delegate Sub InvokeStatusChangeCallback(status As String)
    ''' <summary>
    ''' Passes a status text to the page's filestatus script for this Hash. It returns early when
    ''' the form is missing or disposed.
    ''' </summary>
    Private Sub OnFileStatusChange(ByVal status As String)
        Try
            If _fchat Is Nothing OrElse _fchat.IsDisposed Then
                Exit Sub
            End If
            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeStatusChangeCallback(AddressOf OnFileStatusChange)
                _fchat.webChat.Invoke(d, New Object() {status})
            Else
                _fchat.webChat.Document.InvokeScript("filestatus", New String() {_filechat.Hash, status})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Delegate Sub InvokeFizeSizeChangeCallback(size As Long)
    ''' <summary>
    ''' Formats the byte count with HRSize and sends it to the updatefilesize script. It returns
    ''' early if the form is disposed.
    ''' </summary>
    Private Sub OnFileSize(ByVal size As Long)
        Try
            If _fchat.IsDisposed Then
                Exit Sub
            End If
            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeFizeSizeChangeCallback(AddressOf OnFileSize)
                _fchat.webChat.Invoke(d, New Object() {size})
            Else
                Dim filesize As String = HRSize(size)
                _fchat.webChat.Document.InvokeScript("updatefilesize", New String() {_filechat.Hash, filesize})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches all four transfer handlers and removes the worker from Util.FileWorkers by Hash.
    ''' Errors are swallowed, and it is called from several paths (progress, completion, silent
    ''' mode), so it may run more than once.
    ''' </summary>
    Private Sub RemoveFileHandler()
        Try
            RemoveHandler _filechat.FileProgress, AddressOf OnFileProgress
            RemoveHandler _filechat.FileCompleted, AddressOf OnFileCompleted
            RemoveHandler _filechat.FileStatus, AddressOf OnFileStatusChange
            RemoveHandler _filechat.FileSize, AddressOf OnFileSize
            Util.FileWorkers.Remove(_filechat.Hash)
        Catch ex As Exception

        End Try

    End Sub

    Public Delegate Sub InvokeCompletedCallback()
    ''' <summary>
    ''' Final handling of a transfer. Control is marshalled to the form's thread. For sends,
    ''' TimeOut, NoDevicesFound, LargerFile, Failed and Cancelled are checked in that order, and the
    ''' first match picks the page script; otherwise the file counts as sent. Receives do the same
    ''' after sending read/delivery acknowledgements. Every non-exceptional path ends by detaching
    ''' the worker.
    ''' </summary>
    Private Sub OnFileCompleted()
        Try
            If _fchat.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                _fchat.Invoke(d)
            Else
                Dim sb As New System.Text.StringBuilder
                ' The tab arguments are looked up again by ChatKey. This can yield Nothing, which
                ' the receive branch checks before sending acknowledgements.
                Dim ext = Modcommon.ICHAT_TABS.GetExtendsArg(ChatKey)
                Dim fileway As String = String.Empty
                If _filechat.FType = FileType.Send Then
                    Dim id As Long = Modcommon.UserID(_filechat._to)

                    If _filechat.TimeOut Then
                        ' The third script argument is a bit. For timeouts and no-device errors it
                        ' is 1 unless the file is a retry, so a retried file gets a different
                        ' failure display.
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", {_filechat.Hash, "Timeout", CBit(Not _filechat.IsRetryFile), fileway})
                    ElseIf _filechat.NoDevicesFound Then
                        ' A missing error message is filled with the default text. An existing one
                        ' adds the " status-alert" class instead, so the error keeps its own text
                        ' and is shown as an alert.
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
                            _filechat.ErrorMessage = "No Device Found"
                        Else
                            fileway &= " status-alert"
                        End If
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", {_filechat.Hash, _filechat.ErrorMessage, CBit(Not _filechat.IsRetryFile), fileway})
                    ElseIf _filechat.LargerFile Then
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
                            _filechat.ErrorMessage = "Denied: Larger File Size"
                        End If
                        ' An oversized file passes the fixed value 2 as the bit argument. In rooms
                        ' and groups the message is also marked server-delivered so its bullet
                        ' does not stay undelivered.
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", {_filechat.Hash, _filechat.ErrorMessage, 2, fileway})
                        If ext.IsChatRoom OrElse ext.IsGroupChat Then
                            _fchat.SetServerDeliveredMessage(ext, _filechat.Hash, True)
                        End If
                    ElseIf _filechat.Failed Then
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", {_filechat.Hash, "Failed", 0, fileway})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webChat.Document.InvokeScript("cancelsendingfile", {_filechat.Hash})
                    Else
                        ' Success marks the bubble sent and links Hash to SaveHash. An audio file
                        ' also gets a player built from its file URI. OpenFile then runs a queued
                        ' open task if one exists.
                        _fchat.webChat.Document.InvokeScript("sentfile", {_filechat.Hash, _filechat.SaveHash})
                        If _isAudioFile Then
                            ' The path is turned into an absolute file URI and its apostrophes are
                            ' converted, so the URL can be embedded in the player HTML.
                            Dim audioHTML = HtmlHelper.GetAudioHTML(ConvertApostrophe(New Uri(_filechat.GetFullPath(CDate(_filechat.CreatedTime)), True).AbsoluteUri))
                            _fchat.webChat.Document.InvokeScript("showaudiofile", {_filechat.Hash, audioHTML})
                            _fchat.ScrollToBottom(ext, True, False)
                        End If
                        OpenFile(_filechat.GetFullPath(CDate(_filechat.CreatedTime)))
                    End If
                Else
                    ' Acknowledgements are skipped for silent transfers, for files the local user
                    ' originally sent and is now re-downloading, and when the tab cannot be found.
                    If Not _filechat.SilentMode AndAlso Not IsSenderFileDownload() AndAlso ext IsNot Nothing Then
                        ' If the chat window is active and the client is active, a displayed
                        ' report is sent. Otherwise the file is recorded as unread, and a
                        ' one-to-one chat gets a delivery report. Rooms and groups send nothing in
                        ' that case.
                        If Actions.IsChatWindowActive(_fchat, ext) AndAlso Client.IsActive Then
                            MessageAcknowledgement.SendDisplayedReport(New OM.Packet.Jid(ChatKey), _filechat.SaveHash, OMLOGDB.CTableName(_createdTime), False, _filechat.IsChatRoom)
                        Else
                            UnreadMessageCollection.Add(ChatKey, _filechat.SaveHash, _createdTime, False)
                            If Not ext.IsGroupChat AndAlso Not ext.IsChatRoom Then
                                MessageAcknowledgement.SendDeliveryReport(New OM.Packet.Jid(ChatKey), _filechat.SaveHash, OMLOGDB.CTableName(_createdTime))
                            End If
                        End If
                    End If
                    Dim userid As Long = Modcommon.UserID(_filechat._from)
                    _fileReceived = True
                    ' Same ordering as the send branch. Receive timeouts pass a bit that is 1
                    ' unless the file was explicitly downloaded. Oversized and failed files pass
                    ' 0.
                    If _filechat.TimeOut Then
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile", {_filechat.Hash, "Timeout", CBit(Not _filechat.IsDownloadFile)})
                    ElseIf _filechat.LargerFile Then
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
                            _filechat.ErrorMessage = "Denied: Larger File Size"
                        End If
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile", {_filechat.Hash, _filechat.ErrorMessage, 0})
                    ElseIf _filechat.Failed Then
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile", {_filechat.Hash, "Failed", 0})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webChat.Document.InvokeScript("cancelreceivingfile", {_filechat.Hash})
                    Else
                        ' On success, images and audio are shown inline and the view is scrolled.
                        ' Other file types only switch the bubble to received before OpenFile
                        ' runs.
                        _fchat.webChat.Document.InvokeScript("filereceived", {_filechat.Hash, _filechat.SaveHash})
                        If _isImageFile Then
                            ' Width and height start at IMAGE_MAX_SIZE and are passed to
                            ' GetAvgSize with the file path before they size the thumbnail and
                            ' compute where the opened image goes.
                            Dim width As Integer = IMAGE_MAX_SIZE
                            Dim height As Integer = IMAGE_MAX_SIZE
                            Dim fullpath = _filechat.GetFullPath(CDate(_filechat.CreatedTime))
                            ImageHelper.GetAvgSize(fullpath, width, height)
                            Dim expected = BrowserHelper.GetOpenFileLeftTop(width, height)
                            ' The fifth script argument is 1 when the sender's display name equals
                            ' the local display name, and 0 otherwise.
                            _fchat.webChat.Document.InvokeScript("showsmallimage", {_filechat.Hash, fullpath, width, height, IIf(_fromDisplayname = Client.Displayname, 1, 0), expected.X, expected.Y, _filechat.SaveHash, Actions.GetBigImageCss(width, height)})
                            ' A live transfer scrolls to the bottom. An explicit non-forwarded
                            ' download scrolls to its own c_<SaveHash> container. A forwarded
                            ' download scrolls to c_<MessageID>, with 300 extra height for images.
                            If Not _filechat.IsDownloadFile Then
                                _fchat.ScrollToBottom(ext, True, False)
                            ElseIf CBit(_filechat.IsForwardMessage) = False Then
                                ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                            ElseIf CBit(_filechat.IsForwardMessage) Then
                                ScrollElement(String.Format("c_{0}", _filechat.MessageID), 300)
                            End If
                        ElseIf _isAudioFile Then
                            Dim audioHTML = HtmlHelper.GetAudioHTML(ConvertApostrophe(New Uri(_filechat.GetFullPath(CDate(_filechat.CreatedTime)), True).AbsoluteUri))
                            _fchat.webChat.Document.InvokeScript("receivershowaudiofile", {_filechat.Hash, audioHTML})
                            If Not _filechat.IsDownloadFile Then
                                _fchat.ScrollToBottom(ext, True, False)
                            ElseIf CBit(_filechat.IsForwardMessage) = False Then
                                ScrollElement(String.Format("c_{0}", _filechat.SaveHash))
                            ElseIf CBit(_filechat.IsForwardMessage) Then
                                ScrollElement(String.Format("c_{0}", _filechat.MessageID))
                            End If
                        End If
                        OpenFile(_filechat.GetFullPath(CDate(_filechat.CreatedTime)))
                    End If
                End If
                ' The handlers are detached only after a successful pass. If an exception is
                ' thrown above, it is logged and the worker stays registered.
                RemoveFileHandler()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the completed file only when someone registered a task named
    ''' OpenDownloadFile_&lt;SaveHash&gt;. The path is passed in the message Body. Without that task
    ''' nothing happens, so finished transfers do not open automatically.
    ''' </summary>
    Private Sub OpenFile(ByVal fileFullPath As String)
        Try
            Dim taskName As String = String.Format("OpenDownloadFile_{0}", _filechat.SaveHash)
            If Not ToDoDelegateArgTask.CheckTaskExists(taskName) Then
                Exit Sub
            End If
            Dim msg As New OM.Packet.protocol.client.Message With {.Body = fileFullPath}
            ToDoDelegateArgTask.DoTask(taskName, msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True only for an explicit download in a one-to-one chat whose log entry (looked up by
    ''' SaveHash in the table for _createdTime) has type "S" and a user id other than the current
    ''' client. The receive HTML uses it to add the original sender's bullet, and OnFileCompleted
    ''' uses it to skip acknowledgements. If an exception is caught, the function falls through and
    ''' returns False.
    ''' </summary>
    Private Function IsSenderFileDownload() As Boolean
        Try
            Dim ext = Modcommon.ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim forceMark As Boolean = False
            If _filechat.IsDownloadFile AndAlso Not ext.IsGroupChat AndAlso Not ext.IsChatRoom Then
                Dim logmsg = OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(_createdTime), Modcommon.UserID(ChatKey), _filechat.SaveHash, "", False, False, True, 0)
                If logmsg IsNot Nothing Then
                    If logmsg.UserID <> Client.UserId Then
                        forceMark = logmsg.Type.Equals("S")
                    End If
                End If
            End If
            Return forceMark
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Scrolls the chat to the element with the given id, passing increaseHeight as extra offset.
    ''' Missing elements are ignored, so a stale id is harmless.
    ''' </summary>
    Private Sub ScrollElement(ByVal id As String, Optional increaseHeight As Short = 0)
        Try
            Dim ext As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim element As HtmlElement = _fchat.webChat.Document.GetElementById(id)
            If element IsNot Nothing Then
                _fchat.ScrollToElement(ext, element, increaseHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the sender-side bubble HTML. Fresh files get a full message wrapper with name, bullet
    ''' and closing tags. Retry, download, server-down and user-offline files get only the inner
    ''' file markup, because an existing container receives it. usernameHtml and profileHtml are
    ''' returned ByRef for the caller's header logic.
    ''' </summary>
    Private Function FileUploadHTMLCode(ByVal createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
        Try
            Dim sb As New System.Text.StringBuilder
            Dim img_cl = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim link As String = _filechat.GetFullPath(createdTime)
            Dim extentionImg As String
            ' Both the link used in script calls and the link shown as the image source start as
            ' the same absolute file URI. They are escaped differently below.
            Dim realLink As String = New Uri(link, True).AbsoluteUri
            Dim showLink As String = New Uri(link, True).AbsoluteUri
            Dim status As String = String.Empty
            Dim bulletImage As String
            Dim filename As String = IO.Path.GetFileName(_filechat.FileName)
            Dim filenameHtml As String = System.Net.WebUtility.HtmlEncode(filename)
            Dim filenameArg As String = System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename))
            Dim filesize As String = HRSize(_filechat._fileLength)
            Dim img_file As String
            Dim imgExtArg As String
            Dim labelSize As SizeF
            Dim modifiedMessage As String = String.Empty
            Dim ext = Modcommon.ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim filesize_lenght As Short = 0
            Dim big_img As String = String.Empty
            Dim width As Integer = IMAGE_MAX_SIZE
            Dim heigh As Integer = IMAGE_MAX_SIZE
            Dim img_style As String = String.Empty
            ' In rooms and groups the local user's profile HTML is prepared, so the bubble can
            ' show an avatar.
            If ext.IsChatRoom OrElse ext.IsGroupChat Then
                Dim lu = UserCollection.GetUser(Client.UserId)
                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(lu, Client.Displayname)
            End If
            extentionImg = ImageHandler.GetExtensionImgString(link)
            imgExtArg = IO.Path.GetFileName(extentionImg)

            ' For images the averaged display size decides the big-image CSS. The big-img class is
            ' added only when that CSS is not empty.
            If _isImageFile Then
                ImageHelper.GetAvgSize(_filechat.GetFullPath(CDate(_filechat.CreatedTime)), width, heigh)
                img_style = Actions.GetBigImageCss(width, heigh)
                If Not String.IsNullOrEmpty(img_style) Then
                    big_img = String.Format("{0} big-img", Actions.GetFileImageCss(_filechat.FileDescription))
                End If
            End If

            ' Apostrophes would end the single-quoted JavaScript strings inside onclick. The
            ' straight apostrophe is backslash-escaped, and the curly one, raw or percent-encoded,
            ' becomes the HTML entity. The shown link gets its own HTML character conversion
            ' instead.
            If realLink.Contains("'") OrElse realLink.Contains("%E2%80%99") Then
                showLink = ConvertCharacterToHTML(showLink)
                realLink = realLink.Replace("'", "\'")
                realLink = realLink.Replace("’", "&#8217;")
                realLink = realLink.Replace("%E2%80%99", "&#8217;")
            End If
            ' Turns a percent-encoded '#' inside an apostrophe entity back into the literal &#39;
            ' entity.
            If realLink.Contains("&%2339;") Then
                realLink = realLink.Replace("&%2339;", "&#39;")
            End If
            usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(Client.Displayname, createdTime, "")
            With sb
                ' An authenticated client in a room or group uses the group default status for the
                ' bullet, except in a chat room when it is a peer client. Everything else starts
                ' as non-delivered, using the lock variant in secure chats.
                If Client.Authenticated AndAlso (ext.IsChatRoom OrElse ext.IsGroupChat) AndAlso (Not ext.IsChatRoom OrElse Not Client.IsPeerClient) Then
                    bulletImage = HtmlHelper.GetBulletImage("", ICHAT_DESIGN.GetGroupChatDefaultMessageStatus())
                Else
                    bulletImage = HtmlHelper.GetBulletImage("", IIf(_fchat.IsSecureChat(ext), "lock-non-delivered", "non-delivered"))
                End If
                ' The wrapper is opened only for fresh sends. The same condition further down
                ' appends the closing div and separator, so the tags stay balanced in both cases.
                If Not _filechat.IsRetryFile AndAlso Not _filechat.IsDownloadFile AndAlso Not _filechat.IsServerDownFile AndAlso Not _filechat.UserOfflineFile Then
                    ' An empty display name means this message continues a run from the same
                    ' sender. The profile picture is then dropped and the message arrow hidden.
                    Dim tmpUsernameHtml As String = _fchat.GetDisplaynameHtml()
                    Dim HtmlMultiSelection = BrowserHelper.GetMultiSelectionMessageHtml(ext, _filechat.Hash)
                    If String.IsNullOrEmpty(tmpUsernameHtml) Then
                        profileHtml = String.Empty
                    End If
                    ' In the compact view the name and avatar sit above the bullet, and the
                    ' multi-selection control follows it. Otherwise the multi-selection control
                    ' comes first, and the avatar and name go inside the message div.
                    If COMPACT_CHAT_VIEW Then
                        .Append("<div class='name-container'>")
                        .Append(profileHtml)
                        .Append(tmpUsernameHtml)
                        .Append("</div>")
                    Else
                        .Append(HtmlMultiSelection)
                    End If
                    .Append("<div class='bottom_8_sep'></div>")
                    .Append(ICHAT_DESIGN.GetBulletMessage(_filechat.Hash, bulletImage, " filebullet " & IIf(_fchat.IsSecureChat(ext), "lock_bullet", ""), IIf(_fchat.IsSecureChat(ext), "height:12pt", ""), ext.IsChatRoom, createdTime, ext.Key, Client.Displayname, ext.IsGroupChat))
                    If COMPACT_CHAT_VIEW Then
                        .Append(HtmlMultiSelection)
                    End If
                    If Not String.IsNullOrEmpty(tmpUsernameHtml) Then
                        big_img &= " edge-free"
                    End If
                    .Append("<div id='c_" & _filechat.Hash & "' " & GetTmArg(createdTime) & GetUnArg(Client.Displayname) & " class='" & ICHAT_DESIGN.GetMessageCSS(Client.Displayname) & IIf(String.IsNullOrEmpty(tmpUsernameHtml), " hide_message_arrow", "") & big_img & "'>")
                    If Not COMPACT_CHAT_VIEW Then
                        .Append(profileHtml)
                        .Append(tmpUsernameHtml)
                    End If
                End If
                ' The inner file div takes Hash as its id, so the fileprogress, filestatus and
                ' updatefilesize scripts can find it. Image and audio files get the
                ' s_file_container class.
                .AppendFormat("<div id='{0}' class='file {1} {4}' {2} {3} onmouseover='showfilename(this)' onmouseout='hidefilename(this)'>", _filechat.Hash, img_file, GetUnArg(Client.Displayname), GetTmArg(createdTime), IIf(_isImageFile OrElse _isAudioFile, "s_file_container", "")).Append(vbCrLf)
                If _isImageFile Then
                    ' The thumbnail loads the file itself. onerror passes the extension icon name
                    ' so the page can fall back to it. Clicking calls OpenOrDownloadFile with the
                    ' escaped link, chat key, date, SaveHash, file name and sender.
                    .Append("<div class='small_file" & img_style & "' style='display:inline;'><img id='s_" & _filechat.Hash & "' src=""" & showLink & """ onerror=""javascript:errorimage(this, '" & imgExtArg & "')""  alt=""" & filenameHtml & """ align=""absmiddle"" width='" & width & "' height='" & heigh & "' onclick=""window.external.OpenOrDownloadFile('" & realLink & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & filenameArg & "', '" & EscapeScriptArg(Client.Displayname) & "','','','','','')"" />").Append(vbCrLf).Append("</div>")
                Else
                    .Append("<div class='file_format'><img id='s_" & _filechat.Hash & "' src=""" & extentionImg & """ alt=""" & filenameHtml & """ align=""absmiddle"" onclick=""window.external.OpenOrDownloadFile('" & realLink & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & filenameArg & "', '" & EscapeScriptArg(Client.Displayname) & "','','','','','')"" /></div>")
                    If _isAudioFile Then
                        .Append("<div class='audio_file'></div>")
                    End If
                End If
                ' Measures the file name and adds 25 for forwarded messages, but the computed
                ' width is not used in the markup.
                If _isImageFile OrElse _isAudioFile Then
                    labelSize = GetTextSize(filename)
                    If CBit(_filechat.IsForwardMessage) Then
                        filesize_lenght += 25
                    End If
                    Dim w As Integer = CInt(labelSize.Width + 5 + filesize_lenght)
                End If
                .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(_isImageFile OrElse _isAudioFile, "s_file_block_size", ""), modifiedMessage)
                .Append("<div class='filename'>").Append(filenameHtml).Append("</div>")
                .Append("<div class='filesize' style='display:none;'>").Append(filesize).Append("</div>")
                ' Every send starts in the "Preparing" state with a 0% meter and a cancel button.
                ' Later status and progress scripts update these elements by Hash.
                .Append(String.Concat("<div class='status'>", ChangeLanguageForText("Preparing"), "</div>")).Append(vbCrLf)
                .Append("<div class='sending'>")
                .Append("<div class='meter-container'>").Append(vbCrLf)
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "' >").Append(vbCrLf)
                .Append("<div class='meter-value'>").Append(vbCrLf)
                .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("<div class='cancel_file' >").Append(vbCrLf)
                ' Cancelling updates the page first (cancelsendingfile) and then asks the host to
                ' cancel through window.external.
                .Append("<img src=""" & img_cl & """ " & " " & "alt=""Cancel"" onclick=""javascript:cancelsendingfile('" & _filechat.Hash & "');window.external.CancelSendingFile('" & _filechat.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                .Append("</div>")
                .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(vbCrLf)
                ' The retry link's path uses &#39; for apostrophes, because it sits in a
                ' double-quoted JavaScript call inside a single-quoted attribute.
                .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & ChatKey & """,""" & ToStandardDateString(createdTime) & """, """ & _filechat.SaveHash & """, """ & realLink.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(vbCrLf)
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                ' For a retry, the class of the existing b_<SaveHash> bullet and of its first
                ' image are copied into a new bubble bullet, so the earlier delivery state stays
                ' visible. Nothing is added if the bullet, its class or its image is missing.
                If _filechat.IsRetryFile Then
                    Dim _b = _fchat.webChat.Document.GetElementById(String.Format("b_{0}", _filechat.SaveHash))
                    If _b IsNot Nothing Then
                        Dim classname As String = _b.GetAttribute("classname")
                        If Not String.IsNullOrEmpty(classname) Then
                            classname = classname.ToLower()
                            Dim ico As HtmlElement
                            Dim icoClass As String
                            If _b.GetElementsByTagName("img").Count > 0 Then
                                ico = _b.GetElementsByTagName("img")(0)
                                icoClass = ico.GetAttribute("classname")
                                If Not String.IsNullOrEmpty(icoClass) Then
                                    icoClass = icoClass.ToLower()
                                    bulletImage = HtmlHelper.GetBulletImage("", icoClass)
                                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, classname, "", bulletImage, "", ext.IsChatRoom, createdTime, ext.Key, Client.Displayname, ext.IsGroupChat))
                                End If
                            End If
                        End If
                    End If
                End If
                ' Quick-forward and reaction controls are added for every send, whether fresh or
                ' refilled.
                .Append(HtmlHelper.GetQuickForwardHtml(_filechat.SaveHash, False, False, ""))
                Dim outerHtmlReact As String
                outerHtmlReact = BrowserHelper.GetReactEmojiHtml(ext.Key)
                .Append(outerHtmlReact)
                ' This closes the wrapper opened for fresh sends and adds the bubble bullet and
                ' any description. For images with a width, the description box is pinned to that
                ' pixel width, for example style='width:240px;' for a 240-pixel thumbnail.
                If Not _filechat.IsRetryFile AndAlso Not _filechat.IsDownloadFile AndAlso Not _filechat.IsServerDownFile AndAlso Not _filechat.UserOfflineFile Then
                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.Hash, IIf(_fchat.IsSecureChat(ext), "lock_bullet", ""), IIf(_fchat.IsSecureChat(ext), "height:12pt", ""), bulletImage, "", ext.IsChatRoom, createdTime, ext.Key, Client.Displayname, ext.IsGroupChat))
                    If Not String.IsNullOrEmpty(_filechat.FileDescription) Then
                        Dim description As String = _filechat.FileDescription
                        Dim descriptionhtml = ICHAT_DESIGN.GetFileDescriptionHtml(description)
                        If _isImageFile AndAlso width > 0 AndAlso Not String.IsNullOrEmpty(descriptionhtml) Then
                            descriptionhtml = descriptionhtml.Replace("<div class='file-description'>", String.Concat("<div class='file-description' style='width:", width, "px;'>"))
                        End If
                        .Append(descriptionhtml).Append(vbCrLf)
                    End If
                    Dim _outerHtmlReact = BrowserHelper.GetReactedEmojiHtml(_filechat.SaveHash, True, "", False)
                    .Append(BrowserHelper.GetExtraMessageHtml(ext, _filechat.Hash))
                    .Append("</div>").Append(vbCrLf)
                    .Append(_outerHtmlReact)
                    .Append("<div class='sep'></div>").Append(vbCrLf)
                End If
            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds the receiver-side bubble. It marks the tab unread when the window is inactive and
    ''' picks the read/unread/lock bullet. Depending on the auto-download setting, it emits either
    ''' the progress, accept and cancel controls or a download link, and it adds Open/Folder/Move
    ''' links for files from other users. The name header and closing tags are emitted only for
    ''' fresh files or when includeNameHeaderHtml is True.
    ''' </summary>
    Private Function FileUploadReceiveHTMLCode(ByVal createdTime As Date, ByRef usernameHtml As String, ByRef profileHtml As String, Optional includeNameHeaderHtml As Boolean = False) As String
        Try
            Dim sb As New System.Text.StringBuilder
            Dim img_acksnd = HtmlHelper.EmbedImageToSourcePath(My.Resources.accept, "accept.gif")
            Dim img_cl = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")
            Dim img_op = HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")
            Dim link As String = _filechat.GetFullPath(createdTime)
            Dim extentionImg As String
            Dim realLink As String = New Uri(link, True).AbsoluteUri
            ' The result of this active-window check is not used below.
            Dim isActive As Boolean = WinMod.IsActiveWindow(_fchat.Handle)
            Dim imgstatus As String = HtmlHelper.GetBulletImage("", "read")
            Dim filename As String = IO.Path.GetFileName(_filechat.FileName)
            Dim filenameHtml As String = System.Net.WebUtility.HtmlEncode(filename)
            Dim filenameArg As String = System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(filename))
            Dim filesize As String = HRSize(_filechat._fileLength)
            Dim img_file As String = String.Empty
            Dim labelSize As SizeF
            Dim modifiedMessage As String = String.Empty
            Dim ext = Modcommon.ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            ' As in the constructor, this holds the "do not auto-download" setting, and an
            ' explicit download clears it. When True, the progress, accept and cancel block is
            ' left out and the Download link is shown inline.
            Dim isAutoDownload As Boolean = Client.IsDonotFileAutoDownload
            Dim img_style As String = String.Empty
            If _filechat.IsDownloadFile Then
                isAutoDownload = False
            End If
            If ext.IsChatRoom OrElse ext.IsGroupChat Then
                Dim lu = UserCollection.GetUserByName(_fromDisplayname)
                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(lu, _fromDisplayname)
            End If
            ' An inactive chat window marks the message unread. This sets NewMessageExists on the
            ' tab arguments and registers SaveHash in the unread collection with the given time.
            Dim markUnread As Boolean
            If Not Actions.IsChatWindowActive(_fchat, ext) Then
                markUnread = True
                ext.NewMessageExists = True
                UnreadMessageCollection.Add(ChatKey, _filechat.SaveHash, createdTime, False)
            End If
            Dim amISender As Boolean = _fromDisplayname = Client.Displayname
            ' The bullet class is rewritten step by step. For example, a secure chat marked unread
            ' from another sender goes from "read" to "lock" to "o_lock". The same case in a
            ' normal chat becomes "unread".
            If _fchat.IsSecureChat(ext) Then
                imgstatus = imgstatus.Replace("read", "lock")
            End If
            If markUnread AndAlso Not amISender Then
                If _fchat.IsSecureChat(ext) Then
                    imgstatus = imgstatus.Replace("lock", "o_lock")
                Else
                    imgstatus = imgstatus.Replace("read", "unread")
                End If
            End If

            extentionImg = ImageHandler.GetExtensionImgString(link)
            Dim imageArg As String = IO.Path.GetFileName(extentionImg)
            ' Same apostrophe escaping as the sender builder, but the curly apostrophe is also
            ' checked directly. The link gets no separate shown version here.
            If realLink.Contains("'") OrElse realLink.Contains("%E2%80%99") OrElse realLink.Contains("’") Then
                realLink = realLink.Replace("'", "\'")
                realLink = realLink.Replace("’", "&#8217;")
                realLink = realLink.Replace("%E2%80%99", "&#8217;")
            End If
            If Not String.IsNullOrEmpty(_fromDisplayname) Then
                If Client.Displayname.Equals(_fromDisplayname) Then
                    usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(_fromDisplayname, createdTime, "")
                Else
                    usernameHtml = ICHAT_DESIGN.GetToUserDisplaynameHTML(_fromDisplayname, createdTime, ext.Gcolor(_fromDisplayname))
                End If
            End If
            With sb
                ' AndAlso binds tighter than OrElse. The header is built when the file is not a
                ' download, retry or user-offline file, or whenever includeNameHeaderHtml is True,
                ' as in the constructor's fallback.
                If Not _filechat.IsDownloadFile AndAlso Not _filechat.IsRetryFile AndAlso Not _filechat.UserOfflineFile OrElse includeNameHeaderHtml Then
                    Dim Htmlmultiselection As String = BrowserHelper.GetMultiSelectionMessageHtml(ext, _filechat.SaveHash)
                    Dim name As String = String.Empty
                    If Client.Displayname.Equals(_fromDisplayname) Then
                        name = _fchat.GetDisplaynameHtml(ext, _fromDisplayname)
                    Else
                        name = _fchat.GetToUserDisplaynameHtml(ext, _fromDisplayname, createdTime)
                    End If
                    If String.IsNullOrEmpty(name) Then
                        profileHtml = String.Empty
                    End If
                    If COMPACT_CHAT_VIEW Then
                        .Append("<div class='name-container'>")
                        .Append(profileHtml)
                        .Append(name)
                        .Append("</div>")
                    Else
                        .Append(Htmlmultiselection)
                    End If
                    .Append("<div class='bottom_8_sep'></div>").Append(vbCrLf)
                    .Append(ICHAT_DESIGN.GetBulletMessage(_filechat.SaveHash, imgstatus, " filebullet " & IIf(_fchat.IsSecureChat(ext), "lock_bullet", ""), IIf(_fchat.IsSecureChat(ext), "height:12pt", ""), False, #1/1/1900#, "", _fromDisplayname, False))
                    If COMPACT_CHAT_VIEW Then
                        .Append(Htmlmultiselection)
                    End If
                    If _isImageFile Then
                        img_style = Actions.GetFileImageCss(_filechat.FileDescription)
                    End If
                    If Not String.IsNullOrEmpty(name) Then
                        img_style &= " edge-free"
                    End If
                    .Append("<div id='c_" & _filechat.SaveHash & "' " & GetTmArg(createdTime) & GetUnArg(_fromDisplayname) & " class='" & ICHAT_DESIGN.GetMessageCSS(_fromDisplayname) & IIf(String.IsNullOrEmpty(name), " hide_message_arrow", "") & img_style & "'>")
                    If Not COMPACT_CHAT_VIEW Then
                        .Append(profileHtml)
                        .Append(name)
                    End If
                Else
                    ' Without the header, the timestamp and sender attributes go on the inner file
                    ' div. An orghash attribute is added when SaveHash is set and differs from
                    ' Hash.
                    modifiedMessage = GetTmArg(createdTime) & GetUnArg(_fromDisplayname)
                    If _filechat.Hash <> _filechat.SaveHash AndAlso Not String.IsNullOrEmpty(_filechat.SaveHash) Then
                        modifiedMessage &= GetOrgHashArg(_filechat.SaveHash)
                    End If
                End If
                ' Unlike the sender bubble, the inner div's onmouseover/onmouseout call
                ' showopenfolder/hideopenfolder, and image or audio files get r_file_container.
                .AppendFormat("<div id='{0}' class='single_inline {2}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1}>", _filechat.Hash, modifiedMessage, IIf(_isImageFile OrElse _isAudioFile, "r_file_container", "")).Append(vbCrLf)
                ' Receive click handlers also pass SessionID, MessageID, FileID and ParentKey, so
                ' the host can fetch a file that is not on disk yet.
                .Append("<div class='file_format'><img src=""" & extentionImg & """ onclick=""window.external.OpenOrDownloadFile('" & realLink & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & filenameArg & "', '" & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) & "','')"" alt=""" & filenameHtml & """ align=""absmiddle"" /></div>")
                If _isImageFile Then
                    .Append("<div class='small_file'><img id='s_" & _filechat.Hash & "' onerror=""javascript:errorimage(this, '" & imageArg & "')"" alt=""" & filenameHtml & """ onclick=""openordownloadfile('" & _filechat.Hash & "','" & realLink & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & filenameArg & "', '" & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) & "')"" align=""absmiddle"" />").Append("</div>")
                ElseIf _isAudioFile Then
                    .Append("<div class='audio_file'></div>")
                End If
                ' Width hint for image and audio blocks, from the measured name plus size text.
                ' Non-compact: over 270 adds 0; otherwise 110 grows to 180 if 110 + width < 270,
                ' else to 140. For example, 150 gives w='330' and 200 gives w='340'. Compact: up
                ' to 170 pads the block to exactly 170.
                If _isImageFile OrElse _isAudioFile Then
                    labelSize = GetTextSize(filename & filesize)
                    Dim additionalFileLength As Short = 110
                    If _isImageFile OrElse _isAudioFile Then
                        If Not COMPACT_CHAT_VIEW Then
                            If labelSize.Width > 270 Then
                                additionalFileLength = 0
                            ElseIf (additionalFileLength + labelSize.Width) < 270 Then
                                additionalFileLength += 70
                            Else
                                additionalFileLength += 30
                            End If
                        Else
                            If labelSize.Width > 170 Then
                                additionalFileLength = 0
                            Else
                                additionalFileLength = 170 - labelSize.Width
                            End If

                        End If
                    End If
                    img_file = String.Format(" w='{0}' ", labelSize.Width + additionalFileLength)
                    img_file = ICHAT_DESIGN.GetChatStyles(img_file)
                    ' When the local user sent the file and the view is not compact, the w hint is
                    ' replaced by an r hint equal to the label width, plus 10 for forwarded
                    ' messages.
                    If amISender AndAlso Not COMPACT_CHAT_VIEW Then
                        additionalFileLength = 0
                        If CBool(_filechat.IsForwardMessage) Then
                            additionalFileLength = 10
                        End If

                        Dim extraWidth As Integer = CInt(labelSize.Width)
                        img_file = String.Format(" r='{0}' ", extraWidth + additionalFileLength)
                    End If
                End If
                Dim textStyle As String = String.Empty
                img_style = String.Empty
                If _isImageFile Then
                    img_style = " img-progress"
                End If
                ' The r_file_block_size class is added only for image and audio files whose
                ' progress controls are shown.
                .AppendFormat("<div class='single_inline_block {0}{3}' {1} style='display:inline;{2}'>", IIf((_isImageFile OrElse _isAudioFile) AndAlso Not isAutoDownload, "r_file_block_size", ""), img_file, textStyle, img_style)
                .Append("<div class='filename'>").Append(filenameHtml).Append("</div>")
                .Append("<div class='filesize' style='display:none;'>").Append(filesize).Append("</div>")
                .Append("<div class='status'></div><br />").Append(vbCrLf)
                If Not isAutoDownload Then
                    .Append("<div class='receiving'>")
                    .Append("<div class='meter-container'>").Append(vbCrLf)
                    .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "'>").Append(vbCrLf)
                    .Append("<div class='meter-value'>").Append(vbCrLf)
                    .Append("<div class='meter-text'>0%</div>").Append(vbCrLf)
                    .Append("</div>").Append(vbCrLf)
                    .Append("</div>").Append(vbCrLf)
                    .Append("</div>").Append(vbCrLf)
                    .Append("<div class='accept' style='display:none'>").Append(vbCrLf)
                    ' Accept is emitted hidden. The page script and the host's Acceptfile are both
                    ' called on click.
                    .Append("<img src=""" & img_acksnd & """ " & "alt=""Accept"" onclick=""acceptfile('" & _filechat.Hash & "');window.external.Acceptfile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                    .Append("</div>").Append(vbCrLf)
                    .Append("<div class='cancel_file'>").Append(vbCrLf)
                    .Append("<img src=""" & img_cl & """ " & "alt=""Cancel"" onclick=""javascript:cancelreceivingfile('" & _filechat.Hash & "');window.external.CancelReceivingFile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(vbCrLf)
                    .Append("</div>")
                    .Append("</div>")
                End If
                .Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
                .Append("<div class='r_status'>File received.</div></div>").Append(vbCrLf)

                ' Open, Open Folder and Move are offered only for files from other users, since
                ' the sender already has the file in place.
                If Not amISender Then
                    .AppendFormat("<div class='openfile {0}' style='display:none;white-space: nowrap;overflow: visible;'>", IIf(_isAudioFile, "audio-open", "")).Append(vbCrLf)
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" + realLink + "','" + ChatKey + "','" + ToStandardDateString(createdTime) + "', '" & _filechat.SaveHash & "', '" & filenameArg & "', '" & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) & "','')"">" & ChangeLanguageForText("Open") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & realLink & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                    .Append("<span class='fsep'>.</span>")
                    .Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & realLink & "')"">" & ChangeLanguageForText("Move") & "</span>")
                    .Append("</div>")
                End If

                .Append("<div class='cancelled' style='display:none'>").Append(vbCrLf)
                .Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(vbCrLf)
                .Append("</div>").Append(vbCrLf)
                ' The Download link is hidden when the progress controls are shown and displayed
                ' inline otherwise. It carries the same identifiers as the open handlers, but not
                ' the path.
                .AppendFormat("<div class='downloadfile' style='{0}white-space: nowrap;overflow: visible'>", IIf(Not isAutoDownload, "display:none;", "display:inline;")).Append(vbCrLf)
                .Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" + ChatKey + "','" + ToStandardDateString(createdTime) + "', '" & _filechat.SaveHash & "', '" & filenameArg & "', '" & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(vbCrLf)
                .Append("</div>")
                .Append("</div>")
                .Append("</div>").Append(vbCrLf)
                ' When the local user originally sent this file and is now downloading it, the
                ' message status class from the page is turned into a bubble bullet, so the
                ' original delivery state remains visible.
                If IsSenderFileDownload() Then
                    Dim messageStatusClass As String
                    _fchat.GetMessageStatusClass(_filechat.SaveHash, messageStatusClass)
                    If Not String.IsNullOrEmpty(messageStatusClass) Then
                        imgstatus = HtmlHelper.GetBulletImage("", messageStatusClass)
                        .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, IIf(_fchat.IsSecureChat(ext), "lock_bullet", "filebullet"), "", imgstatus, "", ext.IsChatRoom, createdTime, ext.Key, _fromDisplayname, ext.IsGroupChat))
                    End If
                End If

                .Append(HtmlHelper.GetQuickForwardHtml(_filechat.SaveHash, False, False, ""))
                ' Reaction controls are left out for forwarded files that are being explicitly
                ' downloaded.
                If Not (_filechat.IsDownloadFile AndAlso _filechat.IsForwardMessage) Then
                    Dim _outerHtmlReact = BrowserHelper.GetReactEmojiHtml(ext.Key)
                    .Append(_outerHtmlReact)
                End If

                ' Same header condition as above. It closes the message wrapper and appends the
                ' bubble bullet, description, extra message HTML and reactions.
                If Not _filechat.IsDownloadFile AndAlso Not _filechat.IsRetryFile AndAlso Not _filechat.UserOfflineFile OrElse includeNameHeaderHtml Then
                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, IIf(_fchat.IsSecureChat(ext), "lock_bullet", "filebullet"), "", imgstatus, "", ext.IsChatRoom, createdTime, ext.Key, _fromDisplayname, ext.IsGroupChat))
                    If Not String.IsNullOrEmpty(_filechat.FileDescription) Then
                        Dim description As String = _filechat.FileDescription
                        .Append(ICHAT_DESIGN.GetFileDescriptionHtml(description)).Append(vbCrLf)
                    End If
                    Dim _outerHtmlReact = BrowserHelper.GetReactedEmojiHtml(_filechat.SaveHash, amISender, "", False)
                    .Append(BrowserHelper.GetExtraMessageHtml(ext, _filechat.SaveHash))
                    If _filechat.ReplyMessageID = "5" Then
                        .Append(BrowserHelper.GetWorkflowHtml())
                    End If
                    .Append("</div>").Append(vbCrLf)
                    .Append(_outerHtmlReact)
                    .Append("<div class='sep'></div>").Append(vbCrLf)
                End If
            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Formats a byte count with a binary unit, rounded to one decimal. For example, 1536 gives a
    ''' floor of log base 1024 of 1, and 1536/1024 = 1.5, so "1.5KB". -2048 gives "-2KB". 0 returns
    ''' "0B" directly, which avoids taking the log of zero. The number uses the current culture's
    ''' decimal separator.
    ''' </summary>
    Private Shared Function BytesToString(ByVal byteCount As Long) As String
        Dim suf As String() = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        If byteCount = 0 Then Return "0" + suf(0)
        Dim bytes As Long = Math.Abs(byteCount)
        Dim place As Integer = Convert.ToInt32(Math.Floor(Math.Log(bytes, 1024)))
        Dim num As Double = Math.Round(bytes / Math.Pow(1024, place), 1)
        Return (Math.Sign(byteCount) * num).ToString() + suf(place)
    End Function

    ''' <summary>
    ''' Returns a tm attribute with the standard date string, padded with spaces so it can be
    ''' concatenated directly into a tag.
    ''' </summary>
    Private Function GetTmArg(ByVal dt As Date) As String
        Return String.Format(" tm=""{0}"" ", dt.ToStandardDateString())
    End Function

    Private Function GetUnArg(ByVal name As String) As String
        ' Returns an un attribute with the name quote-escaped and HTML-encoded through
        ' EscapeScriptArg.
        Return String.Format(" un=""{0}"" ", EscapeScriptArg(name))
    End Function

    ''' <summary>
    ''' Single quotes are escaped first and the result is HTML-encoded, so the value survives inside
    ''' a single-quoted script string that sits inside an HTML attribute.
    ''' </summary>
    Private Function EscapeScriptArg(ByVal value As String) As String
        Return System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(value))
    End Function

    ''' <summary>
    ''' Returns an orghash attribute that only escapes single quotes; no HTML encoding is applied.
    ''' </summary>
    Private Function GetOrgHashArg(ByVal orgHash As String) As String
        Return String.Format(" orghash=""{0}"" ", StringHelper.EscapeSingleQuotes(orgHash))
    End Function

End Class
