Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports OM
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.Packet
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.Packet.protocol.client

''' <summary>
''' Ties one file transfer to one chat window for its whole life. The constructor registers the
''' worker under the transfer's hash and subscribes to the transfer's progress, status, size and
''' completion events. It then renders a sent or received file bubble into the chat's web page and
''' saves a log entry, after which it accepts the incoming transfer, starts its timer or drops it.
''' Each event handler moves onto the UI thread and pushes updates into the page through named
''' script functions keyed by the transfer hash. OnFileCompleted picks the final page state from the
''' transfer's outcome flags and then calls RemoveFileHandler, which detaches all handlers and takes
''' the worker out of the shared registry.
''' </summary>
NotInheritable Class FileWorker

#Region "Properites var"
    ''' <summary>
    ''' Chat window that owns the web view. All page scripts, element lookups and scrolling go
    ''' through its webChat control, and OnFileCompleted marshals onto the form itself.
    ''' </summary>
    Private _fchat As ChatMaster
    ''' <summary>
    ''' The initializer's instance is replaced in the constructor by the transfer passed in. This
    ''' object's Hash keys the file div, the progress meter and every script call, while SaveHash
    ''' keys the stored message, its c_ wrapper on receive, and log and acknowledgement lookups.
    ''' </summary>
    Private _filechat As New FileTransfer
    Private _fileReceived As Boolean = False
    ''' <summary>
    ''' Sender's display name for received files. It is compared with the client's own display name
    ''' to decide owner styling, whether the Open/Folder/Move links appear, and the self flag passed
    ''' to showsmallimage.
    ''' </summary>
    Private _fromDisplayname As String
    ''' <summary>
    ''' Set once in the constructor. The audio test runs only when the name is not an image, so at
    ''' most one of the two flags is true, and they pick between the thumbnail and audio-player
    ''' paths.
    ''' </summary>
    Private _isImageFile As Boolean
    Private _isAudioFile As Boolean
    ''' <summary>
    ''' Creation time, with the year-1900 default replaced by Now. OMLOGDB.CTableName uses it to
    ''' find the log table for acknowledgements and sender lookups.
    ''' </summary>
    Private _createdTime As DateTime
    ''' <summary>
    ''' Chat tab key taken from xArg.Key. The handlers use it to fetch the tab's ExtendsChatArgs
    ''' again, the acknowledgement calls use it as the Jid, and the generated onclick arguments
    ''' carry it.
    ''' </summary>
    Public ChatKey As String

    ''' <summary>
    ''' Shared by every instance, so the page-rendering block of constructors running on different
    ''' threads is serialized across all chat windows.
    ''' </summary>
    Private Shared ReadOnly _lock As Object = New Object()

    ''' <summary>
    ''' These delegate types match the handler signatures. Each handler uses one to re-invoke itself
    ''' through Control.Invoke when it is called off the UI thread.
    ''' </summary>
    Public Delegate Sub InvokeProgressCallback(progress As Integer)
    Public Delegate Sub InvokeStatusChangeCallback(status As String)
    Public Delegate Sub InvokeFizeSizeChangeCallback(size As Long)
    Public Delegate Sub InvokeCompletedCallback()
#End Region

    ''' <summary>
    ''' Callers pass a createdTime in year 1900 (the default) to mean now. isPendingFile skips both
    ''' bubble rendering and log saving, and it also stops the automatic accept at the end. Every
    ''' exception is logged and never reaches the caller, so a failed setup leaves whatever was
    ''' already registered and rendered in place.
    ''' </summary>
    Public Sub New(chatform As ChatMaster, xArg As ExtendsChatArgs, flchat As FileTransfer, Optional fromDisplayname As String = "", Optional isPendingFile As Boolean = False, Optional createdTime As DateTime = #1/1/1900#)
        Try
            Try
                ' Both calls share their own empty Catch, so a failure to register the unread id
                ' or the worker does not stop the rest of setup.
                chatform.AddUnReadMessageID(xArg, flchat.Hash, True)
                Util.FileWorkers.Add(flchat.Hash, Me)
            Catch ex As Exception

            End Try
            _fchat = chatform
            _filechat = flchat
            _fromDisplayname = fromDisplayname
            ' Year 1900 is the sentinel for "no time given". For example, the default 1/1/1900
            ' becomes the current time, and that value is then used for the HTML timestamps, the
            ' date header and the saved log.
            If createdTime.Year = 1900 Then
                createdTime = Now
            End If

            _createdTime = createdTime
            ChatKey = xArg.Key

            ' True means the user has turned off automatic download. An explicit download request
            ' clears it so the transfer still proceeds to Acceptfile below.
            Dim isDonotAutoDownloadFile As Boolean = ExClient.Client().IsDonotFileAutoDownload

            If _filechat.IsDownloadFile Then
                isDonotAutoDownloadFile = False
            End If

            ' Handlers are attached before anything is rendered, so a fast completion can reach
            ' OnFileCompleted. They stay attached until RemoveFileHandler runs, on completion, on
            ' a disposed view or when auto-download is off.
            AddHandler flchat.FileCompleted, AddressOf OnFileCompleted
            AddHandler flchat.FileProgress, AddressOf OnFileProgress
            AddHandler flchat.FileStatus, AddressOf OnFileStatusChange
            AddHandler flchat.FileSize, AddressOf OnFileSize

            Dim uservalue As Short = 0
            Dim isFileUploadHtml As Boolean = False
            Dim isSaveOfflineMessage As Boolean = False

            Dim sType As String
            Dim saveLog As Boolean

            Dim sFileBuilder As String = String.Empty
            Dim fileImagesd As String
            Dim fileUsername As String = String.Empty

            ' Classification is by file name only. It decides thumbnail versus audio versus plain
            ' icon markup in both HTML builders and in OnFileCompleted.
            _isImageFile = ImageHandler.IsValidImageExtension(_filechat.FileName)

            If Not _isImageFile Then
                _isAudioFile = ImageHandler.IsAudioFile(_filechat.FileName)
            End If

            ' Client type means this side is sending ("S"). Anything else is treated as an
            ' incoming file ("R"), and sType later drives the retry fallback, isReceivedFile and
            ' the auto-accept branch.
            If _filechat.FType = FileType.Client Then
                sType = "S"
                UserID(_filechat._to)
                'due to message synced according to sent message feature, missing file receive files should be ignored.
                If Not isPendingFile Then
                    saveLog = True

                    ' Only one-to-one chats flag the outgoing log entry as an offline message.
                    ' Rooms and groups leave it False.
                    If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                        isSaveOfflineMessage = True
                    End If

                    ' The builder fills its ByRef outputs in order: fileImagesd receives the
                    ' username HTML and fileUsername receives the profile HTML. Both are passed on
                    ' later to LoadContentToElementWithNameHTML. isFileUploadHtml then marks that
                    ' the send packet must be started once the markup is in the page.
                    sFileBuilder &= FileUploadHTMLCode(createdTime, fileImagesd, fileUsername)
                    isFileUploadHtml = True
                End If
            Else
                UserID(_filechat._from)
                sType = "R"
                If Not isPendingFile Then
                    saveLog = True
                    sFileBuilder &= FileUploadReceiveHTMLCode(createdTime, fileImagesd, fileUsername)
                End If

                ' For incoming files, the offline-message flag follows xArg.NewMessageExists,
                ' which is true when the message arrived into an inactive window.
                If _fchat IsNot Nothing Then
                    isSaveOfflineMessage = xArg.NewMessageExists
                End If
            End If


            ' Pending files never build markup, so this whole render step, and the send start, is
            ' skipped for them. A builder that failed returns Nothing and is skipped the same way.
            If Not String.IsNullOrEmpty(sFileBuilder) Then
                SyncLock _lock
                    ' Download, retry, server-down and user-offline transfers re-render a message
                    ' that already exists in the page. They replace the content of an existing
                    ' element instead of appending a new bubble with a date header.
                    If _filechat.IsDownloadFile OrElse _filechat.IsRetryFile OrElse _filechat.IsServerDownFile OrElse _filechat.UserOfflineFile Then
                        If _fchat IsNot Nothing Then
                            Dim fileDescription As String = String.Empty

                            ' Reads the description already shown for this SaveHash back out of
                            ' the page and appends it, so replacing the element keeps it. An empty
                            ' result adds nothing.
                            fileDescription = _fchat.webChat.Document.InvokeScript("getfiledescription", New String() {_filechat.SaveHash})

                            If Not String.IsNullOrEmpty(fileDescription) Then
                                sFileBuilder &= ICHAT_DESIGN.GetFileDescriptionHtml(fileDescription)
                            End If

                            If CBitToBoolean(_fchat.webChat.Document.InvokeScript("isworkflowfile", New String() {_filechat.SaveHash})) Then
                                sFileBuilder &= BrowserHelper.GetWorkflowHtml()
                            End If

                            Dim result As Boolean

                            ' When the transfer carries a MessageID, the target element is
                            ' c_<MessageID> with c_<SaveHash> as a second id. Otherwise the target
                            ' is c_<SaveHash>, and the name and profile HTML from the builder are
                            ' supplied separately.
                            If Not String.IsNullOrEmpty(_filechat.MessageID) Then
                                result = _fchat.LoadContentToElement(String.Format("c_{0}", _filechat.MessageID), String.Format("c_{0}", _filechat.SaveHash), sFileBuilder, _isImageFile, _filechat.FileDescription)
                            Else
                                result = _fchat.LoadContentToElementWithNameHTML(String.Format("c_{0}", _filechat.SaveHash), sFileBuilder, fileImagesd, fileUsername, _isImageFile, _filechat.FileDescription)
                            End If

                            ' This fallback applies only to received retries that found no element
                            ' to replace and have no FileID. The markup is rebuilt with
                            ' includeNameHeaderHtml set so it carries the full name header and
                            ' wrapper, and it is appended like a new message after a date header.
                            ' The recent-chats tab is updated too.
                            If sType = "R" AndAlso Not result AndAlso _filechat.IsRetryFile AndAlso String.IsNullOrEmpty(_filechat.FileID) Then
                                If _fchat IsNot Nothing Then
                                    sFileBuilder = FileUploadReceiveHTMLCode(createdTime, fileImagesd, fileUsername, True)
                                    _fchat.DisplayDateHeader(xArg.Key, createdTime, False, False)

                                    Dim isReceivedFile As Boolean

                                    ' Always True here because the enclosing condition already
                                    ' requires sType "R".
                                    isReceivedFile = sType = "R"

                                    If Not String.IsNullOrEmpty(ChatKey) Then
                                        _fchat.Load_Content(xArg, ChatKey, sFileBuilder, isReceivedFile, _filechat.SaveHash)
                                    Else
                                        _fchat.Load_Content(sFileBuilder, isReceivedFile, _filechat.SaveHash)
                                    End If

                                    Actions.UpdateFileInRecentTab(xArg, _filechat._from, _filechat.FileName, fromDisplayname, _filechat.IsGroupFile)
                                End If
                            End If
                        End If

                    Else
                        ' Fresh transfers get a date header for createdTime and are appended as
                        ' new content. The tab-key overload is used only when ChatKey is set.
                        If _fchat IsNot Nothing Then
                            _fchat.DisplayDateHeader(xArg.Key, createdTime, False, False)

                            Dim isReceivedFile As Boolean

                            isReceivedFile = sType = "R"

                            If Not String.IsNullOrEmpty(ChatKey) Then
                                _fchat.Load_Content(xArg, ChatKey, sFileBuilder, isReceivedFile, _filechat.SaveHash)
                            Else
                                _fchat.Load_Content(sFileBuilder, isReceivedFile, _filechat.SaveHash)
                            End If
                        End If
                    End If
                End SyncLock

                ' Pumps pending window messages after the page update and outside the lock, before
                ' the outgoing send thread is started.
                Application.DoEvents()

                If isFileUploadHtml Then
                    ' Only fresh outgoing files start sending here. Pending and replayed transfers
                    ' never reach this call because isFileUploadHtml stays False for them.
                    flchat.ThreadSendSiIq()
                End If

            End If

            'donot save sender DownloadFile file
            If saveLog Then
                ' The later assignments override the earlier ones. The status is "Pending" by
                ' default, "file received" when auto-download is off, and "offline" whenever the
                ' client is not authenticated or this is a room on a peer client, regardless of
                ' the auto-download setting.
                Dim filestatus As String = "Pending"

                If isDonotAutoDownloadFile Then filestatus = "file received"

                If Not ExClient.Client().Authenticated OrElse (xArg.IsChatRoom AndAlso ExClient.Client().IsPeerClient) Then
                    filestatus = "offline"
                End If

                _filechat.SaveLog(filestatus, uservalue, createdTime, isSaveOfflineMessage)
            End If

            ' Save offline message 
            Try
                If Not ExClient.Client().Authenticated OrElse (xArg.IsChatRoom AndAlso ExClient.Client().IsPeerClient) Then
                    OnFileCompleted()

                    ' Rooms store the message under the room id and tab key. One-to-one chats
                    ' store it under the recipient's id and name, with the sender's name looked up
                    ' from _from.
                    If xArg.IsChatRoom Then
                        frmMain.Saveofflinemsg(Now, ExClient.Client().UserId, chatform.chatRoomID1, xArg.Key, UserCollection.GetUser(UserID(_filechat._from)).Name,
                                               _filechat.SaveHash, "", "", "", "", "", False, False, False, True, "",
                                               Path.GetFileName(_filechat.FileName), _filechat.FileName, _filechat.GetFileSize(), _filechat.SilentMode, 0, "", True, "", "", "",
                                               xArg.IsChatRoom, _filechat.SID, _filechat.IsRetryFile, "", False, False)
                    Else
                        frmMain.Saveofflinemsg(Now, ExClient.Client().UserId, UserID(_filechat._to), UserCollection.GetUser(UserID(_filechat._to)).Name,
                                               UserCollection.GetUser(UserID(_filechat._from)).Name, _filechat.SaveHash, "", "", "", "", "", False, False, False, True, "",
                                               Path.GetFileName(_filechat.FileName), _filechat.FileName, _filechat.GetFileSize(), _filechat.SilentMode, 0, "", True, "", "", "",
                                               xArg.IsChatRoom, _filechat.SID, _filechat.IsRetryFile, "", False, False)
                    End If

                    _filechat.CloseFile(True)
                    Return
                End If
            Catch ex As Exception
                LogData(ex)
                _filechat.CloseFile(True)
                Return
            End Try

            'not a downloadable file and server sent an offline file fail packet
            If sType = "R" AndAlso Not isPendingFile AndAlso Not _filechat.UserOfflineFile Then
                ' With auto-download allowed, the file is accepted at once if the client is active
                ' or the window belongs to a room or group. Otherwise a timer is started through
                ' StartTimer(False).
                If Not isDonotAutoDownloadFile Then
                    If ExClient.Client().IsActive OrElse (_fchat IsNot Nothing AndAlso (xArg.IsChatRoom OrElse xArg.IsGroupChat)) Then
                        _filechat.Acceptfile()
                    Else
                        _filechat.StartTimer(False)
                    End If

                Else
                    ' With auto-download off, the worker detaches and the transfer leaves its
                    ' collection. The page keeps the Download link that the receive builder made
                    ' visible, so the user can start the transfer by hand.
                    RemoveFileHandler()
                    _filechat.RemoveFromCollection()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Progress events for user-offline files are dropped while the chat window has not finished
    ''' loading. Off the UI thread, the handler re-invokes itself through webChat.Invoke, which
    ''' blocks the transfer thread until the UI has handled the update.
    ''' </summary>
    Private Sub OnFileProgress(progress As Short)
        Try
            If _filechat.UserOfflineFile AndAlso Not (_fchat.IsLoaded) Then
                Return
            End If

            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _fchat.webChat.Invoke(d, New Object() {progress})
            Else
                ' Every progress value divisible by 5 pumps the message loop, so a transfer
                ' reporting 0 to 100 pumps it 21 times.
                If progress Mod 5 = 0 Then Application.DoEvents()
                ' A disposed view means the chat was closed. Detaching stops further events from
                ' reaching this worker.
                If _fchat.webChat IsNot Nothing AndAlso _fchat.webChat.IsDisposed() Then
                    RemoveFileHandler()
                    Return
                End If

                ' The script gets the transfer's own PProgress value together with Hash. The
                ' progress argument only sets how often messages are pumped.
                _fchat.webChat.Document.InvokeScript("fileprogress", New String() {_filechat.Hash, _filechat.PProgress})
            End If
        Catch ex As Exception
            ' Only disposed-object errors detach the handlers. Any other exception is ignored
            ' silently, unlike the other handlers, which log.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandler()
            End If
        End Try
    End Sub

    Private Sub OnFileStatusChange(status As String)
        Try
            ' Status updates are skipped once the chat window is gone or disposed. The text is
            ' passed to the page script unchanged, keyed by Hash.
            If _fchat Is Nothing OrElse _fchat.IsDisposed Then Return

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

    ''' <summary>
    ''' The byte count is converted to readable text by HRSize before updatefilesize receives it.
    ''' Calls from other threads are marshalled like the progress handler.
    ''' </summary>
    Private Sub OnFileSize(size As Long)
        Try
            If _fchat.IsDisposed Then Return

            If _fchat.webChat.InvokeRequired Then
                Dim d As New InvokeFizeSizeChangeCallback(AddressOf OnFileSize)
                _fchat.webChat.Invoke(d, New Object() {size})
            Else
                Dim sizeStr As String = HRSize(size)
                _fchat.webChat.Document.InvokeScript("updatefilesize", New String() {_filechat.Hash, sizeStr})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All four handlers are detached and the worker is dropped from Util.FileWorkers by Hash, so
    ''' after this call the transfer can no longer reach this instance. Exceptions are swallowed.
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

    ''' <summary>
    ''' The call is marshalled onto the chat form. Only the UI-thread pass does the work and finally
    ''' calls RemoveFileHandler. For sends, the flags are checked in a fixed order (TimeOut,
    ''' NoDevicesFound, LargerFile, Failed, Cancelled) and the first one that is set decides the
    ''' script. A transfer with none of them set is treated as successful.
    ''' </summary>
    Private Sub OnFileCompleted()
        Try
            If _fchat.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                _fchat.Invoke(d)
            Else
                Dim sb As New StringBuilder

                Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(ChatKey)

                Dim isBitClassName As String = String.Empty

                ' The timeout script's third argument is CBit(Not IsRetryFile). LargerFile always
                ' passes 2 and Failed always passes 0, so the page can tell these outcomes apart.
                If _filechat.FType = FileType.Client Then
                    UserID(_filechat._to)

                    If _filechat.TimeOut Then
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile",
                            New String() {_filechat.Hash, "Timeout", CBit(Not _filechat.IsRetryFile), isBitClassName})
                    ElseIf _filechat.NoDevicesFound Then
                        ' With no error text the default "No Device Found" is shown. If the
                        ' transfer already carries its own message, that message is shown instead
                        ' with the " status-alert" class added.
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then
                            _filechat.ErrorMessage = "No Device Found"
                        Else
                            isBitClassName = " status-alert"
                        End If

                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile",
                            New String() {_filechat.Hash, _filechat.ErrorMessage, CBit(Not _filechat.IsRetryFile), isBitClassName})
                    ElseIf _filechat.LargerFile Then
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then _filechat.ErrorMessage = "Denied: Larger File Size"
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile", New String() {_filechat.Hash, _filechat.ErrorMessage, 2, isBitClassName})

                        ' Rooms and groups mark a too-large file as delivered by the server, even
                        ' though the send was denied.
                        If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                            _fchat.SetServerDeliveredMessage(xArg, _filechat.Hash, True)
                        End If
                    ElseIf _filechat.Failed Then
                        _fchat.webChat.Document.InvokeScript("timeoutsendingfile",
                            New String() {_filechat.Hash, "Failed", 0, isBitClassName})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webChat.Document.InvokeScript("cancelsendingfile", New String() {_filechat.Hash})
                    Else
                        _fchat.webChat.Document.InvokeScript("sentfile", New String() {_filechat.Hash, _filechat.SaveHash})

                        ' A successfully sent audio file also gets an inline player. Its file URL
                        ' goes through ConvertApostrophe before HtmlHelper builds the player
                        ' markup, and the chat is then scrolled to the bottom.
                        If _isAudioFile Then
                            Dim audioFilePath As String = Func.ConvertApostrophe(New Uri(_filechat.GetFullPath(_filechat.CreatedTime), True).AbsoluteUri)
                            Dim audio As String = HtmlHelper.GetAudioHTML(audioFilePath)

                            _fchat.webChat.Document.InvokeScript("showaudiofile", New String() {_filechat.Hash, audio})

                            _fchat.ScrollToBottom(xArg, True, False)
                        End If

                        ' This runs only when an open task was registered under this SaveHash (see
                        ' OpenFile).
                        OpenFile(_filechat.GetFullPath(_filechat.CreatedTime))
                    End If

                Else
                    ' Acknowledgement happens before the outcome is checked, so failed and
                    ' cancelled receipts are acknowledged too. It is skipped for silent transfers,
                    ' for a sender re-downloading their own file, and when the tab no longer
                    ' exists. An active window with an active client sends a displayed report.
                    ' Otherwise the message is queued as unread, and one-to-one chats also send a
                    ' delivery report.
                    If Not _filechat.SilentMode AndAlso Not IsSenderFileDownload() AndAlso xArg IsNot Nothing Then
                        If Actions.IsChatWindowActive(_fchat, xArg) AndAlso ExClient.Client().IsActive Then
                            MessageAcknowledgement.SendDisplayedReport(New Jid(ChatKey), _filechat.SaveHash, OMLOGDB.CTableName(_createdTime), False, _filechat.IsChatRoom)
                        Else
                            UnreadMessageCollection.Add(ChatKey, _filechat.SaveHash, _createdTime, False)

                            If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                                MessageAcknowledgement.SendDeliveryReport(New Jid(ChatKey), _filechat.SaveHash, OMLOGDB.CTableName(_createdTime))
                            End If
                        End If
                    End If

                    UserID(_filechat._from)
                    _fileReceived = True
                    ' Same order of checks as the sending branch. The receive timeout passes
                    ' CBit(Not IsDownloadFile), while the larger-file and failure cases pass 0.
                    If _filechat.TimeOut Then
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile",
                            New String() {_filechat.Hash, "Timeout", CBit(Not _filechat.IsDownloadFile)})
                    ElseIf _filechat.LargerFile Then
                        If String.IsNullOrEmpty(_filechat.ErrorMessage) Then _filechat.ErrorMessage = "Denied: Larger File Size"
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile",
                            New String() {_filechat.Hash, _filechat.ErrorMessage, 0})
                    ElseIf _filechat.Failed Then
                        _fchat.webChat.Document.InvokeScript("timeoutreceivingfile",
                            New String() {_filechat.Hash, "Failed", 0})
                    ElseIf _filechat.Cancelled Then
                        _fchat.webChat.Document.InvokeScript("cancelreceivingfile", New String() {_filechat.Hash})
                    Else
                        'Receive received file

                        _fchat.webChat.Document.InvokeScript("filereceived", New String() {_filechat.Hash, _filechat.SaveHash})

                        ' Thumbnail size starts from IMAGE_MAX_SIZE on both axes and is updated in
                        ' place by GetAvgSize from the actual file. The sender flag is 1 when the
                        ' sender name equals the client's own display name.
                        If _isImageFile Then
                            Dim imageWidth As Integer = IMAGE_MAX_SIZE
                            Dim imageHeight As Integer = IMAGE_MAX_SIZE

                            Dim filePath As String = _filechat.GetFullPath(_filechat.CreatedTime)

                            ImageHelper.GetAvgSize(filePath, imageWidth, imageHeight)
                            Dim leftTop As Point = BrowserHelper.GetOpenFileLeftTop(imageWidth, imageHeight)

                            _fchat.webChat.Document.InvokeScript("showsmallimage",
                                                                New String() {_filechat.Hash, filePath, imageWidth, imageHeight,
                                                                        IIf(_fromDisplayname = ExClient.Client().Displayname, 1, 0), leftTop.X, leftTop.Y,
                                                                        _filechat.SaveHash, Actions.GetBigImageCss(imageWidth, imageHeight)})

                            ' New arrivals scroll to the bottom. Downloads scroll to their own
                            ' element instead: forwarded messages are found by c_<MessageID> with
                            ' an extra 300 for images, and the others by c_<SaveHash> with no
                            ' offset.
                            If Not _filechat.IsDownloadFile Then
                                _fchat.ScrollToBottom(xArg, True, False)
                            Else
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash), 0)
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID), 300)
                                End If
                            End If
                        ElseIf _isAudioFile Then
                            ' Same player markup as for sent audio, pushed through the
                            ' receiver-side script. Forwarded audio downloads scroll with no extra
                            ' offset.
                            Dim audioFilePath As String = Func.ConvertApostrophe(New Uri(_filechat.GetFullPath(_filechat.CreatedTime), True).AbsoluteUri)
                            Dim audio As String = HtmlHelper.GetAudioHTML(audioFilePath)

                            _fchat.webChat.Document.InvokeScript("receivershowaudiofile", New String() {_filechat.Hash, audio})

                            If Not _filechat.IsDownloadFile Then
                                _fchat.ScrollToBottom(xArg, True, False)
                            Else
                                If _filechat.IsForwardMessage = False Then
                                    ScrollElement(String.Format("c_{0}", _filechat.SaveHash), 0)
                                ElseIf _filechat.IsForwardMessage Then
                                    ScrollElement(String.Format("c_{0}", _filechat.MessageID), 0)
                                End If
                            End If
                        End If

                        OpenFile(_filechat.GetFullPath(_filechat.CreatedTime))
                    End If
                End If

                ' Reached for every outcome on the UI thread, so after completion no further
                ' events update this page.
                RemoveFileHandler()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file only if some caller registered a task named
    ''' OpenDownloadFile_&lt;SaveHash&gt;. The full path travels to that task in a message packet's
    ''' Body, and with no such task nothing happens.
    ''' </summary>
    Private Sub OpenFile(fileFullPath As String)
        Try
            Dim keyName As String = String.Format("OpenDownloadFile_{0}", _filechat.SaveHash)

            If Not ToDoDelegateArgTask.CheckTaskExists(keyName) Then Return

            Dim msgPacket As New OM.Packet.protocol.client.Message

            msgPacket.Body = fileFullPath

            ToDoDelegateArgTask.DoTask(keyName, msgPacket)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for a one-to-one download whose logged message under SaveHash has type "S"
    ''' and a UserID other than the current user's. An exception is logged and the function returns
    ''' the Boolean default, False.
    ''' </summary>
    Private Function IsSenderFileDownload() As Boolean
        Try
            Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)

            Dim isFileDownload As Boolean = False

            If _filechat.IsDownloadFile AndAlso Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then
                Dim senderLogData As OMDB.DTO.UserLog = OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(_createdTime), UserID(ChatKey), _filechat.SaveHash, "", False, False, True, 0)

                If senderLogData IsNot Nothing Then
                    If senderLogData.UserID <> ExClient.Client().UserId Then
                        isFileDownload = senderLogData.Type.Equals("S")
                    End If
                End If
            End If

            Return isFileDownload
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Looks the element up by id and scrolls to it with increaseHeight as an extra offset. A
    ''' missing element is silently ignored.
    ''' </summary>
    Private Sub ScrollElement(id As String, Optional increaseHeight As Short = 0)
        Try
            Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim divId As HtmlElement = _fchat.webChat.Document.GetElementById(id)

            If divId IsNot Nothing Then
                _fchat.ScrollToElement(xArg, divId, increaseHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the sender's file bubble. The ByRef outputs receive the username HTML and, for rooms
    ''' and groups only, the profile HTML, which is cleared when no display name header is produced.
    ''' On any exception it returns Nothing, and the constructor then treats that as no markup to
    ''' render.
    ''' </summary>
    Private Function FileUploadHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String) As String
        Try
            Dim sb As New StringBuilder, isBitClassName As String

            Dim imgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

            Dim filepath As String = _filechat.GetFullPath(createdTime)

            Dim fileimage As String
            ' Both values start as the same file URL. iUrl becomes the img src and fileUrl the
            ' onclick argument, and they differ only after the apostrophe handling below.
            Dim fileUrl As String = New Uri(filepath, True).AbsoluteUri
            Dim iUrl As String = New Uri(filepath, True).AbsoluteUri

            Dim fileName As String = Path.GetFileName(_filechat.FileName)
            Dim fileSize As String = HRSize(_filechat._fileLength)
            Dim iImage1 As String
            Dim mystring As SizeF

            Dim fTmNne As String = String.Empty

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            Dim uservalue As Short = 0
            Dim smallImage As String = String.Empty
            Dim imageWidth As Integer = IMAGE_MAX_SIZE
            Dim imageHeight As Integer = IMAGE_MAX_SIZE
            Dim imageCss As String = String.Empty

            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim u As LUser
                u = UserCollection.GetUser(ExClient.Client().UserId)

                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(u, ExClient.Client().Displayname)
            End If

            fileimage = ImageHandler.GetExtensionImgString(filepath)
            iImage1 = Path.GetFileName(fileimage)

            If _isImageFile Then
                ' The large-image CSS is derived from the file's average size. The small-image
                ' classes are added only when that CSS is not empty.
                ImageHelper.GetAvgSize(_filechat.GetFullPath(_filechat.CreatedTime), imageWidth, imageHeight)
                imageCss = Actions.GetBigImageCss(imageWidth, imageHeight)

                If Not String.IsNullOrEmpty(imageCss) Then
                    smallImage = Actions.GetFileImageCss(_filechat.FileDescription) + " big-img"
                End If
            End If

            ' A straight apostrophe would close the single-quoted script argument, so it becomes
            ' \' in fileUrl. A typographic right quote, raw or percent-encoded as %E2%80%99,
            ' becomes the entity &#8217;. iUrl for the src attribute is converted separately by
            ' ConvertCharacterToHTML.
            If fileUrl.Contains("'") OrElse fileUrl.Contains("%E2%80%99") Then
                iUrl = ConvertCharacterToHTML(iUrl)
                fileUrl = fileUrl.Replace("'", "\'")
                fileUrl = fileUrl.Replace("’", "&#8217;")
                fileUrl = fileUrl.Replace("%E2%80%99", "&#8217;")
            End If

            ' Restores &#39; where the # of an entity was percent-encoded as %23 in the URL.
            If fileUrl.Contains("&%2339;") Then
                fileUrl = fileUrl.Replace("&%2339;", "&#39;")
            End If

            usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(ExClient.Client().Displayname, createdTime, "")

            With sb
                Dim statusBullet As String

                ' Authenticated rooms and groups, except rooms on a peer client, start with the
                ' group default status. Every other case starts non-delivered, using the lock
                ' variant for secure chats.
                If ExClient.Client().Authenticated AndAlso (xArg.IsChatRoom OrElse xArg.IsGroupChat) AndAlso (Not xArg.IsChatRoom OrElse Not ExClient.Client().IsPeerClient) Then
                    statusBullet = HtmlHelper.GetBulletImage("", ICHAT_DESIGN.GetGroupChatDefaultMessageStatus)
                Else
                    statusBullet = HtmlHelper.GetBulletImage("", IIf(_fchat.IsSecureChat(xArg), "lock-non-delivered", "non-delivered"))
                End If

                If _filechat.IsRetryFile = False AndAlso _filechat.IsDownloadFile = False AndAlso Not _filechat.IsServerDownFile AndAlso Not _filechat.UserOfflineFile Then
                    Dim displayNameData As String = _fchat.GetDisplaynameHtml()
                    Dim forwardHtml = BrowserHelper.GetMultiSelectionMessageHtml(xArg, _filechat.Hash)

                    If String.IsNullOrEmpty(displayNameData) Then
                        profileHtml = String.Empty
                    End If

                    ' Compact view puts the name header above the bullet and the multi-selection
                    ' HTML after it. The normal view puts the multi-selection HTML first and the
                    ' profile and name inside the wrapper.
                    If COMPACT_CHAT_VIEW Then
                        .Append("<div class='name-container'>")
                        .Append(profileHtml)
                        .Append(displayNameData)
                        .Append("</div>")
                    Else
                        .Append(forwardHtml)
                    End If

                    .Append("<div class='bottom_8_sep'></div>")
                    .Append(ICHAT_DESIGN.GetBulletMessage(_filechat.Hash, statusBullet, " filebullet " & IIf(_fchat.IsSecureChat(xArg), "lock_bullet", ""), IIf(_fchat.IsSecureChat(xArg), "height:12pt", ""), xArg.IsChatRoom, createdTime, xArg.Key, ExClient.Client().Displayname, xArg.IsGroupChat))

                    If COMPACT_CHAT_VIEW Then
                        .Append(forwardHtml)
                    End If

                    If Not String.IsNullOrEmpty(displayNameData) Then
                        smallImage += " edge-free"
                    End If

                    .Append("<div id='c_" + _filechat.Hash + "' " & GetTmArg(createdTime) & GetUnArg(ExClient.Client().Displayname) & " class='" & ICHAT_DESIGN.GetMessageCSS(ExClient.Client().Displayname) & IIf(String.IsNullOrEmpty(displayNameData), " hide_message_arrow", "") & smallImage & "'>")
                    If Not COMPACT_CHAT_VIEW Then
                        .Append(profileHtml)
                        .Append(displayNameData)
                    End If
                End If

                ' The div with id Hash is the element that the handlers' fileprogress, filestatus
                ' and updatefilesize scripts address by that same Hash.
                .AppendFormat("<div id='{0}' class='file {1} {4}' {2} {3} onmouseover='showfilename(this)' onmouseout='hidefilename(this)'>",
                              _filechat.Hash, isBitClassName, GetUnArg(ExClient.Client().Displayname), GetTmArg(createdTime),
                              IIf(_isImageFile OrElse _isAudioFile, "s_file_container", "")).Append(ControlChars.NewLine)

                ' The thumbnail loads from the local file URL. On a load error, errorimage
                ' receives the extension icon's file name. The click goes to the host's
                ' OpenOrDownloadFile with empty session, message, file and parent arguments, since
                ' a sent file carries none.
                If _isImageFile Then
                    .Append(
                        "<div class='small_file" & imageCss & "' style='display:inline;'>" &
                        "<img id='s_" & _filechat.Hash & "' " &
                        "src=""" & iUrl & """ onerror=""javascript:errorimage(this, '" & iImage1 & "')""  " &
                        "alt=""" & fileName & """ align=""absmiddle"" " &
                        "width='" & imageWidth & "' height='" & imageHeight & "' " &
                        "onclick=""window.external.OpenOrDownloadFile('" & fileUrl & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" & _filechat.SaveHash & "', '" & EscapeScriptArg(fileName) &
                        "', '" & EscapeScriptArg(ExClient.Client().Displayname) & "','','','','','')"" />"
                        )
                    .Append(ControlChars.NewLine).Append("</div>")
                Else
                    .Append("<div class='file_format'>" _
                            & "<img id='s_" & _filechat.Hash & "' src=""" & fileimage & """ alt=""" & fileName & """ align=""absmiddle"" " _
                            & "onclick=""window.external.OpenOrDownloadFile('" & fileUrl & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" _
                            & _filechat.SaveHash & "', '" & EscapeScriptArg(fileName) & "', '" _
                            & EscapeScriptArg(ExClient.Client().Displayname) & "','','','','','')"" />" _
                            & "</div>")

                    If _isAudioFile Then
                        .Append("<div class='audio_file'></div>")
                    End If
                End If

                If _isImageFile OrElse _isAudioFile Then
                    mystring = GetTextSize(fileName)

                    If _filechat.IsForwardMessage Then
                        uservalue += 25
                    End If

                    Dim fw As Integer = mystring.Width + 5 + uservalue
                End If

                ' fTmNne is always empty here, so the block gets no extra attributes.
                .AppendFormat("<div class='single_inline_block {0}' {1}>", IIf(_isImageFile OrElse _isAudioFile, "s_file_block_size", ""), fTmNne)
                .Append("<div class='filename'>").Append(fileName).Append("</div>")
                .Append("<div class='filesize' style='display:none;'>").Append(fileSize).Append("</div>")
                ' A new send starts at "Preparing" with the meter at 0%. The cancel image first
                ' updates the page through cancelsendingfile and then asks the host to cancel the
                ' transfer with the same Hash.
                .Append("<div class='status'>" & ChangeLanguageForText("Preparing") & "</div>").Append(ControlChars.NewLine)
                .Append("<div class='sending'>")
                .Append("<div class='meter-container'>").Append(ControlChars.NewLine)
                .Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "' >").Append(ControlChars.NewLine)
                .Append("<div class='meter-value'>").Append(ControlChars.NewLine)
                .Append("<div class='meter-text'>0%</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("<div class='cancel_file' >").Append(ControlChars.NewLine)
                .Append("<img src=""" & imgPath & """  alt=""Cancel"" onclick=""javascript:cancelsendingfile('" + _filechat.Hash + "');window.external.CancelSendingFile('" & _filechat.Hash & "')"" style=""width:46px;height:16px"" align=""left"" border=""0"" />").Append(ControlChars.NewLine)
                .Append("</div>").Append(ControlChars.NewLine)
                .Append("</div>") 'sending Div
                .Append("<div class='retryfile' style='display:none;white-space: nowrap;overflow: visible'>").Append(ControlChars.NewLine)
                ' The retry span's onclick attribute is single-quoted, so apostrophes left in
                ' fileUrl are turned into &#39; before it is inlined.
                .Append("<span class='retryfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='clickretry(this, """ & ChatKey & """,""" & ToStandardDateString(createdTime) & """, """ & _filechat.SaveHash & """, """ & fileUrl.Replace("'", "&#39;") & """) '>" & ChangeLanguageForText("Retry") & "</span>").Append(ControlChars.NewLine)
                .Append("</div>") 'retryfile Div
                .Append("</div>") 'Single Block Div
                .Append("</div>")

                ' A retry copies the previous delivery state from element b_<SaveHash>: its
                ' lowercased class and the class of its first img form the new bubble bullet. If
                ' either is missing, no bullet is copied.
                If _filechat.IsRetryFile Then
                    Dim objElement As HtmlElement = _fchat.webChat.Document.GetElementById(String.Format("b_{0}", _filechat.SaveHash))

                    If objElement IsNot Nothing Then
                        Dim statusClass As String = objElement.GetAttribute("classname")

                        If Not String.IsNullOrEmpty(statusClass) Then
                            statusClass = statusClass.ToLower

                            If objElement.GetElementsByTagName("img").Count > 0 Then
                                Dim lastStatusClassName As String = objElement.GetElementsByTagName("img").Item(0).GetAttribute("classname")

                                If Not String.IsNullOrEmpty(lastStatusClassName) Then
                                    lastStatusClassName = lastStatusClassName.ToLower
                                    statusBullet = HtmlHelper.GetBulletImage("", lastStatusClassName)
                                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, statusClass, "", statusBullet, "", xArg.IsChatRoom, createdTime, xArg.Key, ExClient.Client().Displayname, xArg.IsGroupChat))
                                End If
                            End If
                        End If
                    End If
                End If

                .Append(HtmlHelper.GetQuickForwardHtml(_filechat.SaveHash, False, False, ""))
                Dim reactorEmoji As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                .Append(reactorEmoji)

                ' Only fresh sends get the bubble bullet, description, extra HTML and the closing
                ' wrapper div. For images the description width is pinned to the thumbnail width
                ' in pixels.
                If Not _filechat.IsRetryFile AndAlso Not _filechat.IsDownloadFile AndAlso Not _filechat.IsServerDownFile AndAlso Not _filechat.UserOfflineFile Then
                    .Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.Hash, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", ""), IIf(_fchat.IsSecureChat(xArg), "height:12pt", ""), statusBullet, "", xArg.IsChatRoom, createdTime, xArg.Key, ExClient.Client().Displayname, xArg.IsGroupChat))

                    If Not String.IsNullOrEmpty(_filechat.FileDescription) Then
                        Dim fdesc As String = _filechat.FileDescription
                        Dim descHtml As String = ICHAT_DESIGN.GetFileDescriptionHtml(fdesc)

                        If _isImageFile AndAlso imageWidth > 0 AndAlso Not String.IsNullOrEmpty(descHtml) Then
                            descHtml = descHtml.Replace("<div class='file-description'>", "<div class='file-description' style='width:" & imageWidth & "px;'>")
                        End If

                        .Append(descHtml).Append(ControlChars.NewLine)
                    End If

                    Dim sReactedElement As String = BrowserHelper.GetReactedEmojiHtml(_filechat.SaveHash, True, "", False)

                    .Append(BrowserHelper.GetExtraMessageHtml(xArg, _filechat.Hash))

                    .Append("</div>").Append(ControlChars.NewLine)
                    .Append(sReactedElement)
                    .Append("<div class='sep'></div>").Append(ControlChars.NewLine)
                End If

            End With
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the receiver's file bubble. includeNameHeaderHtml forces the full header and wrapper
    ''' even for download, retry and offline replays, which the constructor's retry fallback relies
    ''' on. As a side effect it marks the message unread when the chat window is inactive. On
    ''' exception it returns Nothing.
    ''' </summary>
    Private Function FileUploadReceiveHTMLCode(createdTime As DateTime, ByRef usernameHtml As String, ByRef profileHtml As String, Optional includeNameHeaderHtml As Boolean = False) As String
        Try
            Dim sb As New StringBuilder

            Dim imgPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.accept, "accept.gif")

            Dim imgPath1 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.cancel_new2, "cancel_new2.png")

            Dim imgPath2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.gif")

            Dim filepath As String = _filechat.GetFullPath(createdTime)
            Dim isactive As Boolean = WinMod.IsActiveWindow(_fchat.Handle)
            Dim fileimage As String
            Dim iUrl As String = New Uri(filepath, True).AbsoluteUri
            Dim iImage As String = HtmlHelper.GetBulletImage("", "read")
            Dim iImage1 As String
            Dim fileName As String = Path.GetFileName(_filechat.FileName)
            Dim fileSize As String = HRSize(_filechat._fileLength)
            Dim pr As String = String.Empty

            Dim mystring As SizeF
            Dim fileTmUnArg As String = String.Empty

            Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(_fchat, ChatKey)
            ' Holds the client's IsDonotFileAutoDownload setting, forced False for explicit
            ' downloads. True leaves out the meter, accept and cancel block and shows the Download
            ' link inline.
            Dim isDownloadFileAutomatically As Boolean = ExClient.Client().IsDonotFileAutoDownload
            Dim isBitClassName As String = String.Empty

            If _filechat.IsDownloadFile Then
                isDownloadFileAutomatically = False
            End If

            ' Rooms and groups look the sender up by display name to build the profile HTML.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim u As LUser
                u = UserCollection.GetUserByName(_fromDisplayname)

                profileHtml = ICHAT_DESIGN.GetUserProfileHtml(u, _fromDisplayname)
            End If

            Dim newMessage As Boolean = False

            If Not Actions.IsChatWindowActive(_fchat, xArg) Then
                newMessage = True

                xArg.NewMessageExists = True

                UnreadMessageCollection.Add(ChatKey, _filechat.SaveHash, createdTime, False)
            End If

            Dim isOwnerMessage As Boolean = _fromDisplayname = ExClient.Client().Displayname

            ' The bullet markup starts with class "read". Secure chats change it to "lock", and an
            ' unread message from someone else then becomes "o_lock" or "unread". For example, a
            ' secure chat in an inactive window receiving from another user goes from read to lock
            ' to o_lock.
            If _fchat.IsSecureChat(xArg) Then
                iImage = iImage.Replace("read", "lock")
            End If

            If newMessage AndAlso Not isOwnerMessage Then
                If _fchat.IsSecureChat(xArg) Then
                    iImage = iImage.Replace("lock", "o_lock")
                Else
                    iImage = iImage.Replace("read", "unread")
                End If
            End If

            fileimage = ImageHandler.GetExtensionImgString(filepath)
            iImage1 = Path.GetFileName(fileimage)

            ' Unlike the sending builder, this also escapes a raw typographic quote, and it edits
            ' the same URL that is used for both the src and onclick arguments.
            If iUrl.Contains("'") OrElse iUrl.Contains("%E2%80%99") OrElse iUrl.Contains("’") Then
                iUrl = iUrl.Replace("'", "\'")
                iUrl = iUrl.Replace("’", "&#8217;")
                iUrl = iUrl.Replace("%E2%80%99", "&#8217;")
            End If

            If Not String.IsNullOrEmpty(_fromDisplayname) Then
                If ExClient.Client().Displayname.Equals(_fromDisplayname) Then
                    usernameHtml = ICHAT_DESIGN.GetDisplaynameHTML(_fromDisplayname, createdTime, "")
                Else
                    usernameHtml = ICHAT_DESIGN.GetToUserDisplaynameHTML(_fromDisplayname, createdTime, xArg.Gcolor(_fromDisplayname))
                End If
            End If

            Dim imageCss As String = String.Empty

            If (_filechat.IsDownloadFile OrElse _filechat.IsRetryFile OrElse _filechat.UserOfflineFile) AndAlso Not includeNameHeaderHtml Then
                fileTmUnArg = GetTmArg(createdTime) & GetUnArg(_fromDisplayname)

                If _filechat.Hash <> _filechat.SaveHash AndAlso Not String.IsNullOrEmpty(_filechat.SaveHash) Then
                    fileTmUnArg &= GetOrgHashArg(_filechat.SaveHash)
                End If
            Else
                Dim displayData As String
                Dim forwardHtml As String = BrowserHelper.GetMultiSelectionMessageHtml(xArg, _filechat.SaveHash)

                usernameHtml = displayData

                ' The display name header comes from the own-user variant when the sender is this
                ' client, and from the to-user variant otherwise. An empty header also empties the
                ' profile HTML and adds hide_message_arrow.
                If ExClient.Client().Displayname.Equals(_fromDisplayname) Then
                    displayData = _fchat.GetDisplaynameHtml(xArg, _fromDisplayname)
                Else
                    displayData = _fchat.GetToUserDisplaynameHtml(xArg, _fromDisplayname, createdTime)
                End If

                If String.IsNullOrEmpty(displayData) Then
                    profileHtml = String.Empty
                End If

                If COMPACT_CHAT_VIEW Then
                    sb.Append("<div class='name-container'>")
                    sb.Append(profileHtml)
                    sb.Append(displayData)
                    sb.Append("</div>")
                Else
                    sb.Append(forwardHtml)
                End If

                sb.Append("<div class='bottom_8_sep'></div>").Append(ControlChars.NewLine)

                sb.Append(ICHAT_DESIGN.GetBulletMessage(_filechat.SaveHash, iImage, " filebullet " & IIf(_fchat.IsSecureChat(xArg), "lock_bullet", ""), IIf(_fchat.IsSecureChat(xArg), "height:12pt", ""), False, #1/1/1900#, "", _fromDisplayname, False))

                If COMPACT_CHAT_VIEW Then sb.Append(forwardHtml)

                If _isImageFile Then
                    imageCss = Actions.GetFileImageCss(_filechat.FileDescription)
                End If

                If Not String.IsNullOrEmpty(displayData) Then
                    imageCss += " edge-free"
                End If

                sb.Append("<div id='c_" + _filechat.SaveHash + "' " & GetTmArg(createdTime) & GetUnArg(_fromDisplayname) & " class='" & ICHAT_DESIGN.GetMessageCSS(_fromDisplayname) & IIf(String.IsNullOrEmpty(displayData), " hide_message_arrow", "") & imageCss & "'>")

                If Not COMPACT_CHAT_VIEW Then
                    sb.Append(profileHtml)
                    sb.Append(displayData)
                End If
            End If

            sb.AppendFormat("<div id='{0}' class='single_inline {2}' onmouseover='showopenfolder(this)' onmouseout='hideopenfolder(this)' {1}>",
                            _filechat.Hash, fileTmUnArg, IIf(_isImageFile OrElse _isAudioFile, "r_file_container", "")
                           ).Append(ControlChars.NewLine)

            ' The icon click passes the session, message, file and parent ids to the host's
            ' OpenOrDownloadFile. Each one is escaped so it survives inside a single-quoted script
            ' string in the attribute.
            sb.Append("<div class='file_format'>" _
                & "<img src=""" & fileimage & """ onclick=""window.external.OpenOrDownloadFile('" & iUrl & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" _
                & _filechat.SaveHash & "', '" & EscapeScriptArg(fileName) & "', '" _
                & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) _
                & "','')"" alt=""" & fileName & """ align=""absmiddle"" /></div>")

            If _isImageFile Then
                sb.Append("<div class='small_file'>" _
                    & "<img id='s_" & _filechat.Hash & "' onerror=""javascript:errorimage(this, '" & iImage1 & "')"" alt=""" & fileName & """ onclick=""openordownloadfile('" & _filechat.Hash & "','" & iUrl & "','" & ChatKey & "','" & ToStandardDateString(createdTime) _
                    & "', '" & _filechat.SaveHash & "', '" & EscapeScriptArg(fileName) & "', '" & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) _
                    & "')"" align=""absmiddle"" />").Append("</div>")
            ElseIf _isAudioFile Then
                sb.Append("<div class='audio_file'></div>")
            End If

            ' Measures the name and size text together, then pads the width. Non-compact: wider
            ' than 270 gives no pad, otherwise 110 plus 70 or 30. For example, 150 gives
            ' 110+150=260<270, so pad 180 and w='330'; 200 gives 310, so pad 140 and w='340'; 300
            ' gives w='300'. Compact pads up to 170, so a width of 100 gives w='170'.
            If _isImageFile OrElse _isAudioFile Then
                mystring = GetTextSize(fileName & fileSize)

                Dim fileNameReducationWidth As Short = 110

                If _isImageFile OrElse _isAudioFile Then
                    If Not COMPACT_CHAT_VIEW Then
                        If mystring.Width > 270 Then
                            fileNameReducationWidth = 0
                        Else
                            If (fileNameReducationWidth + mystring.Width) < 270 Then
                                fileNameReducationWidth += 70
                            Else
                                fileNameReducationWidth += 30
                            End If
                        End If
                    Else
                        If mystring.Width > 170 Then
                            fileNameReducationWidth = 0
                        Else
                            fileNameReducationWidth = 170 - mystring.Width
                        End If
                    End If
                End If

                pr = String.Format(" w='{0}' ", (mystring.Width + fileNameReducationWidth))

                pr = ICHAT_DESIGN.GetChatStyles(pr)

                ' In the non-compact view, the user's own file replaces the w attribute with r set
                ' to the bare text width, plus 10 when the file is forwarded. For example, width
                ' 150 forwarded gives r='160'.
                If isOwnerMessage AndAlso Not COMPACT_CHAT_VIEW Then
                    fileNameReducationWidth = 0
                    If _filechat.IsForwardMessage Then
                        fileNameReducationWidth = 10
                    End If

                    Dim k As Integer = mystring.Width
                    pr = String.Format(" r='{0}' ", (k + fileNameReducationWidth))
                End If
            End If

            Dim padding As String = String.Empty

            Dim fprogress As String = String.Empty

            If _isImageFile Then
                fprogress += " img-progress"
            End If

            ' The r_file_block_size class is added only for images or audio while the progress
            ' block is shown. img-progress marks image transfers.
            sb.AppendFormat("<div class='single_inline_block {0}{3}' {1} style='display:inline;{2}'>", IIf((_isImageFile OrElse _isAudioFile) AndAlso Not isDownloadFileAutomatically, "r_file_block_size", ""), pr, padding, fprogress)
            sb.Append("<div class='filename'>").Append(fileName).Append("</div>")
            sb.Append("<div class='filesize' style='display:none;'>").Append(fileSize).Append("</div>")

            sb.Append("<div class='status'></div><br />").Append(ControlChars.NewLine)

            ' The meter, accept and cancel controls exist only when the transfer can run now. The
            ' accept image calls the page's acceptfile and then the host's Acceptfile with the
            ' same Hash.
            If Not isDownloadFileAutomatically Then
                sb.Append("<div class='receiving'>")
                sb.Append("<div class='meter-container'>").Append(ControlChars.NewLine)
                sb.Append("<div class='meter-wrap' id='meter-ex_" & _filechat.Hash & "'>").Append(ControlChars.NewLine)
                sb.Append("<div class='meter-value'>").Append(ControlChars.NewLine)
                sb.Append("<div class='meter-text'>0%</div>").Append(ControlChars.NewLine)
                sb.Append("</div>").Append(ControlChars.NewLine)
                sb.Append("</div>").Append(ControlChars.NewLine)
                sb.Append("</div>").Append(ControlChars.NewLine)
                sb.Append("<div class='accept' style='display:none'>").Append(ControlChars.NewLine)
                sb.Append("<img src=""" & imgPath & """ alt=""Accept"" onclick=""acceptfile('" & _filechat.Hash & "');window.external.Acceptfile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(ControlChars.NewLine)
                sb.Append("</div>").Append(ControlChars.NewLine)
                sb.Append("<div class='cancel_file'>").Append(ControlChars.NewLine)
                sb.Append("<img src=""" & imgPath1 & """ alt=""Cancel"" onclick=""javascript:cancelreceivingfile('" & _filechat.Hash & "');window.external.CancelReceivingFile('" & _filechat.Hash & "')"" align=""left"" border=""0"" />").Append(ControlChars.NewLine)
                sb.Append("</div>")
                sb.Append("</div>")
            End If

            'mark as received.start receiving. to
            sb.Append("<div class='received' style='display:none;white-space: nowrap;overflow: visible'>")
            sb.Append("<div class='r_status'>File received.</div></div>").Append(ControlChars.NewLine)

            ' Open, Open Folder and Move links appear only for files sent by someone else. They
            ' stay hidden until the page reveals them.
            If Not isOwnerMessage Then
                sb.AppendFormat("<div class='openfile {0}' style='display:none;white-space: nowrap;overflow: visible;'>", IIf(_isAudioFile, "audio-open", "")).Append(ControlChars.NewLine)

                sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.OpenOrDownloadFile('" & iUrl & "','" & ChatKey & "','" & ToStandardDateString(createdTime) & "', '" _
                & _filechat.SaveHash & "', '" & EscapeScriptArg(fileName) & "', '" & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) _
                & "','')"">" & ChangeLanguageForText("Open") & "</span>")
                sb.Append("<span class='fsep'>.</span>")

                sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.ShowInFolder('" & iUrl & "')"">" & ChangeLanguageForText("Open Folder") & "</span>")
                sb.Append("<span class='fsep'>.</span>")

                sb.Append("<span onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.MoveReceivedFile('" & iUrl & "')"">" & ChangeLanguageForText("Move") & "</span>")
                sb.Append("</div>")
            End If

            sb.Append("<div class='cancelled' style='display:none'>").Append(ControlChars.NewLine)
            sb.Append("<div class='rc_status'>" & ChangeLanguageForText("Cancelled") & "</div>").Append(ControlChars.NewLine)

            sb.Append("</div>").Append(ControlChars.NewLine)

            ' The Download link is shown inline only when auto-download is off, which is the state
            ' the constructor leaves by dropping the transfer. The link passes the same ids as
            ' OpenOrDownloadFile, minus the URL.
            sb.AppendFormat("<div class='downloadfile' style='{0}white-space: nowrap;overflow: visible'>", IIf(Not isDownloadFileAutomatically, "display:none;", "display:inline;")).Append(ControlChars.NewLine)

            sb.Append("<span class='downloadfilespan' onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick=""window.external.DownloadFile('" & ChatKey & "','" & ToStandardDateString(createdTime) _
                & "', '" & _filechat.SaveHash & "', '" & EscapeScriptArg(fileName) & "', '" & EscapeScriptArg(_fromDisplayname) & "', '" & StringHelper.EscapeSingleQuotes(_filechat.SessionID) & "','" & EscapeScriptArg(_filechat.MessageID) & "','" & EscapeScriptArg(_filechat.FileID) & "','" & EscapeScriptArg(_filechat.ParentKey) _
                & "') "">" & ChangeLanguageForText("Download") & "</span>").Append(ControlChars.NewLine)
            sb.Append("</div>")

            sb.Append("</div>") 'single_inline_block Div
            sb.Append("</div>").Append(ControlChars.NewLine)

            ' When the sender re-downloads their own file, the message's current status class is
            ' reused for the bubble bullet so the delivery state is kept.
            If IsSenderFileDownload() Then
                Dim statusClass As String

                _fchat.GetMessageStatusClass(_filechat.SaveHash, statusClass)

                If Not String.IsNullOrEmpty(statusClass) Then
                    iImage = HtmlHelper.GetBulletImage("", statusClass)
                    sb.Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", "filebullet"), "", iImage, "", xArg.IsChatRoom, createdTime, xArg.Key, _fromDisplayname, xArg.IsGroupChat))
                End If
            End If

            sb.Append(HtmlHelper.GetQuickForwardHtml(_filechat.SaveHash, False, False, ""))

            ' Forwarded downloads leave out the reaction picker. Every other receive includes it.
            If Not _filechat.IsDownloadFile OrElse Not _filechat.IsForwardMessage Then
                Dim reactorEmoji As String = BrowserHelper.GetReactEmojiHtml(xArg.Key)
                sb.Append(reactorEmoji)
            End If

            ' AndAlso binds tighter than OrElse, so this reads: none of download, retry or
            ' offline, or a forced header. It closes the wrapper opened in the header branch
            ' above.
            If Not _filechat.IsDownloadFile AndAlso Not _filechat.IsRetryFile AndAlso Not _filechat.UserOfflineFile OrElse includeNameHeaderHtml Then
                sb.Append(ICHAT_DESIGN.GetBubbleBulletMessage(_filechat.SaveHash, IIf(_fchat.IsSecureChat(xArg), "lock_bullet", "filebullet"), "", iImage, "", xArg.IsChatRoom, createdTime, xArg.Key, _fromDisplayname, xArg.IsGroupChat))

                If Not String.IsNullOrEmpty(_filechat.FileDescription) Then
                    Dim fdesc As String = _filechat.FileDescription
                    sb.Append(ICHAT_DESIGN.GetFileDescriptionHtml(fdesc)).Append(ControlChars.NewLine)
                End If

                Dim sReactedElement As String = BrowserHelper.GetReactedEmojiHtml(_filechat.SaveHash, isOwnerMessage, "", False)

                sb.Append(BrowserHelper.GetExtraMessageHtml(xArg, _filechat.SaveHash))

                If _filechat.ReplyMessageID = "5" Then
                    sb.Append(BrowserHelper.GetWorkflowHtml())
                End If

                sb.Append("</div>").Append(ControlChars.NewLine)
                sb.Append(sReactedElement)
                sb.Append("<div class='sep'></div>").Append(ControlChars.NewLine)
            End If

            Return sb.ToString

        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' The suffix index is floor(log base 1024 of the absolute byte count), and the value is
    ''' rounded to one decimal. For example, 1536 gives place 1 and "1.5KB", 0 gives "0B", and -2048
    ''' gives "-2KB". Long.MinValue makes Math.Abs throw OverflowException.
    ''' </summary>
    Private Shared Function BytesToString(byteCount As Long) As String
        Dim suf As String() = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        If byteCount = 0 Then
            Return "0" & suf(0)
        End If

        Dim bytes As Long = Math.Abs(byteCount)
        Dim place As Int32 = Convert.ToInt32(Math.Floor(Math.Log(bytes, 1024)))
        Dim num As Double = Math.Round(bytes / Math.Pow(1024, place), 1)
        Return (Math.Sign(byteCount) * num).ToString() & suf(place)
    End Function

#Region ""

    Private Function GetTmArg(dt As Date) As String
        ' Writes the standard date string as a double-quoted tm attribute, without any escaping.
        Return String.Format(" tm=""{0}"" ", Func.ToStandardDateString(dt))
    End Function

    Private Function GetUnArg(name As String) As String
        ' The un attribute carries the name through EscapeScriptArg, so it can sit inside the
        ' double-quoted attribute.
        Return String.Format(" un=""{0}"" ", EscapeScriptArg(name))
    End Function

    Private Function EscapeScriptArg(value As String) As String
        ' The quote escaping runs before HtmlEncode, and the browser decodes the entities before
        ' the script runs, so the script sees exactly the quote-escaped text.
        Return System.Net.WebUtility.HtmlEncode(StringHelper.EscapeSingleQuotes(value))
    End Function

    Private Function GetOrgHashArg(orgHash As String) As String
        ' The orghash value only has its single quotes escaped and is not HTML-encoded.
        Return String.Format(" orghash=""{0}"" ", StringHelper.EscapeSingleQuotes(orgHash))
    End Function

#End Region

End Class
