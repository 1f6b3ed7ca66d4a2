Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Web
Imports OM.File
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.User
Imports OM.Common

''' <summary>
''' Gives COM callers one object whose public methods turn string arguments into actions on the
''' application's forms, chat state, protocol messages and plugins. Each constructor stores one host
''' (chat window, log view, theme or background page, drive chooser, user properties or poll
''' creator) and leaves every other field Nothing. A method therefore works only when the helper was
''' built for the host it uses, and several methods branch on which field is set. Chat methods fetch
''' per-chat state with ICHAT_TABS.GetExtendsArg and pick group or one-to-one forms by whether the
''' key contains "conference.". Most methods send exceptions to LogData, so a failed Function
''' returns Nothing.
''' </summary>
<ComVisible(True)> _
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
Public NotInheritable Class ChatScriptHelper

    ''' <summary>
    ''' Host chat window, set only by its own constructor. Most chat, tab, gallery and multiselect
    ''' methods dereference it without a check, so on a helper built for another host they raise an
    ''' exception, which is logged where the method has a Try.
    ''' </summary>
    Private _chatMaster As ChatMaster
    ''' <summary>
    ''' Besides being a host, a non-Nothing value marks calls as coming from the log view: drive
    ''' requests get "viewlog" as their source, GetLastseenUsers adds a viewlog attribute, and the
    ''' react-emoji and vote paths pass it on.
    ''' </summary>
    Private _frmViewLog As frmViewLog
    ''' <summary>
    ''' The fallback for the image and theme calls in the background region when _customBackground
    ''' is Nothing.
    ''' </summary>
    Private _chooseTheme As ChooseTheme
    ''' <summary>
    ''' Preferred target of SelectImage, CloseTheme and RemoveThemeImage. The bubble, colour and
    ''' font setters use it unconditionally.
    ''' </summary>
    Private _customBackground As CustomBackground
    Private _voipNotification As VoipNotification
    ''' <summary>
    ''' Target of ChangeRoom and of the whole "Drive Files" region.
    ''' </summary>
    Private _driveFilesChooser As DriveFilesChooser
    ''' <summary>
    ''' Used only by ClearPassword.
    ''' </summary>
    Private _deviceHistory As UserProperties
    ''' <summary>
    ''' Supplies the target key and the room flag to CreatePoll, and is closed by ClosePoll.
    ''' </summary>
    Private _createPoll As CreateViewPoll

#Region "Public Methods"

    ''' <summary>
    ''' Each overload sets exactly one host field, so the overload chosen decides which family of
    ''' methods can be used.
    ''' </summary>
    Public Sub New(ByVal cMaster As ChatMaster)
        _chatMaster = cMaster
    End Sub

    Public Sub New(ByVal cMaster As frmViewLog)
        _frmViewLog = cMaster
    End Sub

    Public Sub New(ByVal cTheme As ChooseTheme)
        _chooseTheme = cTheme
    End Sub

    Public Sub New(ByVal cBackground As CustomBackground)
        _customBackground = cBackground
    End Sub

    Public Sub New(ByVal vNotification As VoipNotification)
        _voipNotification = vNotification
    End Sub

    Public Sub New(ByVal driveFilesChooser As DriveFilesChooser)
        _driveFilesChooser = driveFilesChooser
    End Sub

    Public Sub New(ByVal dHistory As UserProperties)
        _deviceHistory = dHistory
    End Sub

    Public Sub New(cPoll As CreateViewPoll)
        _createPoll = cPoll
    End Sub

    ''' <summary>
    ''' Leaves every host field Nothing. Only members that never touch a host field work here, such
    ''' as SendMessage, OpenPath, the emoji storage pair and the plugin-message senders.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the translated text, or Nothing when the translation throws, because the Catch falls
    ''' off the end of the Function.
    ''' </summary>
    Public Function ChangeLanguage(ByVal msg As String) As String
        Try
            Return ChangeLanguageForText(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub OnDrop(e As DragEventArgs)
    End Sub

    ''' <summary>
    ''' Operations RaiseFileAction can forward to a FileTransfer found by its hash. Of the public
    ''' methods, only Acceptfile, CancelReceivingFile and CancelSendingFile go through it. The
    ''' public methods named like the other three values call HtmlHelper directly.
    ''' </summary>
    Enum FileAction
        AcceptFile = 0
        ShowInFolder = 1
        OpenReceivedFile = 2
        MoveReceivedFile = 3
        CancelReceivingFile = 4
        CancelSendingFile = 5
    End Enum

    ''' <summary>
    ''' The hash is the key into Util.FileForms. When no transfer is registered under it,
    ''' RaiseFileAction does nothing.
    ''' </summary>
    Public Sub CancelReceivingFile(ByVal hash As String)
        RaiseFileAction(hash, FileAction.CancelReceivingFile)
    End Sub

    Public Sub CancelSendingFile(ByVal hash As String)
        RaiseFileAction(hash, FileAction.CancelSendingFile)
    End Sub

    Public Sub Acceptfile(ByVal hash As String)
        RaiseFileAction(hash, FileAction.AcceptFile)
    End Sub


    ''' <summary>
    ''' Calls HtmlHelper.OpenFile with its second argument True, whereas OpenReceivedFile passes
    ''' only the file name.
    ''' </summary>
    Public Sub ShowInFolder(ByVal filename As String)
        HtmlHelper.OpenFile(filename, True)
    End Sub

    ''' <summary>
    ''' The chat window takes precedence. The log view is used only when this helper has no chat
    ''' window.
    ''' </summary>
    Public Sub RemoveStarredMessage(ByVal messageID As String)
        If _chatMaster IsNot Nothing Then
            _chatMaster.RemoveStarredMessage(messageID)
        Else
            _frmViewLog.RemoveStarredMessage(messageID)
        End If
    End Sub

    ''' <summary>
    ''' Starring is possible only from a chat window. On any other host the call is ignored.
    ''' </summary>
    Public Sub StarMessage(ByVal messageID As String)
        If _chatMaster IsNot Nothing Then _chatMaster.StarMessage(messageID)
    End Sub

    Public Sub MoveReceivedFile(ByVal filename As String)
        HtmlHelper.MoveFile(filename)
    End Sub

    Public Sub OpenReceivedFile(ByVal filename As String)
        Try
            HtmlHelper.OpenFile(filename)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' If the file is already on disk it is opened at once. Otherwise, unless it is flagged as too
    ''' large to fetch, a callback is queued and a download is requested, so the file opens once it
    ''' arrives. An empty path ends the call.
    ''' </summary>
    Public Sub OpenOrDownloadFile(ByVal fileFullPath As String, key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String, fileMode As String)
        Try
            If String.IsNullOrEmpty(fileFullPath) Then Return
            ' The argument may be a file URI, so existence is checked on the converted local path.
            ' OpenReceivedFile still receives the original string.
            If File.Exists(ConvertFileUriToLocalPath(fileFullPath)) Then
                OpenReceivedFile(fileFullPath)
            Else
                ' The literal "larger file size" is the one mode that cannot be downloaded from
                ' here. The user sees a translated "File not found" box and no request is sent.
                If fileMode = "larger file size" Then
                    MessageBox.Show(ChangeLanguageForText("File not found"), PRODUCT_NAME)
                    Return
                End If
                ' The handler is queued under "OpenDownloadFile_" plus the hash, for example
                ' "OpenDownloadFile_ab12", before the request goes out. It opens whatever path
                ' arrives as the message Body.
                ToDoDelegateArgTask.Add(String.Format("OpenDownloadFile_{0}", fileHash), Sub(m) HtmlHelper.OpenFile(m.Body))
                DownloadFile(key, createdTime, fileHash, fileName, fromName, sessionID, messageID, fileID, parentKey)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a version-key request rather than downloading directly. The stored version key for the
    ''' converted drive file key goes with it, addressed to the JID built from the chat key.
    ''' </summary>
    Public Sub OpenOrDownloadDriveFile(key As String, filePath As String, messageID As String, rsID As String)
        Try
            Dim fKey As String = ConvertToDriveFileKey(filePath)
            Dim vKey As String = OMDB.GetDriveFileVersionKey(fKey)
            Dim remoteServerID As Long
            ' Long.TryParse leaves the value at 0 on failure, so "" or "x1" gives 0 and
            ' RequestDriveFileVersionKey then omits the rsid attribute.
            If Not String.IsNullOrEmpty(rsID) Then Long.TryParse(rsID, remoteServerID)
            RequestDriveFileVersionKey(fKey, CreateJID(key), filePath, vKey, messageID, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The source is "viewlog" when the helper belongs to the log view and empty otherwise, letting
    ''' Actions.DownloadDriveFile tell the two apart.
    ''' </summary>
    Public Sub DownloadDriveFile(key As String, filePath As String, messageID As String, rsID As String)
        Try
            Dim sourceFrom = String.Empty
            If _frmViewLog IsNot Nothing Then
                sourceFrom = "viewlog"
            End If
            Dim remoteServerID As Long
            If Not String.IsNullOrEmpty(rsID) Then Long.TryParse(rsID, remoteServerID)
            Actions.DownloadDriveFile(CreateJID(key), filePath, messageID, sourceFrom, remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a chat-type protocol message whose Id is the drive file key and whose attributes
    ''' carry the message type, the command code, the path, the local version key and the chat
    ''' message ID. It is sent from the current user's JKey through UserServices.
    ''' </summary>
    Public Sub RequestDriveFileVersionKey(fileKey As String, toJid As Jid, fPath As String, versionKey As String, messageID As String, Optional remoteServerID As Long = 0)
        Try
            Dim msg = New protocol.client.Message
            msg.Type = protocol.client.MessageType.chat
            msg.Id = fileKey
            msg.From = UserServices.GetCurrentUser().JKey
            msg.To = toJid
            msg.SetAttribute("mt", protocol.client.TypeOfMessage.Drive)
            msg.SetAttribute("cmd", protocol.client.XMLCommandCode.RequestDriveFileVersionKeyForDownload)
            msg.SetAttribute("fname", fPath)
            msg.SetAttribute("vkey", versionKey)
            msg.SetAttribute("mid", messageID)
            ' The remote server ID is added only when positive. A zero from a failed parse means
            ' no attribute at all.
            If remoteServerID > 0 Then msg.SetAttribute("rsid", remoteServerID)
            If _frmViewLog IsNot Nothing Then
                msg.SetAttribute("sourcefrom", "viewlog")
            End If
            UserServices.SendMessage(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reverses SetFilterFileTab by clearing both flags, then reapplies the chat state to the
    ''' window and returns focus to the send box.
    ''' </summary>
    Public Sub SelectChatFilterMenu(key As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            ext.IsFilterFileTab = False
            ext.IsChatTabIcon = False
            _chatMaster.AssignChatValues(ext)
            _chatMaster.SetSendFocus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenChatGalleryMenu(chatKey As String)
        Try
            _chatMaster.mnumediaclick()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the chat state as showing the file filter tab and hides the window's arrows. Gallery
    ''' views call this first.
    ''' </summary>
    Public Sub SetFilterFileTab(chatKey As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ext.IsFilterFileTab = True
            ext.IsChatTabIcon = True
            _chatMaster.HideArrows()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The filter is saved only when the string parses as an integer. The Select Case, however,
    ''' compares strings, so "02" is saved as 2 yet matches no case. It falls to Case Else and the
    ''' media view, as any non-numeric or unknown value does.
    ''' </summary>
    Public Sub SelectGalleryMenu(chatKey As String, selectedmenu As String)
        Try
            SetFilterFileTab(chatKey)
            Dim galleryTypeValue As Integer
            If Integer.TryParse(selectedmenu, galleryTypeValue) Then
                SaveGalleryFilter(CType(galleryTypeValue, GalleryType))
            End If
            Select Case selectedmenu
                Case CStr(CInt(GalleryType.All))
                    _chatMaster.mnuallclick()
                Case CStr(CInt(GalleryType.Files))
                    _chatMaster.mnufilesclick()
                Case CStr(CInt(GalleryType.Links))
                    _chatMaster.mnulinksclick()
                Case CStr(CInt(GalleryType.Videos))
                    _chatMaster.mnuVideoclick()
                Case CStr(CInt(GalleryType.Starred))
                    _chatMaster.mnuStarredclick()
                Case CStr(CInt(GalleryType.Polls))
                    _chatMaster.mnuPollclick()
                Case CStr(CInt(GalleryType.Others))
                    _chatMaster.mnuOthersclick()
                Case Else
                    _chatMaster.mnumediaclick()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The form is looked up in the group collection for "conference." keys and in the one-to-one
    ''' collection otherwise. When neither holds the key, nothing is unchecked or cleared.
    ''' </summary>
    Public Sub CloseGallery(chatKey As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            Dim chatFormDetail As ChatMaster
            If chatKey.Contains("conference.") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatFormDetail = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                    chatFormDetail = ICHAT_TABS.GetChatForm(chatKey)
                End If
            End If
            If chatFormDetail IsNot Nothing Then
                chatFormDetail.UnCheckGalleryMenu(ext, False)
                ICHAT_TABS.GalleryClearBody(chatFormDetail, ext)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads older history for a chat or gallery. sgallery selects the gallery path only when it
    ''' equals "true" ignoring case, with Nothing treated as empty.
    ''' </summary>
    Public Sub ShowMorelog(chatKey As String, monthCnt As String, firstMessageID As String, historyType As String, sgallery As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            Dim chatform As ChatMaster
            Dim showGallery As Boolean
            If sgallery Is Nothing Then sgallery = String.Empty
            If sgallery.ToLower.Equals("true") Then showGallery = True
            If chatKey.Contains("conference.") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
                If chatform IsNot Nothing AndAlso Not showGallery Then
                    chatform.LoadChatRoomHistoryLogs(ext)
                End If
                If showGallery Then
                    ' historyType must be numeric text, because the conversion to GalleryType
                    ' parses a number. The larger of it and the type stored on the chat state is
                    ' used, so "2" with a stored 5 loads type 5.
                    Dim type As GalleryType = CType(historyType, GalleryType)
                    If ext.GalleryChatHistoryType > type Then
                        type = ext.GalleryChatHistoryType
                    End If
                    chatform.GalleryLog(chatKey, type, CInt(monthCnt))
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetChatForm(chatKey)
                End If
                If chatform IsNot Nothing Then
                    If Not showGallery Then
                        ' Polls history is paged with the month count and first message ID passed
                        ' in. Every other type resumes from the HistoryFromDate and
                        ' HistoryFirstMessageID cursor on the chat state, ignoring those
                        ' arguments.
                        If CInt(historyType) = CInt(GalleryType.Polls) Then
                            chatform.AllLog(chatKey, CShort(monthCnt), firstMessageID)
                        Else
                            chatform.LoadSmoothChatLogs(ext, ext.HistoryFromDate, ext.HistoryFirstMessageID)
                        End If
                    Else
                        Dim type As GalleryType = CType(historyType, GalleryType)
                        If ext.GalleryChatHistoryType > type Then
                            type = ext.GalleryChatHistoryType
                        End If
                        chatform.GalleryLog(chatKey, type, CInt(monthCnt))
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwarded to the drive chooser. A helper built for another host raises an exception here,
    ''' which is logged.
    ''' </summary>
    Public Sub ChangeRoom(mode As String, key As String)
        Try
            _driveFilesChooser.ChangeRoom(mode, key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads newer messages. The starting point comes from HistoryNextMessageDate and
    ''' HistoryNextMessageID on the chat state, not from firstMessageID, and both group and
    ''' one-to-one forms use the same call.
    ''' </summary>
    Public Sub ShowNextLogs(chatKey As String, firstMessageID As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            Dim chatform As ChatMaster
            If chatKey.Contains("conference.") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
                If chatform IsNot Nothing Then
                    chatform.LoadSmoothForwardChatLogs(ext, ext.HistoryNextMessageDate, ext.HistoryNextMessageID)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetChatForm(chatKey)
                End If
                If chatform IsNot Nothing Then
                    chatform.LoadSmoothForwardChatLogs(ext, ext.HistoryNextMessageDate, ext.HistoryNextMessageID)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Search results are cleared as soon as chat state exists. Stored history IDs are reset only
    ''' once a form is found, just before the loader is hidden and history reloads from the chat
    ''' state's cursor.
    ''' </summary>
    Public Sub ShowEarlierLog(chatKey As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            If ext Is Nothing Then Return
            ext.ClearSearchMessage()
            Dim chatform As ChatMaster
            If chatKey.Contains("conference.") Then
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If
                If chatform IsNot Nothing Then
                    ext.ClearHistoryMessageIDs()
                    chatform.HideEarlierMessageLoader(ext)
                    chatform.LoadChatRoomHistoryLogs(ext)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                    chatform = ICHAT_TABS.GetChatForm(chatKey)
                End If
                If chatform IsNot Nothing Then
                    ext.ClearHistoryMessageIDs()
                    chatform.HideEarlierMessageLoader(ext)
                    chatform.LoadSmoothChatLogs(ext, ext.HistoryFromDate, ext.HistoryFirstMessageID)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' BeginInvoke needs a live window handle, so a missing, disposed or not-yet-created window
    ''' ends the call. Otherwise the forward is queued onto the window's thread and this method
    ''' returns without waiting.
    ''' </summary>
    Public Sub QuickForward(fileHash As String, messageID As String)
        Try
            If _chatMaster Is Nothing Then Return
            If _chatMaster.IsDisposed Then Return
            If Not _chatMaster.IsHandleCreated Then Return
            _chatMaster.BeginInvoke(New MethodInvoker(Sub()
                                                          _chatMaster.QuickForward(fileHash, messageID)
                                                      End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing if building the chooser HTML throws.
    ''' </summary>
    Public Function GetReactEmojiChooserHtml() As String
        Try
            Return BrowserHelper.GetReactEmojiChooserHtml()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Clears the pin through Actions.ClearPinMessageInChat. ClearPinMessage below instead sends a
    ''' pin message with empty values and its final flag True.
    ''' </summary>
    Public Sub ClearPinMessageInChat(chatKey As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            Actions.ClearPinMessageInChat(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ClearPinMessage(chatKey As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            Actions.SendPinMessage(_chatMaster, ext, String.Empty, String.Empty, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' These view-log methods go through the frmViewLog default instance and do nothing unless it
    ''' is visible. The day is today minus dayCnt, so dayCnt 3 on the 10th gives the 7th, passed as
    ''' both the start and the end of the range.
    ''' </summary>
    Public Sub ShowMoreViewDayLog(userID As Int16, dayCnt As Int16, firstMessageID As String, chatroomKey As String)
        Try
            If frmViewLog.Visible Then
                Dim currentDate As Date = Today.Date
                Dim forDay As Date = currentDate.AddDays(dayCnt * -1)
                frmViewLog.ShowLogforDays(forDay, forDay, userID, False, chatroomKey, , , dayCnt, firstMessageID)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' userID goes through CLng and monthCnt through CShort, so non-numeric text raises an
    ''' exception, which is logged.
    ''' </summary>
    Public Sub ShowMoreViewLog(userID As String, monthCnt As String, firstMessageID As String, chatroomkey As String)
        Try
            If frmViewLog.Visible Then
                frmViewLog.ShowLogforAllDaysWithoutSearchValue(CLng(userID), CShort(monthCnt), firstMessageID, chatroomkey)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The same paging as ShowMoreViewLog, but it calls ShowLogforAllDays, the method without the
    ''' "WithoutSearchValue" suffix, and converts userID with CInt.
    ''' </summary>
    Public Sub LoadMoreSearchLog(userID As String, monthCnt As String, firstMessageID As String, chatroomkey As String)
        Try
            If frmViewLog.Visible Then
                frmViewLog.ShowLogforAllDays(CInt(userID), chatroomkey, CShort(monthCnt), firstMessageID)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes only to the console, with a fixed prefix so these lines can be told apart from
    ''' WriteDebugLog output.
    ''' </summary>
    Public Sub WriteDebugViewLog(msg As String)
        Console.WriteLine("*****WriteDebugViewLog: " & msg)
    End Sub

    Private Function HasViewLogContent() As Boolean
        Try
            Return _frmViewLog.webViewLog.Document.Body.InnerHtml IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Passes no source, so RequestDownloadFile uses the empty default.
    ''' </summary>
    Public Sub DownloadFile(key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String)
        RequestDownloadFile(key, createdTime, fileHash, fileName, fromName, sessionID, messageID, fileID, parentKey)
    End Sub

    ''' <summary>
    ''' The hash is recorded with ViewLogDownloadFileHelper first, which lets RequestDownloadFile
    ''' report an offline sender in the log view. The source becomes "centralviewlog" only while the
    ''' form is visible with its central tab selected.
    ''' </summary>
    Public Sub ViewLogDownloadFile(key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String)
        Try
            Dim sourceFrom = "viewlog"
            ViewLogDownloadFileHelper.AddFile(fileHash)
            If frmViewLog.Visible AndAlso frmViewLog.IsCentralLogTabSelected Then
                sourceFrom = "centralviewlog"
            End If
            RequestDownloadFile(key, createdTime, fileHash, fileName, fromName, sessionID, messageID, fileID, parentKey, sourceFrom)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The path is converted to UNC form and wrapped in double quotes, so a path with spaces, such
    ''' as C:\My Files, reaches explorer.exe as a single argument.
    ''' </summary>
    Public Sub OpenPath(url As String)
        Try
            url = UNCHelper.GetUNCPath(url)
            Process.Start("explorer.exe", """" & url & """")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenUserProfile(profilePath As String)
        Try
            HtmlHelper.OpenUserProfile(profilePath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the sender and target JID from the chat key and sends a download request, unless
    ''' the sender cannot currently serve the file. For "conference." keys the sender is found by
    ''' display name and the room-occupant JID is the first target. Other keys carry a numeric user
    ''' ID.
    ''' </summary>
    Public Sub RequestDownloadFile(key As String, createdTime As String, fileHash As String, fileName As String, fromName As String, sessionID As String, messageID As String, fileID As String, parentKey As String, Optional sourceFrom As String = "")
        Try
            ExClient.Client.IsActive = True
            Dim toJid As Jid
            Dim groupChatID As String = String.Empty
            Dim ext = ICHAT_TABS.GetExtendsArg(Nothing, key)
            Dim remoteServerChat As Boolean
            Dim user As LUser
            If key.Contains("conference.") Then
                user = UserCollection.GetUserByName(fromName)
                groupChatID = key
                toJid = CreateJID(key, fromName)
                If ext IsNot Nothing Then
                    remoteServerChat = ext.IsRemoteServer
                End If
            Else
                user = UserCollection.GetUser(CInt(UserID(key)))
            End If
            ' A found user's JKey replaces the target in both branches, including the
            ' room-occupant JID. If a one-to-one user is not found, toJid stays Nothing and no
            ' request is sent.
            If user IsNot Nothing Then
                toJid = user.JKey
            End If
            If user IsNot Nothing Then
                ' With files kept on the server the sender's status does not matter. Otherwise a
                ' blocked or not-activated sender gets a status message in the page instead of a
                ' request.
                If Not SAVE_FILE_ON_SERVER Then
                    Select Case user.UserStatus
                        Case UserStatus.Block, UserStatus.NotActivate
                            ' The name fills "{0}" in front of the translated tail, so the text
                            ' reads as the user's name followed by the translated "is not online"
                            ' sentence.
                            Dim message As String = String.Format("{0} " & ChangeLanguageForText("is not online. Please try again later"), user.Name)
                            Dim chatFormDetail As ChatMaster
                            If Not String.IsNullOrEmpty(groupChatID) Then
                                If ICHAT_TABS.IsGroupChatFormExsits(groupChatID) Then
                                    chatFormDetail = ICHAT_TABS.GetGroupChatForm(groupChatID)
                                End If
                            Else
                                If ICHAT_TABS.IsChatFormExsits(key) Then
                                    chatFormDetail = ICHAT_TABS.GetChatForm(key)
                                End If
                            End If
                            ' The log view is updated only for hashes registered by
                            ' ViewLogDownloadFile. The chat page is updated only when its form
                            ' exists. Either way the method returns without sending.
                            If ViewLogDownloadFileHelper.CheckFileExists(fileHash) AndAlso Not frmViewLog.IsDisposed Then
                                frmViewLog.webViewLog.Document.InvokeScript("updatedownloadfilestatus", {fileHash, message})
                            End If
                            If chatFormDetail Is Nothing Then Return
                            chatFormDetail.webChat.Document.InvokeScript("updatedownloadfilestatus", {fileHash, message})
                            Return
                    End Select
                End If
            End If
            If toJid IsNot Nothing Then
                ' createdTime must be text that ToDateTime accepts. A parse failure raises an
                ' exception, which the Catch logs, and nothing is sent.
                SendDownloadFileRequest(ExClient.Client.MyJid, toJid, createdTime.ToDateTime, fileHash, fileName, groupChatID, sessionID, messageID, fileID, parentKey, remoteServerChat, sourceFrom)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RetryFile(key As String, createdTime As String, fileHash As String, fileName As String)
        Try
            ExClient.Client.IsActive = True
            Dim isGroupChat As Boolean
            If key.Contains("conference.") Then
                isGroupChat = True
            ElseIf key.Contains("@groupfile.") Then
                isGroupChat = True
            End If
            Dim localPath As String = ConvertFileUriToLocalPath(fileName)
            If Not File.Exists(localPath) Then
                MsgBox(ChangeLanguageForText("File doesn't exist."), MsgBoxStyle.Information, PRODUCT_NAME)
                Return
            End If
            Dim chatform As ChatMaster
            If isGroupChat Then
                If ICHAT_TABS.IsGroupChatFormExsits(key) Then
                    chatform = ICHAT_TABS.GetGroupChatForm(key)
                End If
            Else
                If ICHAT_TABS.IsChatFormExsits(key) Then
                    chatform = ICHAT_TABS.GetChatForm(key)
                End If
            End If
            If chatform Is Nothing Then Return

            ' The chat-room flag, the secure-chat state and the remote-server flag come from the
            ' chat state. They are passed positionally among the many literal arguments to
            ' FileTransfer.Init.
            Dim ext = ICHAT_TABS.GetExtendsArg(chatform, key)
            Dim isChatRoom As Boolean = ext.IsChatRoom

            Dim toJid = New Jid(key)
            Dim fileTransfer = New FileTransfer()
            fileTransfer.Init(toJid, localPath, "", False, "", isChatRoom, "", "", 1, fileHash,
                              False, "", False, "", "", "", "", True, chatform.IsSecureChat(ext), False,
                              False, False, False, False, False, #1/1/1900#, "", "", "", False, "", , ext.IsRemoteServer)
            ' The worker is built from the form, the chat state and the initialised transfer. The
            ' local variable is not read afterwards, so any effect comes from the constructor.
            Dim fileWorker = New FileWorker(chatform, ext, fileTransfer)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenInNewTab(url As String)
        OpenURL(url)
    End Sub

    ''' <summary>
    ''' The quoted placeholder, including its double quotes, is replaced by the URL-encoded display
    ''' name in quotes. A display name "A B" becomes %22A+B%22 in the URL.
    ''' </summary>
    Public Sub OpenVCInNewTab(url As String)
        OpenURL(url.Replace("""[[User Name]]""", HttpUtility.UrlEncode(String.Format("""{0}""", ExClient.Client.Displayname))))
    End Sub


    ''' <summary>
    ''' An unknown display name ends the call without any message.
    ''' </summary>
    Public Sub OpenChatWindow(name As String)
        Try
            Dim user = UserCollection.GetUserByName(name)
            If user Is Nothing Then Return
            Actions.OpenChatWindow(user)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenUserProperties(name As String)
        Try
            Dim user = UserCollection.GetUserByName(name)
            If user Is Nothing Then Return
            Actions.OpenUserProperties(user)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' GetNoteByMessageID must return a note. Deleted notes are not opened, and a missing note
    ''' raises an exception, which is logged.
    ''' </summary>
    Public Sub OpenNewNote(noteID As String)
        Try
            If OMDB.GetNoteByMessageID(noteID).IsDeleted = False Then
                Dim p As PluginInfo = frmMain.GetPluginInfo("OM.Notes.frmAddNote")
                frmMain.ShowDetailScreen(p, "", "", noteID)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the transfer registered under the hash and calls the method matching the action. A
    ''' missing entry ends the call, and errors from the transfer are logged.
    ''' </summary>
    Private Sub RaiseFileAction(ByVal hash As String, ByVal fAction As FileAction)

        Try
            Dim fileF = CType(Util.FileForms.Item(hash), FileTransfer)
            If fileF Is Nothing Then Return
            Select Case fAction
                Case FileAction.AcceptFile : fileF.Acceptfile()
                Case FileAction.CancelReceivingFile : fileF.CancelReceivingFile()
                Case FileAction.CancelSendingFile : fileF.CancelSendingFile()
                Case FileAction.OpenReceivedFile : fileF.OpenReceivedFile()
                Case FileAction.MoveReceivedFile : fileF.MoveReceivedFile()
                Case FileAction.ShowInFolder : fileF.ShowInFolder()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the chat the host window is currently sending to (the bare form of _sendKey) and
    ''' restarts its previous-message timer. OnWebTabScroll does the same for an explicit key.
    ''' </summary>
    Public Sub OnScroll()
        Try
            If _chatMaster Is Nothing Then Return
            If _chatMaster.IsDisposed Then Return
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, _chatMaster._sendKey.Bare)
            _chatMaster.StartPreviousMessageTimer(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnWebTabScroll(key As String)
        Try
            If _chatMaster Is Nothing Then Return
            If _chatMaster.IsDisposed Then Return
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            _chatMaster.StartPreviousMessageTimer(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only reports the event to the host window. No state is changed here.
    ''' </summary>
    Public Sub OnWebTabScrollToBottom(key As String)
        Try
            If _chatMaster Is Nothing Then Return
            If _chatMaster.IsDisposed Then Return
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            _chatMaster.OnWebTabScrollToBottom(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both scroll methods do nothing when no chat state exists for the key. This one asks the
    ''' window to set the scroll top, while SetScrollToPosition reapplies the ScrollTop value stored
    ''' on the chat state.
    ''' </summary>
    Public Sub OnSetScrollTop(key As String)
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If ext Is Nothing Then Return
            _chatMaster.SetScrollTopToXrg(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetScrollToPosition(key As String)
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If ext Is Nothing Then Return
            BrowserHelper.SetTabScrollTop(_chatMaster, ext.Key, ext.ScrollTop)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reply-arrow and scroll-to-bottom arrow checks run in that order for the same chat state.
    ''' </summary>
    Public Sub OnReplyMessageArrow(key As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If ext Is Nothing Then Return
            _chatMaster.CheckReplyMessageArrow(ext)
            _chatMaster.CheckScrollBottomMessageArrow(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty key means the host window's current chat. The read report is sent first and the
    ''' local display updated second. Exceptions are swallowed without logging.
    ''' </summary>
    Public Sub SendAcknowledgement(ByVal key As String, ByVal messageID As String, ByVal tableName As String)
        Try
            If String.IsNullOrEmpty(key) Then
                key = _chatMaster._sendKey.Bare
            End If
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            MessageAcknowledgement.SendAcknowledgedReport(ext.Key, messageID, tableName, False, ext.IsChatRoom, ext.RemoteServerID)
            MessageAcknowledgement.UpdateAcknowledgement(_chatMaster, ext, messageID, tableName)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Skipped while the blinking arrow is visible, so the position is left alone while that
    ''' indicator shows.
    ''' </summary>
    Public Sub SetScrollPosition(ByVal key As String)
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If ext Is Nothing Then Return
            If Not _chatMaster.picArrowBlink.Visible Then
                _chatMaster.SetScrollPosition(ext)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenPluginMessage(ByVal key As String, ByVal matchedmsg As String)
        Try
            PluginReplaceMessage.OpenPluginMessage(key, matchedmsg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the plugin to open the item with its parent key, then closes the chat tab keyed by the
    ''' plugin key, with no next tab given.
    ''' </summary>
    Public Sub EditPlugin(ByVal pluginName As String, ByVal pluginKey As String, ByVal parentKey As String)
        Try
            Dim m = New protocol.client.Message

            m.Id = pluginKey
            m.SetAttribute("opentask", 1)
            m.SetAttribute("openparentkey", parentKey)
            PluginServices.SendMessageToPlugin(pluginName, m)
            CloseWebChat(pluginKey, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The list form is chosen by plugin name, and any unlisted name keeps the task list. It is
    ''' opened before the plugin receives the selectmenu message. "Drive" opens
    ''' "OM.Drive.DriveFilesList", while "Notes" would open the task list yet still message the
    ''' "Notes" plugin.
    ''' </summary>
    Public Sub AddTask(ByVal pluginName As String, ByVal roomKey As String, Optional type As String = "")
        Try
            Dim taskIDForm As String
            taskIDForm = "OM.Task.TaskList"
            Select Case pluginName
                Case "Meeting"
                    taskIDForm = "OM.Reminders.frmReminder"
                Case "Drive"
                    taskIDForm = "OM.Drive.DriveFilesList"
                Case "Mail"
                    taskIDForm = "OM.Mail.frmMail"
            End Select

            frmMain.OpenListForm(taskIDForm)
            Dim m = New protocol.client.Message
            m.Id = roomKey
            m.SetAttribute("selectmenu", 1)
            m.SetAttribute("tasktype", type)
            PluginServices.SendMessageToPlugin(pluginName, m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub OpenEvent(ByVal pluginName As String, ByVal eventID As String, ByVal source As String, remoteServerID As String)
        Try
            Dim m = New protocol.client.Message
            m.SetAttribute("opentask", 1)
            m.SetAttribute("eid", eventID)
            m.SetAttribute("source", source)
            m.SetAttribute("display", 1)
            ' Val reads leading digits and yields 0 for empty or non-numeric text, so "12abc" adds
            ' rsid "12abc" and "" adds nothing. The attribute keeps the original string.
            If Val(remoteServerID) > 0 Then m.SetAttribute("rsid", remoteServerID)
            PluginServices.SendMessageToPlugin(pluginName, m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The same rule for rsid as OpenEvent, with the group-chat request flag and task ID instead of
    ''' the event fields.
    ''' </summary>
    Public Sub OpenTaskGroupChat(ByVal taskID As String, ByVal source As String, ByVal pluginName As String, remoteServerID As String)
        Try
            Dim m = New protocol.client.Message
            m.SetAttribute("opengroupchat", 1)
            m.SetAttribute("taskid", taskID)
            m.SetAttribute("source", source)
            If Val(remoteServerID) > 0 Then m.SetAttribute("rsid", remoteServerID)
            PluginServices.SendMessageToPlugin(pluginName, m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Without chat state nothing happens. Pending window messages are pumped before acting. The
    ''' host window handles the request, or else the one-to-one form registered under the key, which
    ''' must exist.
    ''' </summary>
    Public Sub AcceptVideoVoiceRequest(ByVal key As String, ByVal name As String, ByVal channel As String, ByVal type As String)
        Try
            Dim objExtendsArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If objExtendsArgs Is Nothing Then
                Return
            End If
            Application.DoEvents()
            If _chatMaster IsNot Nothing Then
                _chatMaster.AcceptVideoVoiceRequest(objExtendsArgs, type, channel, name)
            Else
                Dim chatform As ChatMaster = ICHAT_TABS.GetChatForm(key)
                If chatform Is Nothing Then
                    Return
                End If
                chatform.AcceptVideoVoiceRequest(objExtendsArgs, type, channel, name)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The form is chosen as in AcceptVideoVoiceRequest. After cancelling, the window's
    ''' notification for that chat is also turned off.
    ''' </summary>
    Public Sub CancelVideoVoiceRequest(ByVal key As String, ByVal name As String, ByVal type As String)
        Try
            Dim objExtendsArgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            If objExtendsArgs Is Nothing Then
                Return
            End If
            Dim chatform As ChatMaster
            If _chatMaster IsNot Nothing Then
                chatform = _chatMaster
            Else
                chatform = ICHAT_TABS.GetChatForm(key)
            End If
            If chatform Is Nothing Then
                Return
            End If

            chatform.CancelVideoVoiceRequest(objExtendsArgs, type, name)
            chatform.TurnOffChatWindowNotification(objExtendsArgs)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The otr flag arrives as bit text and becomes a Boolean. Both host fields are passed so
    ''' Actions can use whichever one is set.
    ''' </summary>
    Public Sub SendReactMessage(key As String, messageID As String, msg As String, dt As String, otr As String)
        Try
            Actions.SendEmojiReactMessage(_chatMaster, _frmViewLog, key, messageID, msg, dt, CBitToBoolean(otr))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unparseable coordinates become 0. The log view shows the chooser when this helper belongs to
    ''' it, and otherwise the chat window does.
    ''' </summary>
    Public Sub OpenMoreReactEmoji(key As String, messageID As String, dt As String, pX As String, pY As String, isMyMessage As String)
        Try
            Dim isViewLogForm = (_frmViewLog IsNot Nothing)
            Dim px1, py1 As Integer
            Dim isMyMsg As Boolean = CBitToBoolean(isMyMessage)
            Int32.TryParse(pX, px1)
            Int32.TryParse(pY, py1)

            If isViewLogForm Then
                _frmViewLog.ShowSmiley(True, messageID, dt, px1, py1, isMyMsg)
            Else
                _chatMaster.ShowSmiley(True, messageID, dt, px1, py1, isMyMsg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only group forms are searched, so a one-to-one key does nothing. fromDate must parse with
    ''' ToDateTime.
    ''' </summary>
    Public Sub LoadChatRoomPrevMsg(chatroomKey As String, fromDate As String, lastMessageID As String)
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, chatroomKey)
            Dim groupChatFrm As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(chatroomKey) Then
                groupChatFrm = ICHAT_TABS.GetGroupChatForm(chatroomKey)
            End If
            If groupChatFrm IsNot Nothing Then
                groupChatFrm.LoadChatRoomLogs(ext, fromDate.ToDateTime, lastMessageID)
            End If
        Catch ex As Exception
            LogData("LoadChatRoomPrevMsg", ex)
        End Try
    End Sub

    Public Sub OpenMessage(messageID As String)
        Try
            _frmViewLog.OpenMessage(messageID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Like LoadChatRoomPrevMsg but loads from the server. Chat state is fetched with the key-only
    ''' overload, and GalleryType.None is passed.
    ''' </summary>
    Public Sub LoadServerChatRoomPrevMsg(chatroomKey As String, fromDate As String, lastMessageID As String)
        Try
            Dim groupChatFrm As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(chatroomKey) Then
                groupChatFrm = ICHAT_TABS.GetGroupChatForm(chatroomKey)
            End If
            If groupChatFrm IsNot Nothing Then
                Dim ext = ICHAT_TABS.GetExtendsArg(chatroomKey)
                groupChatFrm.LoadChatRoomLogsFromServer(ext, fromDate.ToDateTime, lastMessageID, GalleryType.None)
            End If
        Catch ex As Exception
            LogData("LoadServerChatRoomPrevMsg", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sends a message to the user
    ''' </summary>
    ''' <param name="key">Key of the user</param>
    ''' <param name="message">Message to be sent</param>
    Public Sub SendMessage(ByVal key As String, ByVal message As String)
        ' The text passes through ReplaceAmpLT, then ReplaceAmpGT, and, when
        ' CONVERT_TO_NETWORK_PATH is set, ConvertUNCPath. It is then sent through ExClient
        ' directly with a fresh unique ID and the namespace cleared on the message and its first
        ' child.
        Try
            ExClient.Client.IsActive = True
            message = StringHelper.ReplaceAmpLT(message)
            message = StringHelper.ReplaceAmpGT(message)
            If CONVERT_TO_NETWORK_PATH Then
                message = Pathing.ConvertUNCPath(message)
            End If
            Dim msg = New protocol.client.Message()
            msg.Type = protocol.client.MessageType.chat
            msg.Id = Func.GetUniqueAlphaNumericID()
            msg.Body = message
            msg.To = New Jid(key)
            msg.Namespace = String.Empty
            If msg.FirstChild IsNot Nothing Then
                msg.FirstChild.Namespace = String.Empty
            End If
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get recent emoji stored in external file
    ''' </summary>
    ''' <returns>Stored recent emoji content</returns>
    Public Function getStorge() As String
        ' A missing file yields an empty string. A read failure is logged and yields Nothing.
        Try
            If File.Exists(RECENTEMOJIPATH) Then
                Using sr As New StreamReader(RECENTEMOJIPATH)
                    Dim storageobj As String = sr.ReadToEnd
                    Return storageobj
                End Using
            Else
                Return ""
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Write recent emoji to external file
    ''' </summary>
    ''' <param name="str">Content to be written</param>
    Public Sub setStorge(ByVal str As String)
        ' Replaces the whole file. Nothing is caught here, so a write failure reaches the caller.
        File.WriteAllText(RECENTEMOJIPATH, str)
    End Sub

    ''' <summary>
    ''' Treatments to be done before opening chat tab
    ''' </summary>
    Public Sub BeforeActiveChatTab()
        Try
            ' Scrolls the host window's active tab to the bottom using the window's own current
            ' chat state.
            BrowserHelper.SetActiveTabScrollBottom(_chatMaster, _chatMaster.GetExtendsArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switch active chat tab
    ''' </summary>
    ''' <param name="chatKey"></param>
    Public Sub ActiveChatTab(ByVal chatKey As String)
        Try
            _chatMaster.ActiveChatTab(chatKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' These tab and drag handlers forward straight to the host window without a Try, so any
    ''' exception propagates back to the caller.
    ''' </summary>
    Public Sub MouseLeaveChatTab(ByVal chatKey As String)
        _chatMaster.MouseLeaveChatTab(chatKey)
    End Sub

    Public Sub DragEnterNavTab()
        _chatMaster.DragEnterNavTab()
    End Sub

    ''' <summary>A drag over the tab strip's chat tabs, as over the strip itself.</summary>
    Public Sub DragEnterNavChatTab()
        _chatMaster.DragEnterNavTab()
    End Sub

    Public Sub DragLeaveNavTab()
        _chatMaster.DragLeaveNavTab()
    End Sub

    Public Sub DragLeaveNavChatTab()
        _chatMaster.DragLeaveNavChatTab()
    End Sub

    ''' <summary>
    ''' Handled exactly like DropChatTab.
    ''' </summary>
    Public Sub DropGroup(ByVal chatKey As String)
        _chatMaster.DropChatTab(chatKey)
    End Sub

    Public Sub DropGroupChatUser(ByVal chatKey As String, ByVal data As String)
        _chatMaster.DropGroupChatUser(chatKey, data)
    End Sub

    Public Sub DragLeaveChatTab(ByVal chatKey As String)
        _chatMaster.DragLeaveChatTab(chatKey)
    End Sub

    Public Sub DropChatTab(ByVal chatKey As String)
        _chatMaster.DropChatTab(chatKey)
    End Sub

    Public Sub MouseEnterChatTab(ByVal chatKey As String)
        _chatMaster.MouseEnterChatTab(chatKey)
    End Sub

    Public Sub RemoveUserChat(ByVal chatKey As String, ByVal name As String)
        _chatMaster.RemoveUserChat(chatKey, name)
    End Sub

    ''' <summary>
    ''' The False flag and nextKey go to the window's CloseWebChat. Failures are swallowed without
    ''' logging.
    ''' </summary>
    Public Sub CloseWebChat(ByVal chatKey As String, ByVal nextKey As String, Optional ByVal pluginName As String = "")
        Try
            _chatMaster.CloseWebChat(chatKey, False, nextKey, pluginName)

        Catch
        End Try
    End Sub

    Public Sub OpenChatHistoryMenu(ByVal chatKey As String)
        Try
            _chatMaster.ShowHistoryMenu(ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowAddUserMenu(ByVal chatKey As String)
        Try
            _chatMaster.ShowAddUserMenu(ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flips the chat's current snooze state. The notification toggle below flips IsNotification
    ''' the same way.
    ''' </summary>
    Public Sub ToggleGroupChatSnooze(ByVal chatKey As String)
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ICHAT_TABS.ChangeGroupChatSnooze(_chatMaster, ext, Not ext.IsSnooze)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ToggleGroupChatNotification(ByVal chatKey As String)
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ICHAT_TABS.ChangeGroupChatNotification(_chatMaster, ext, Not ext.IsNotification)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ExitGroupChat(ByVal chatKey As String)
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ICHAT_TABS.GroupChatExit(_chatMaster, ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    'scroll to my last seen message
    Public Sub FocusAckMessage(chatKey As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            _chatMaster.FocusToAcknowledgementMessage(ext)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns no header when the message lies exactly currentDay days before today, and the header
    ''' box otherwise. With currentDay "1", yesterday's date gives "" while "0" gives a header.
    ''' Unparseable currentDay counts as 0.
    ''' </summary>
    Public Function GetDateHeader(dt As String, currentDay As String) As String
        Try
            If String.IsNullOrEmpty(dt) Then Return String.Empty

            Dim d = dt.ConvertDateString()
            Dim day As Int16
            Int16.TryParse(currentDay, day)
            If DateAndTime.DateDiff(DateInterval.Day, d.Date, Now.Date) = day Then Return String.Empty
            Return ICHAT_DESIGN.GetDateHeaderBox(d)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the flag as bit text, or "0" when the key has no chat state. An exception yields
    ''' Nothing.
    ''' </summary>
    Public Function CheckNewMessageExists(chatKey As String) As String
        Try
            Dim ext = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            If ext IsNot Nothing Then
                Return CBit(ext.NewMessageExists)
            End If
            Return 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Scroll to the given message
    ''' </summary>
    ''' <param name="messageID">Message ID of the message to be scrolled. Using data-messageid attribute of the html tag.</param>
    Public Sub FocusToMessage(messageID As String, chatKey As String, times As Int16, replyID As String, dt As String)
        Try
            If _chatMaster Is Nothing Then Return
            ' "c_1" is ignored here and in ShowReplyArrow. An empty dt is sent as 1 Jan 1900, the
            ' same no-date value used elsewhere in this class.
            If messageID = "c_1" Then Return
            Dim replyDate As Date = #1/1/1900#
            If Not String.IsNullOrEmpty(dt) Then replyDate = dt.ToDateTime
            _chatMaster.FocusToMessage(messageID, chatKey, times, replyID, replyDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowReplyArrow(messageID As String, chatKey As String, ByVal messageDate As String)
        Try
            If _chatMaster Is Nothing Then Return
            If messageID = "c_1" Then Return
            _chatMaster.ShowReplyArrow(messageID, chatKey, messageDate)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Notify acknowledged date of the message
    ''' </summary>
    ''' <param name="messageID">Message ID of the message</param>
    ''' <param name="cKey">Chat Key</param>
    ''' <param name="msgTime">Acknowledged date-time</param>
    Public Sub GetLastseenUsers(ByVal messageID As String, ByVal cKey As String, ByVal msgTime As String)
        Try
            Dim viewlog As Boolean = (_frmViewLog IsNot Nothing)
            ' The time is parsed here once. One-to-one chats show the seen date locally, while
            ' group chats send it in UTC form in the request below.
            Dim mTime = msgTime.ConvertDateString()
            If Not cKey.Contains("conference.") Then
                'for chat
                ShowMessageSeenDate(messageID, cKey, mTime, viewlog)
            Else
                'for group chat
                'Send to the server, the server will return acknowledged persons
                Dim m = New protocol.client.Message
                With m
                    .Type = protocol.client.MessageType.chat
                    .To = CreateJID(cKey)
                    .Id = messageID
                    .SetAttribute("cmd", protocol.client.XMLCommandCode.ListOfUsersReadMessage)
                    .SetAttribute("mt", protocol.client.TypeOfMessage.Chat)
                    .SetAttribute("dt", StringHelper.UTCFormatDate(mTime))
                    If viewlog Then .SetAttribute("viewlog", "1")
                End With
                ExClient.Client.Send(m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenReplyPrivateChatWindow(messageID As String, ByVal cKey As String, times As Int16, chatKey As String, replyDate As String)
        Try
            Dim frmChatForm As ChatMaster
            Dim msgTime = replyDate.ToDateTime

            'Find the room
            Dim currentRoom = OMDB.GetChatRoom(chatKey)
            ' Every "c_" is removed for the room lookups. The prefix is added back for the page
            ' script, so "c_42" is looked up as "42" and scrolled to as "c_42".
            messageID = messageID.Replace("c_", "")
            If currentRoom IsNot Nothing Then
                'For room, open the room conversation
                ChatRoom.CreateChatRoomForm(ExClient.Client, currentRoom.ChatRoomID, msgTime, CStr(messageID))
                frmChatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            Else
                'Otherwise open the group chat tab for the key
                Dim userJid = New Jid(chatKey)
                Dim isPluginGroupChat = PluginServices.IsPluginGroupChat(chatKey)
                ' Opens the group chat positioned at the reply's time and message, then disables
                ' sending on the tab it returns.
                frmChatForm = ICHAT_TABS.OpenGroupChat(userJid, Nothing, True, , True, False, , isPluginGroupChat, , , , msgTime, messageID)
                ICHAT_TABS.GroupChatDisableSend(frmChatForm, ICHAT_TABS.GetExtendsArg(frmChatForm, userJid.Bare))
            End If
            If frmChatForm IsNot Nothing Then
                frmChatForm.webChat.Document.InvokeScript("scrolltoelement", {String.Format("c_{0}", messageID), chatKey, 6})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Custom Background Page & Choose Theme"

    ''' <summary>
    ''' The custom background page takes precedence, and the theme chooser is used otherwise.
    ''' CloseTheme and RemoveThemeImage follow the same rule.
    ''' </summary>
    Public Sub SelectImage()
        Try
            If _customBackground IsNot Nothing Then
                _customBackground.SelectImage()
            Else
                _chooseTheme.SelectImage()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CloseTheme()
        Try
            If _customBackground IsNot Nothing Then
                _customBackground.CloseForm()
            Else
                _chooseTheme.CloseForm()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveThemeImage()
        Try
            If _customBackground IsNot Nothing Then
                _customBackground.RemoveThemeImage()
            Else
                _chooseTheme.RemoveThemeImage()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each bubble setter updates the global, persists it under its settings name, marks the
    ''' background page modified and raises the change event with the old and new class. This
    ''' requires a helper built for the custom background page.
    ''' </summary>
    Public Sub ChangeBubbleStyle(oldClass As String, newClass As String)
        Try
            CHAT_BUBBLE_STYLE = newClass
            OMDB.SaveSettingstoDB("ChatBubbleStyle", newClass)
            _customBackground.SetModified()
            Template.RaiseEvent_OnChatBubbleChange(oldClass, newClass)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeBubbleColor(oldClass As String, newClass As String)
        Try
            ' The class prefix decides the side. "bcolor-s2" is stored as the send colour, while
            ' any other class, such as "bcolor-r2", is stored as the receive colour.
            If newClass.StartsWith("bcolor-s") Then
                CHAT_BUBBLE_SEND_COLOR = newClass
                OMDB.SaveSettingstoDB("ChatBubbleSendColor", newClass)
            Else
                CHAT_BUBBLE_RECEIVE_COLOR = newClass
                OMDB.SaveSettingstoDB("ChatBubbleReceiveColor", newClass)
            End If
            _customBackground.SetModified()
            Template.RaiseEvent_OnChatBubbleChange(oldClass, newClass)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeBubbleShadow(oldClass As String, newClass As String)
        Try
            CHAT_BUBBLE_SHADOW = newClass
            OMDB.SaveSettingstoDB("ChatBubbleShadow", newClass)
            _customBackground.SetModified()
            Template.RaiseEvent_OnChatBubbleChange(oldClass, newClass)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is stored here. The page is only marked modified and the change event raised.
    ''' </summary>
    Public Sub ChangeBGColor(oldClass As String, newClass As String)
        Try
            _customBackground.SetModified()
            Template.RaiseEvent_OnChatBubbleChange(oldClass, newClass)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeFontSize(fontsize As String)
        Try
            CHAT_BUBBLE_FONTSIZE = fontsize
            OMDB.SaveSettingstoDB("ChatBubbleFontSize", fontsize)
            RaiseFontEvent()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeFont(fontfamily As String)
        Try
            CHAT_BUBBLE_FONTFAMILY = fontfamily
            OMDB.SaveSettingstoDB("ChatBubbleFontFamily", fontfamily)
            RaiseFontEvent()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both font globals are cleared and the empty values persisted. The page's font family is then
    ''' refreshed before the shared font event runs.
    ''' </summary>
    Public Sub ChangeDefaultFont()
        Try
            SetDefaultBubbleFont()
            OMDB.SaveSettingstoDB("ChatBubbleFontFamily", CHAT_BUBBLE_FONTFAMILY)
            OMDB.SaveSettingstoDB("ChatBubbleFontSize", CHAT_BUBBLE_FONTSIZE)
            _customBackground.ChangeChatfontFamily()
            RaiseFontEvent()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The font stylesheet is appended before the page is marked modified. The change event carries
    ''' empty class names because no bubble class changed.
    ''' </summary>
    Private Sub RaiseFontEvent()
        Try
            _customBackground.AppendFontStyleSheet()
            _customBackground.SetModified()
            Template.RaiseEvent_OnChatBubbleChange(String.Empty, String.Empty)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Drive Files"

    Public Sub LoadMoreDriveFiles()
        Try
            _driveFilesChooser.GetDriveFilesFromServer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CloseDriveFiles()
        Try
            _driveFilesChooser.CloseDriveFiles()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The file is assigned first and the warning comes afterwards, so a file with shareable "0"
    ''' stays assigned. The shareable value is not passed to the chooser.
    ''' </summary>
    Public Sub AssignFile(fName As String, fPath As String, fDate As String, shareable As String, createdName As String)
        Try
            _driveFilesChooser.AssignFile(fName, fPath, fDate, createdName)

            If Not String.IsNullOrEmpty(shareable) AndAlso shareable = "0" Then
                MsgBox(String.Format("{0} {1}", fName, ChangeLanguageForText(" is not shareable")), MsgBoxStyle.OkOnly, "Drive - " + OM.Common.Modcommon.PRODUCT_NAME)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenSubFolder(subFolder As String)
        Try
            _driveFilesChooser.OpenSubFolder(subFolder)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SearchFile(searchVal As String)
        Try
            _driveFilesChooser.SearchFile(searchVal)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Leave"

    ''' <summary>
    ''' The status ID travels as the body of a message to the "Meeting" plugin, identified by the
    ''' event ID.
    ''' </summary>
    Public Sub UpdateLeaveStatus(eventID As String, statusID As String)
        Try
            Dim m = New protocol.client.Message
            m.Id = eventID
            m.SetAttribute("updateleavestatus", 1)
            m.Body = statusID
            PluginServices.SendMessageToPlugin("Meeting", m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unparseable or zero rsID leaves out the rsid attribute. The comments go in the body and the
    ''' status in its own attribute.
    ''' </summary>
    Public Sub UpdateLeaveStatusAndComments(eventID As String, statusID As String, comments As String, rsID As String)
        Try
            Dim remoteServerID As Long
            Long.TryParse(rsID, remoteServerID)
            Dim m = New protocol.client.Message
            m.Id = eventID
            m.SetAttribute("updatestatuscomments", 1)
            m.SetAttribute("statusid", statusID)
            If remoteServerID > 0 Then
                m.SetAttribute("rsid", remoteServerID)
            End If
            m.Body = comments
            PluginServices.SendMessageToPlugin("Meeting", m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors UpdateLeaveStatusAndComments but targets the "Task" plugin and adds the source
    ''' attribute.
    ''' </summary>
    Public Sub UpdateTaskStatusAndComments(eventID As String, source As String, status As String, comments As String, rsID As String)
        Try
            Dim remoteServerID As Long
            Long.TryParse(rsID, remoteServerID)
            Dim m = New protocol.client.Message
            m.Id = eventID
            m.SetAttribute("updatestatuscomments", 1)
            m.SetAttribute("status", status)
            m.SetAttribute("source", source)
            If remoteServerID > 0 Then
                m.SetAttribute("rsid", remoteServerID)
            End If
            m.Body = comments
            PluginServices.SendMessageToPlugin("Task", m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup view is used only when isPopupView is exactly "1". Nothing and other text mean no
    ''' popup.
    ''' </summary>
    Public Sub OpenLeave(ByVal eventID As String, rsID As String, Optional isPopupView As String = "")
        Try
            Dim remoteServerID As Long
            Long.TryParse(rsID, remoteServerID)
            If isPopupView Is Nothing Then isPopupView = String.Empty
            Actions.OpenLeave(eventID, , isPopupView.Equals("1"), remoteServerID)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub CloseQuickLeave(key As String)
        Try
            _chatMaster.HideReplyMessage(True)
            _chatMaster.SetSendFocus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends nothing typed by the user, only the "popup" mode, through the host window.
    ''' </summary>
    Public Sub QuickLeavePopup(key As String)
        Try
            _chatMaster.Send(, "popup")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowToolTipLeave(key As String)
        Try
            Actions.RequestUserLeave(CreateJID(key), True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The bit text turns the chat browser's shortcuts on ("1") or off ("0").
    ''' </summary>
    Public Sub CommentsFocusOut(val As String)
        Try
            _chatMaster.webChat.WebBrowserShortcutsEnabled = CBitToBoolean(val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "DeviceHistory"

    ''' <summary>
    ''' An unparseable ID becomes 0 and is still passed to ClearPassword.
    ''' </summary>
    Public Sub ClearPassword(deviceinfoid As String)
        Try
            Dim id As Long
            Int64.TryParse(deviceinfoid, id)
            _deviceHistory.ClearPassword(id)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "View Poll & Create Poll"


    Public Sub SendVoteMessage(key As String, messageID As String, msg As String, dt As String)
        Try
            Actions.UpdateAndSendVoteMessage(_chatMaster, _frmViewLog, key, messageID, msg, dt)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The poll window is keyed "PV_" plus the message ID, so "m7" gives "PV_m7". An empty dt is
    ''' sent as 1 Jan 1900.
    ''' </summary>
    Public Sub ViewVotes(key As String, messageID As String, dt As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, key)
            Dim pollChildKey As String = String.Format("PV_{0}", messageID)
            Dim lastmessageTime As Date = #1/1/1900#
            If Not String.IsNullOrEmpty(dt) Then lastmessageTime = dt.ToDateTime
            Dim fromViewLog As Boolean = (_frmViewLog IsNot Nothing)
            Actions.OpenPollForm(ext, pollChildKey, True, messageID, lastmessageTime, fromViewLog)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ClosePoll()
        Try
            _createPoll.CloseForm(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty result means valid. Only the first failing check is reported, so an empty question
    ''' hides a missing options count, and Val("") or "1" both fail the two-option test.
    ''' </summary>
    Public Function ValidateCreatePoll(question As String, optionCount As String) As String
        Try
            Dim ret As Boolean = True
            Dim errMsg As String = String.Empty
            If String.IsNullOrEmpty(question) Then
                errMsg = ChangeLanguageForText("Please fill question!")
                ret = False
            End If
            If ret AndAlso Val(optionCount) < 2 Then
                errMsg = ChangeLanguageForText("Please fill at least two options!")
                ret = False
            End If
            Return errMsg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' An existing one-to-one form is checked first. Otherwise a "conference." key opens a room or
    ''' a group chat depending on the poll's room flag, and any other key opens a chat with the user
    ''' whose numeric ID it holds. The poll window closes even when no form was found.
    ''' </summary>
    Public Sub CreatePoll(poll As String)
        Try
            Dim key As String = _createPoll.ProjectKey
            Dim chatform As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(key) Then
                chatform = ICHAT_TABS.GetChatForm(key)
            ElseIf key.Contains("conference.") Then
                If _createPoll.IsChatRoom Then
                    Dim id As Long = OMDB.GetChatRoomIdBykey(key)
                    chatform = ChatRoom.CreateChatRoomForm(ExClient.Client, id)
                Else
                    chatform = frmMain.CreatGroupChat(CreateJID(key, ExClient.Client.Displayname), True, False, , False)
                End If
            Else
                Dim user As LUser = UserCollection.GetUser(CInt(UserID(key)))
                chatform = ICHAT_TABS.OpenChatWindow(user)
            End If
            If chatform IsNot Nothing Then
                SetActiveChatWindow(key)
                ' Sends the poll text through the chosen form in mode "4", after making that chat
                ' the active window.
                chatform.Send(poll, "4")
            End If
            ClosePoll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Multiselect Messages"

    Public Sub CopySelectedMessages(messageIDs As String)
        Try
            ' IDs arrive comma-separated, so "a,b" gives two. Nothing is copied or announced when
            ' formatting yields empty text.
            Dim messages() As String = Split(messageIDs, ",")
            Dim strCopy As String = ICHAT_DESIGN.FormatCopySelectedMessages(_chatMaster, messages)
            If Not String.IsNullOrEmpty(strCopy) Then
                Clipboard.Clear()
                Clipboard.SetText(strCopy, TextDataFormat.UnicodeText)
                _chatMaster.webChat.Document.InvokeScript("showjustnotify", {ChangeLanguageForText("Messages Copied")})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ForwardSelectedMessages(messageIDs As String)
        Try
            Dim messages() As String = Split(messageIDs, ",")
            ' A single ID forwards directly. Two or more go to a modal dialog, disposed once it
            ' closes. An empty string splits into one empty ID and takes the direct path.
            If messages.Count = 1 Then
                Dim msgArg As SelectMessageArg = _chatMaster.GetSelectMessageDetailsByMessageID(messageIDs)
                _chatMaster.DoForwardMessaege(msgArg)
            Else
                Dim frm = New ForwardMessage()
                frm.Init(_chatMaster, messages)
                frm.ShowDialog()
                frm.Dispose()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CloseMultiSelectMessages(chatKey As String)
        Try
            Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(_chatMaster, chatKey)
            ' Only the chat state's flag is turned off. The page is not told here.
            ext.IsEnabledSelecteMessages = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Other Method"

    ''' <summary>
    ''' HTML-encodes the text through Func.HttpHtmlEncode before returning it.
    ''' </summary>
    Public Function ReplaceHtmlTags(content As String) As String
        Return Func.HttpHtmlEncode(content)
    End Function

    Public Sub WriteDebugLog(msg As String)
        Console.WriteLine("*****WriteDebugLog: " & msg)
    End Sub

    ''' <summary>
    ''' Logs the text and returns True converted to the String "True".
    ''' </summary>
    Public Function WriteLog(msg As String) As String
        Func.LogData(msg)
        Return True
    End Function

    Private Function HasContent() As Boolean
        Try
            Return _chatMaster.webChat.Document.Body.InnerHtml IsNot Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

    ''' <summary>The bubbles' own font again (no family or size of the user's).</summary>
    Private Sub SetDefaultBubbleFont()
        CHAT_BUBBLE_FONTFAMILY = String.Empty
        CHAT_BUBBLE_FONTSIZE = String.Empty
    End Sub

End Class
