Imports System.Drawing
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client

Namespace File

    ''' <summary>
    ''' One file sent or received in a chat. Sending: Init with the receiver and the local file, then
    ''' ThreadSendSiIq offers it (a stream-initiation IQ with the file's name and size). Receiving:
    ''' Init with the offer IQ, then Acceptfile or CancelReceivingFile answers it (Init itself accepts a file the
    ''' server kept while the user was signed out). The chat window
    ''' follows FileStatus, FileProgress, FileSize and FileCompleted.
    ''' </summary>
    Public Class FileTransfer

        Public Const TYPE_SEND As Integer = 0
        Public Const TYPE_RECEIVE As Integer = 1
        ''' <summary>Seconds an offer waits for an answer before TimeOut is set.</summary>
        Private Const ANSWER_SECONDS As Integer = 120
        ''' <summary>The file's bytes travel in blocks of this size, each in an IQ (in-band bytestream), relayed by the server.</summary>
        Private Const BLOCK_SIZE As Integer = 12288
        Private Const IBB_NS As String = "http://jabber.org/protocol/ibb"

        Public Event FileCompleted(fTransfer As FileTransfer)
        Public Event FileProgress(progress As Short)
        Public Event FileStatus(status As String)
        Public Event FileSize(size As Long)

        Public _from As Jid
        Public _to As Jid
        Public _fileLength As Long

        Public Property Hash As String = String.Empty
        Public Property SaveHash As String = String.Empty
        Public Property SID As String = String.Empty
        Public Property SessionID As String = String.Empty
        Public Property MessageID As String = String.Empty
        Public Property FileID As String = String.Empty
        Public Property ParentKey As String = String.Empty
        Public Property ReplyMessageID As String = String.Empty
        ''' <summary>The folder the file is saved in (received) or read from (sent).</summary>
        Public Property Folder As String = String.Empty
        Public Property FileName As String = String.Empty
        Public Property OrgFileName As String = String.Empty
        Public Property FileDescription As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
        Public Property CreatedTime As Date = Now
        ''' <summary>TYPE_SEND or TYPE_RECEIVE.</summary>
        Public Property FType As Integer
        Public Property PProgress As Short
        Public Property ToUsers As String = String.Empty
        Public Property ChatRoomKey As String = String.Empty
        Public Property PluginID As String = String.Empty
        Public Property RemoteServerID As Long
        Public Property DriveFromKey As String = String.Empty
        Public Property DriveVersionKey As String = String.Empty
        Public Property DriveCreatedBy As Long
        Public Property DriveCreatedByName As String = String.Empty

        Public Property IsDownloadFile As Boolean
        Public Property IsRetryFile As Boolean
        Public Property IsForwardMessage As Boolean
        Public Property UserOfflineFile As Boolean
        Public Property IsChatRoom As Boolean
        Public Property SilentMode As Boolean
        Public Property LargerFile As Boolean
        Public Property IsGroupFile As Boolean
        Public Property IsServerDownFile As Boolean
        Public Property IsSecureChat As Boolean
        Public Property IsDriveFile As Boolean
        Public Property IsDownloadLogs As Boolean
        Public Property SnoozeUnread As Boolean
        Public Property NoDevicesFound As Boolean
        Public Property Cancelled As Boolean
        Public Property TimeOut As Boolean
        Public Property Failed As Boolean
        Public Property IsCompleted As Boolean

        ''' <summary>What to do with a file of a special kind once it is here (update, logs, profiles...).</summary>
        Private _onUpdate As Action(Of String)
        Private _onElement As Action(Of Packet.protocol.Element)
        Private _onDownloadLogs As DownloadLogsHandler
        Private _onOfflineFiles As Action(Of String)
        Private _onProfiles As Action(Of String)
        Private _onRoomProfiles As Action(Of String)
        Private _answerTimer As Threading.Timer
        ''' <summary>The connection the transfer was made on (the signed-in client when it was set up).</summary>
        Private _client As XMPPClient
        ''' <summary>Downloaded logs asked for the central log viewer or the Report plug-in (not for the local log).</summary>
        Private _isViewCentralLog As Boolean
        Private _isReportLog As Boolean
        ''' <summary>The received file while its blocks come in.</summary>
        Private _receiveStream As IO.FileStream
        Private _received As Long

        Private ReadOnly Property Connection As XMPPClient
            Get
                Return If(_client, ExClient.Client())
            End Get
        End Property

        ''' <summary>The file's size in bytes.</summary>
        Public ReadOnly Property GetFileSize As Long
            Get
                Return _fileLength
            End Get
        End Property

#Region "Init"

        ''' <summary>A file announced in a message (drive and plug-in files): its sender, name and hash.</summary>
        Public Sub Init(m As Message)
            _client = ExClient.Client()
            _from = m.From
            _to = m.To
            FType = TYPE_RECEIVE
            Hash = m.GetAttribute("hash")
            SaveHash = Hash
            FileName = m.GetAttribute("filename")
            OrgFileName = FileName
            SID = m.GetAttribute("sid")
            MessageID = m.Id
            Long.TryParse(m.GetAttribute("size"), _fileLength)
        End Sub

        ''' <summary>Takes downloaded logs: the file, whether it is the central log, its sender, files still to come, report log, plug-in.</summary>
        Public Delegate Sub DownloadLogsHandler(downloadFile As String, isViewCentralLog As Boolean, fromJid As Jid, remainingFilesCount As Short, isReportLog As Boolean, pluginID As String)

        ''' <summary>
        ''' A file offered by an IQ with stream initiation. The handlers take files of a special kind:
        ''' a client update, an element for a plug-in, downloaded logs, files received while offline,
        ''' user photos and room photos.
        ''' </summary>
        Public Sub Init(iq As IQ, Optional onUpdate As Action(Of String) = Nothing, Optional onElement As Action(Of Packet.protocol.Element) = Nothing,
                        Optional onDownloadLogs As DownloadLogsHandler = Nothing, Optional onOfflineFiles As Action(Of String) = Nothing,
                        Optional onProfiles As Action(Of String) = Nothing, Optional onRoomProfiles As Action(Of String) = Nothing)
            _client = ExClient.Client()
            _from = iq.From
            _to = iq.To
            FType = TYPE_RECEIVE
            _onUpdate = onUpdate
            _onElement = onElement
            _onDownloadLogs = onDownloadLogs
            _onOfflineFiles = onOfflineFiles
            _onProfiles = onProfiles
            _onRoomProfiles = onRoomProfiles
            Dim si = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
            If si IsNot Nothing Then
                SID = si.Id
                If si.File IsNot Nothing Then
                    FileName = si.File.Name
                    _fileLength = si.File.Size
                End If
            End If
            OrgFileName = FileName
            Hash = If(iq.GetAttribute("hash"), iq.Id)
            ' A forwarded or re-sent file keeps the ID of its first message (orghash) in the log.
            SaveHash = If(iq.HasAttribute("orghash"), iq.GetAttribute("orghash"), Hash)
            Folder = IO.Path.Combine(Common.Modcommon.FILE_PATH, "Received Files")
            ' The message's time (dt, UTC) picks the month folder, as the chat shows it.
            If iq.HasAttribute("dt") Then CreatedTime = Packet.util.Time.ISO_8601Date(iq.GetAttribute("dt"))
            MessageID = iq.GetAttribute("msgid")
            IsChatRoom = iq.HasAttribute("chatroom")
            IsDownloadFile = iq.HasAttribute("downloadfile")
            IsRetryFile = iq.HasAttribute("retryfile")
            SilentMode = iq.HasAttribute("silent")
            IsDriveFile = iq.HasAttribute("drivefile")
            IsDownloadLogs = iq.HasAttribute("downloadlogs")
            _isViewCentralLog = iq.HasAttribute("viewcentrallog")
            _isReportLog = iq.HasAttribute("report")
            If iq.HasAttribute("pluginid") Then PluginID = iq.GetAttribute("pluginid")
            UserOfflineFile = iq.HasAttribute("userofflinefile")
            IsServerDownFile = iq.HasAttribute("serverfirst")
            FileDescription = iq.GetAttribute("description")
            RaiseEvent FileSize(_fileLength)
            ' A file the server kept while the user was signed out is taken without asking, once the caller
            ' (on the UI thread, when there is one) has hooked this transfer's events.
            If UserOfflineFile Then
                Dim ui = Threading.SynchronizationContext.Current
                If ui Is Nothing Then Acceptfile() Else ui.Post(Sub(s) Acceptfile(), Nothing)
            End If
        End Sub

        ''' <summary>A file to send: to the receiver (user, group or room), the local path and how it is shown and logged.</summary>
        Public Sub Init(toJid As Jid, localPath As String, folder As String, isShowInChat As Boolean, id As String, isChatRoom As Boolean,
                        Optional toUsers As String = "", Optional toUsersWithStatus As String = "", Optional groupType As Integer = 1, Optional hash As String = "", Optional isShowTab As Boolean = False,
                        Optional sid As String = "", Optional isPlugin As Boolean = False, Optional chatRoomKey As String = "", Optional pluginID As String = "", Optional mailType As String = "",
                        Optional sessionID As String = "", Optional isRetry As Boolean = False, Optional isSecureChat As Boolean = False,
                        Optional flag20 As Boolean = False, Optional isSilent As Boolean = False, Optional flag22 As Boolean = False,
                        Optional isGroupChatReply As Boolean = False, Optional flag24 As Boolean = False, Optional isRidAttr As Boolean = False,
                        Optional createdTime As Date = #1/1/1900#, Optional fileID As String = "", Optional parentHash As String = "",
                        Optional description As String = "", Optional flag30 As Boolean = False, Optional postFix As String = "",
                        Optional flag32 As Boolean = False, Optional isRemoteServer As Boolean = False, Optional flag34 As Boolean = False,
                        Optional flag35 As Boolean = False, Optional flag36 As Boolean = False, Optional arg37 As String = "",
                        Optional arg38 As String = "", Optional flag39 As Boolean = False, Optional remoteServerID As Long = 0)
            _to = toJid
            _client = ExClient.Client()
            _from = _client?.MyJid
            FType = TYPE_SEND
            FileName = localPath
            OrgFileName = IO.Path.GetFileName(localPath)
            Me.Folder = If(String.IsNullOrEmpty(folder), IO.Path.GetDirectoryName(localPath), folder)
            MessageID = id
            Me.IsChatRoom = isChatRoom
            Me.ToUsers = toUsers
            Me.Hash = If(String.IsNullOrEmpty(hash), Guid.NewGuid().ToString("N"), hash)
            SaveHash = Me.Hash
            Me.SID = If(String.IsNullOrEmpty(sid), Guid.NewGuid().ToString("N"), sid)
            Me.ChatRoomKey = chatRoomKey
            Me.PluginID = pluginID
            Me.SessionID = sessionID
            IsRetryFile = isRetry
            Me.IsSecureChat = isSecureChat
            SilentMode = isSilent
            If createdTime <> #1/1/1900# Then Me.CreatedTime = createdTime
            Me.FileID = fileID
            ParentKey = parentHash
            FileDescription = description
            Me.RemoteServerID = remoteServerID
            If IO.File.Exists(localPath) Then _fileLength = New IO.FileInfo(localPath).Length
            RaiseEvent FileSize(_fileLength)
        End Sub

#End Region

#Region "Offer and answer"

        ''' <summary>Offers the file to the receiver (on a pool thread) and waits for the answer in OnIq.</summary>
        Public Sub ThreadSendSiIq()
            Threading.ThreadPool.QueueUserWorkItem(Sub() SendSiIq())
        End Sub

        Private Sub SendSiIq()
            Try
                Dim iq As New IQ(IqType.set, _from, _to)
                iq.Id = SID
                Dim si As New SI With {.Id = SID, .File = New SiFile With {.Name = OrgFileName, .Size = _fileLength}}
                iq.AddChild(si)
                iq.SetAttribute("hash", Hash)
                iq.SetAttribute("dt", Packet.util.Time.ISO_8601Date(CreatedTime))
                If Not String.IsNullOrEmpty(MessageID) Then iq.SetAttribute("msgid", MessageID)
                If Not String.IsNullOrEmpty(FileDescription) Then iq.SetAttribute("description", FileDescription)
                If IsChatRoom Then iq.SetAttribute("chatroom", "1")
                Connection.IqGrabber.Add(iq.Id, AddressOf OnIqCallback, Nothing)
                Connection.Send(iq)
                RaiseEvent FileStatus("Waiting")
                StartTimer(True)
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-SendSiIq", ex)
                SetFailed(ex.Message)
            End Try
        End Sub

        Private Sub OnIqCallback(sender As Object, iq As IQ, data As Object)
            OnIq(sender, iq)
        End Sub

        ''' <summary>The receiver's answer to the offer: accepted, or refused / failed with its reason.</summary>
        Public Sub OnIq(sender As Object, iq As IQ)
            Try
                StopTimer()
                If iq.Type = IqType.error Then
                    SetFailed(If(iq.Error Is Nothing, "Failed", iq.Error.Message))
                ElseIf iq.Type = IqType.result Then
                    RaiseEvent FileStatus("Accepted")
                    Threading.ThreadPool.QueueUserWorkItem(Sub() SendData())
                End If
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-OnIq", ex)
            End Try
        End Sub

        ''' <summary>The receiver takes the offered file.</summary>
        Public Sub Acceptfile()
            Try
                StopTimer()
                Dim path As String = GetFullPath(CreatedTime)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
                _receiveStream = New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write)
                _received = 0
                AddHandler Connection.OnIq, AddressOf OnDataIq
                Dim iq As New IQ(IqType.result, _to, _from)
                iq.Id = SID
                Connection.Send(iq)
                RaiseEvent FileStatus("Accepted")
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-Acceptfile", ex)
                SetFailed(ex.Message)
            End Try
        End Sub

        ''' <summary>The receiver refuses the offered file.</summary>
        Public Sub CancelReceivingFile()
            Try
                StopTimer()
                Cancelled = True
                Dim iq As New IQ(IqType.error, _to, _from)
                iq.Id = SID
                iq.Error = New [Error] With {.Code = 406, .Message = "Cancelled"}
                Connection?.Send(iq)
                ' Stopped while its blocks came in: the part already written goes.
                If _receiveStream IsNot Nothing Then
                    RemoveHandler Connection.OnIq, AddressOf OnDataIq
                    _receiveStream.Dispose()
                    IO.File.Delete(GetFullPath(CreatedTime))
                End If
                RaiseEvent FileStatus("Cancelled")
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-CancelReceivingFile", ex)
            End Try
        End Sub

        Public Sub CancelSendingFile()
            StopTimer()
            Cancelled = True
            RaiseEvent FileStatus("Cancelled")
        End Sub

        ''' <summary>The sender, once the file is accepted: its bytes block by block, then the close (with the size sent).</summary>
        Private Sub SendData()
            Dim sent As Long
            Try
                Using fs As IO.FileStream = IO.File.OpenRead(GetFullPath())
                    Dim buffer(BLOCK_SIZE - 1) As Byte
                    Dim seq As Integer
                    Do
                        Dim n As Integer = fs.Read(buffer, 0, buffer.Length)
                        If n <= 0 OrElse Cancelled Then Exit Do
                        Dim iq As New IQ(IqType.set, _from, _to) With {.Id = String.Format("{0}_{1}", SID, seq)}
                        Dim data As New protocol.Element("data", Convert.ToBase64String(buffer, 0, n), IBB_NS)
                        data.SetAttribute("sid", SID)
                        data.SetAttribute("seq", seq)
                        iq.AddChild(data)
                        Connection.Send(iq)
                        seq += 1
                        sent += n
                        SetProgress(sent)
                    Loop
                End Using
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-SendData", ex)
                SetFailed(ex.Message)
            End Try
            Try
                Dim close As New IQ(IqType.set, _from, _to) With {.Id = SID & "_close"}
                Dim el As New protocol.Element("close", IBB_NS)
                el.SetAttribute("sid", SID)
                el.SetAttribute("size", sent)
                If Cancelled OrElse Failed Then el.SetAttribute("cancel", "1")
                close.AddChild(el)
                Connection.Send(close)
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-SendData", ex)
            End Try
            If Not Cancelled AndAlso Not Failed Then CloseFile(True)
        End Sub

        ''' <summary>
        ''' The receiver: a block of this transfer is written, a close ends it; the file is complete
        ''' only when every byte the sender sent is here.
        ''' </summary>
        Public Sub OnDataIq(sender As Object, iq As IQ)
            Try
                Dim data = iq.SelectSingleElement("data", IBB_NS)
                Dim close = iq.SelectSingleElement("close", IBB_NS)
                Dim el = If(data, close)
                If el Is Nothing OrElse el.GetAttribute("sid") <> SID Then Exit Sub
                If data IsNot Nothing Then
                    Dim bytes As Byte() = Convert.FromBase64String(data.Value)
                    _receiveStream.Write(bytes, 0, bytes.Length)
                    _received += bytes.Length
                    SetProgress(_received)
                    Exit Sub
                End If
                RemoveHandler Connection.OnIq, AddressOf OnDataIq
                _receiveStream.Dispose()
                Dim size As Long
                Long.TryParse(close.GetAttribute("size"), size)
                If close.HasAttribute("cancel") Then
                    Cancelled = True
                    IO.File.Delete(GetFullPath(CreatedTime))
                    RaiseEvent FileStatus("Cancelled")
                    CloseFile(False)
                ElseIf _received <> size Then
                    SetFailed("Incomplete")
                    CloseFile(False)
                Else
                    CloseFile(True)
                End If
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-OnDataIq", ex)
            End Try
        End Sub

        Private Sub SetProgress(done As Long)
            Dim pct As Short = CShort(If(_fileLength > 0, Math.Min(100, done * 100 \ _fileLength), 100))
            If pct = PProgress Then Exit Sub
            PProgress = pct
            RaiseEvent FileProgress(pct)
        End Sub

        ''' <summary>Waits ANSWER_SECONDS for an answer; waitAnswer False just keeps the offer open until the user answers.</summary>
        Public Sub StartTimer(waitAnswer As Boolean)
            StopTimer()
            If Not waitAnswer Then Return
            _answerTimer = New Threading.Timer(Sub()
                                                   TimeOut = True
                                                   SetFailed("Timeout")
                                               End Sub, Nothing, ANSWER_SECONDS * 1000, Threading.Timeout.Infinite)
        End Sub

        Private Sub StopTimer()
            _answerTimer?.Dispose()
            _answerTimer = Nothing
        End Sub

        Private Sub SetFailed(message As String)
            Failed = True
            ErrorMessage = message
            RaiseEvent FileStatus("Failed")
        End Sub

#End Region

#Region "The file on disk"

        ''' <summary>
        ''' The file's path. A received file is kept under a folder per month of its date
        ''' (yyyyMM) when a date is given; #1/1/1900# means the folder itself.
        ''' </summary>
        Public Function GetFullPath(Optional ByVal dt As Date = #1/1/1900#) As String
            If FType = TYPE_SEND AndAlso IO.Path.IsPathRooted(FileName) Then Return FileName
            If dt = #1/1/1900# Then Return IO.Path.Combine(Folder, FileName)
            Return IO.Path.Combine(Folder, dt.ToString("yyyyMM"), FileName)
        End Function

        ''' <summary>Width and height of the file when it is a picture (0 otherwise).</summary>
        Public Sub GetImageFileSize(ByRef width As Integer, ByRef height As Integer)
            width = 0 : height = 0
            Try
                Using img = Image.FromFile(GetFullPath())
                    width = img.Width
                    height = img.Height
                End Using
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Writes the file's row into the month's log table: sent ("S") or received ("R"), in a
        ''' single chat (UserID = the other side) or in a group chat or room (GroupChatKey), with
        ''' its state (fileMode: "Pending", "offline", "file received"...). Silent files and a
        ''' switched-off log write nothing.
        ''' </summary>
        Public Sub SaveLog(fileMode As String, orderID As Short, createdTime As Date, isUnread As Boolean)
            Try
                If SilentMode OrElse Not Settings.ChatLogSave Then Exit Sub
                Dim isSend As Boolean = FType = TYPE_SEND
                Dim other As Jid = If(isSend, _to, _from)
                Dim myName As String = If(Connection?.Displayname, String.Empty)
                Dim log As New OMDB.DTO.UserLog With {
                    .MessageID = SaveHash, .CreatedTime = Common.Modcommon.ToStandardDateString(createdTime),
                    .Type = If(isSend, "S", "R"), .Message = IO.Path.GetFileName(FileName),
                    .IsFile = True, .FileName = IO.Path.GetFileName(FileName), .FilePath = GetFullPath(createdTime),
                    .FileSize = _fileLength, .FileMode = fileMode, .FileDescription = FileDescription,
                    .ReplyMessageID = ReplyMessageID, .IsUnread = isUnread, .OrderId = orderID,
                    .RemoteServerID = RemoteServerID}
                If IsChatRoom OrElse IsGroupFile OrElse other.ToString().Contains("conference.") Then
                    log.IsGroupChat = True
                    log.IsChatRoom = IsChatRoom
                    log.GroupChatKey = other.Bare
                    log.FromName = If(isSend, myName, GetName(other.Resource))
                Else
                    log.UserID = CLng(Val(Common.Modcommon.UserID(other)))
                    Dim otherName As String = GetName(Common.Modcommon.UserID(other))
                    log.FromName = If(isSend, myName, otherName)
                    log.ToName = If(isSend, otherName, myName)
                End If
                Common.Modcommon.OMLOGDB.InsertUserLogTable(Common.Modcommon.OMLOGDB.CTableName(createdTime), log)
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-SaveLog", ex)
            End Try
        End Sub

        ''' <summary>The user's name for a user id (a room member's resource); the id itself when the user is unknown.</summary>
        Private Shared Function GetName(userID As String) As String
            Dim id As Long
            If Long.TryParse(userID, id) Then
                Dim u = User.UserServices.GetUser(id)
                If u IsNot Nothing Then Return u.Name
            End If
            Return If(userID, String.Empty)
        End Function

        ''' <summary>
        ''' The transfer ended: completed (all bytes here) or not. A completed file's log row becomes "file sent" or
        ''' "file received"; a file the server kept while the user was signed out gets its row here, unread.
        ''' </summary>
        Public Sub CloseFile(isCompleted As Boolean)
            StopTimer()
            Me.IsCompleted = isCompleted
            If isCompleted Then
                Try
                    If UserOfflineFile Then
                        SaveLog("file received", 0, CreatedTime, True)
                    Else
                        Common.Modcommon.OMLOGDB?.UpdateFileMode(SaveHash, If(FType = TYPE_SEND, "file sent", "file received"))
                    End If
                Catch ex As Exception
                    Common.Func.LogData("FileTransfer-CloseFile", ex)
                End Try
                PProgress = 100
                RaiseEvent FileProgress(100)
                RaiseEvent FileCompleted(Me)
                If IsDownloadLogs AndAlso _onDownloadLogs IsNot Nothing Then _onDownloadLogs(GetFullPath(CreatedTime), _isViewCentralLog, _from, 0, _isReportLog, PluginID)
            End If
        End Sub

        Public Sub OpenReceivedFile()
            Try
                Process.Start(GetFullPath())
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-OpenReceivedFile", ex)
            End Try
        End Sub

        Public Sub ShowInFolder()
            Try
                Process.Start(IO.Path.GetDirectoryName(GetFullPath()))
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-ShowInFolder", ex)
            End Try
        End Sub

        ''' <summary>Lets the user move the received file elsewhere.</summary>
        Public Sub MoveReceivedFile()
            Try
                Using dlg As New SaveFileDialog With {.FileName = IO.Path.GetFileName(GetFullPath())}
                    If dlg.ShowDialog() = DialogResult.OK Then
                        IO.File.Move(GetFullPath(), dlg.FileName)
                        Folder = IO.Path.GetDirectoryName(dlg.FileName)
                        FileName = IO.Path.GetFileName(dlg.FileName)
                    End If
                End Using
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-MoveReceivedFile", ex)
            End Try
        End Sub

        ''' <summary>The transfer is no longer followed (Util.FileWorkers).</summary>
        Public Sub RemoveFromCollection()
            Util.FileWorkers.Remove(Hash)
        End Sub

        Protected Sub OnFileCompleted()
            RaiseEvent FileCompleted(Me)
        End Sub

#End Region

    End Class

End Namespace
