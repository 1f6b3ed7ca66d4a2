Imports System.Drawing
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol.advanced
Imports OM.Packet.protocol.client

Namespace File

    ''' <summary>
    ''' One file sent or received in a chat. Sending: Init with the receiver and the local file, then
    ''' ThreadSendSiIq offers it (a stream-initiation IQ with the file's name and size). Receiving:
    ''' Init with the offer IQ, then Acceptfile or CancelReceivingFile answers it. The chat window
    ''' follows FileStatus, FileProgress, FileSize and FileCompleted.
    ''' </summary>
    Public Class FileTransfer

        Public Const TYPE_SEND As Integer = 0
        Public Const TYPE_RECEIVE As Integer = 1
        ''' <summary>Seconds an offer waits for an answer before TimeOut is set.</summary>
        Private Const ANSWER_SECONDS As Integer = 120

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
        Private _onReceived As [Delegate]()
        Private _answerTimer As Threading.Timer

        ''' <summary>The file's size in bytes.</summary>
        Public ReadOnly Property GetFileSize As Long
            Get
                Return _fileLength
            End Get
        End Property

#Region "Init"

        ''' <summary>A file announced in a message (drive and plug-in files): its sender, name and hash.</summary>
        Public Sub Init(m As Message)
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

        ''' <summary>
        ''' A file offered by an IQ with stream initiation. The handlers take files of a special kind
        ''' (in the order: update, element, download logs, offline files, profiles, room profiles).
        ''' </summary>
        Public Sub Init(iq As IQ, ParamArray onReceived As [Delegate]())
            _from = iq.From
            _to = iq.To
            FType = TYPE_RECEIVE
            _onReceived = onReceived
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
            SaveHash = Hash
            MessageID = iq.GetAttribute("msgid")
            IsChatRoom = iq.HasAttribute("chatroom")
            IsDownloadFile = iq.HasAttribute("downloadfile")
            IsRetryFile = iq.HasAttribute("retryfile")
            SilentMode = iq.HasAttribute("silent")
            IsDriveFile = iq.HasAttribute("drivefile")
            IsDownloadLogs = iq.HasAttribute("downloadlogs")
            UserOfflineFile = iq.HasAttribute("userofflinefile")
            IsServerDownFile = iq.HasAttribute("serverfirst")
            FileDescription = iq.GetAttribute("description")
            RaiseEvent FileSize(_fileLength)
        End Sub

        ''' <summary>A file to send: to the receiver (user, group or room), the local path and how it is shown and logged.</summary>
        Public Sub Init(toJid As Jid, localPath As String, folder As String, isShowInChat As Boolean, id As String, isChatRoom As Boolean,
                        toUsers As String, toUsersWithStatus As String, groupType As Integer, hash As String, isShowTab As Boolean,
                        sid As String, isPlugin As Boolean, chatRoomKey As String, pluginID As String, mailType As String,
                        sessionID As String, isRetry As Boolean, isSecureChat As Boolean,
                        Optional flag20 As Boolean = False, Optional isSilent As Boolean = False, Optional flag22 As Boolean = False,
                        Optional isGroupChatReply As Boolean = False, Optional flag24 As Boolean = False, Optional isRidAttr As Boolean = False,
                        Optional createdTime As Date = #1/1/1900#, Optional fileID As String = "", Optional parentHash As String = "",
                        Optional description As String = "", Optional flag30 As Boolean = False, Optional postFix As String = "",
                        Optional flag32 As Boolean = False, Optional isRemoteServer As Boolean = False, Optional flag34 As Boolean = False,
                        Optional flag35 As Boolean = False, Optional flag36 As Boolean = False, Optional arg37 As String = "",
                        Optional arg38 As String = "", Optional flag39 As Boolean = False, Optional remoteServerID As Long = 0)
            _to = toJid
            _from = ExClient.Client()?.MyJid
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
                If Not String.IsNullOrEmpty(MessageID) Then iq.SetAttribute("msgid", MessageID)
                If Not String.IsNullOrEmpty(FileDescription) Then iq.SetAttribute("description", FileDescription)
                If IsChatRoom Then iq.SetAttribute("chatroom", "1")
                ExClient.Client().IqGrabber.Add(iq.Id, AddressOf OnIqCallback, Nothing)
                ExClient.Client().Send(iq)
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
                End If
            Catch ex As Exception
                Common.Func.LogData("FileTransfer-OnIq", ex)
            End Try
        End Sub

        ''' <summary>The receiver takes the offered file.</summary>
        Public Sub Acceptfile()
            Try
                StopTimer()
                Dim iq As New IQ(IqType.result, _to, _from)
                iq.Id = SID
                ExClient.Client().Send(iq)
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
                ExClient.Client()?.Send(iq)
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

        ''' <summary>The transfer ended: completed (all bytes here) or not.</summary>
        Public Sub CloseFile(isCompleted As Boolean)
            StopTimer()
            Me.IsCompleted = isCompleted
            If isCompleted Then
                PProgress = 100
                RaiseEvent FileProgress(100)
                RaiseEvent FileCompleted(Me)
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
