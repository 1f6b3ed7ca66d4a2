' Drives several chat-window actions on the ChatMaster form. These switch the gallery panel
' between content types, apply acknowledgement updates for room messages, swap in HTML for offline
' file entries, track the screen working area, and open leave, reminder, task and shared-file
' tools. Most page work goes through webChat.Document.InvokeScript calls into the chat page's
' script, and per-chat state is kept on the ExtendsChatArgs returned by GetExtendsArg or
' Modcommon.ICHAT_TABS. Callers off the UI thread use the Thread* wrappers, which queue the real
' work with BeginInvoke. Every method here catches its own exceptions and passes them to LogData,
' so failures are logged and not rethrown.
Imports OM
Imports OM.DragDrop
Imports OM.File
Imports OM.Packet
Imports OM.Common
Imports OM.ChatCommands
Imports OM.Config
Imports OM.Messaging
Imports OM.SnippetControl
Imports OM.Controls
Imports OM.OMDB.DTO
Imports NAudio.Wave
Imports OM.VOIP

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Galleries"

    ''' <summary>
    ''' Switches the gallery to the audio/video view. It resets the menu checks, asks the page
    ''' whether the gallery is present, clears the body when needed, sets the caption, resets the
    ''' paging markers and view type, opens the gallery if it was absent, and then loads history.
    ''' </summary>
    Public Sub mnuVideoclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim IsGalleryExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {xArg.Key})
            ' The body is cleared when the gallery is already on screen or when the stored history
            ' type is a different kind. Only a closed gallery that already holds this same type
            ' keeps its body.
            If IsGalleryExists OrElse xArg.GalleryChatHistoryType <> GalleryType.AudioVideos Then
                Modcommon.ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            webChat.Document.InvokeScript("changegallerycaption", New String() {xArg.Key, ChangeLanguageForText("Audio/Videos")})
            ' Resets the first-message date and ID that track loaded history, so loading does not
            ' continue from the previous view's position. The file uses 1/1/1900 as its empty date
            ' value.
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.AudioVideos
            xArg.GalleryChatHistoryType = GalleryType.AudioVideos
            ' The gallery is toggled only when the page reported it absent; a gallery that is
            ' already present is reused as it is.
            If Not IsGalleryExists Then
                webChat.Document.InvokeScript("togglegallery", New String() {xArg.Key})
            End If
            ' Loads history from day 1 of the current month through today, so a call on the 1st
            ' covers a single day.
            GetGalleryLogforDate(xArg, xArg.key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as mnuVideoclick, for the Others gallery type and caption.
    ''' </summary>
    Public Sub mnuOthersclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim IsGalleryExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {xArg.Key})
            If IsGalleryExists OrElse xArg.GalleryChatHistoryType <> GalleryType.Others Then
                Modcommon.ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            webChat.Document.InvokeScript("changegallerycaption", New String() {xArg.Key, ChangeLanguageForText("Others")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Others
            xArg.GalleryChatHistoryType = GalleryType.Others
            If Not IsGalleryExists Then
                webChat.Document.InvokeScript("togglegallery", New String() {xArg.Key})
            End If
            GetGalleryLogforDate(xArg, xArg.key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as mnuVideoclick, for starred messages.
    ''' </summary>
    Public Sub mnuStarredclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim IsGalleryExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {xArg.Key})
            If IsGalleryExists OrElse xArg.GalleryChatHistoryType <> GalleryType.Starred Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            webChat.Document.InvokeScript("changegallerycaption", New String() {xArg.Key, ChangeLanguageForText("Starred")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Starred
            xArg.GalleryChatHistoryType = GalleryType.Starred
            If Not IsGalleryExists Then
                webChat.Document.InvokeScript("togglegallery", New String() {xArg.Key})
            End If
            GetGalleryLogforDate(xArg, xArg.key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as mnuVideoclick, for polls.
    ''' </summary>
    Public Sub mnuPollclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            UnCheckGalleryMenu(xArg, True)
            Dim IsGalleryExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {xArg.Key})
            If IsGalleryExists OrElse xArg.GalleryChatHistoryType <> GalleryType.Poll Then
                ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            webChat.Document.InvokeScript("changegallerycaption", New String() {xArg.Key, ChangeLanguageForText("Poll")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Poll
            xArg.GalleryChatHistoryType = GalleryType.Poll
            If Not IsGalleryExists Then
                webChat.Document.InvokeScript("togglegallery", New String() {xArg.Key})
            End If
            GetGalleryLogforDate(xArg, xArg.key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Image gallery switch. Unlike the other views, it clears the body before resetting the menu
    ''' checks and also tells the page to mark the default gallery menu item.
    ''' </summary>
    Public Sub mnumediaclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim IsGalleryExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {xArg.Key})
            If IsGalleryExists OrElse Not xArg.GalleryChatHistoryType = GalleryType.Images Then
                Modcommon.ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            UnCheckGalleryMenu(xArg, True)
            ' Only this view calls checkdefaultgallerymenu, because Images is treated as the
            ' page's default gallery menu entry.
            webChat.Document.InvokeScript("checkdefaultgallerymenu", New String() {xArg.Key})
            webChat.Document.InvokeScript("changegallerycaption", New String() {xArg.Key, ChangeLanguageForText("Images")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Images
            xArg.GalleryChatHistoryType = GalleryType.Images
            If Not IsGalleryExists Then
                webChat.Document.InvokeScript("togglegallery", New String() {xArg.Key})
            End If
            GetGalleryLogforDate(xArg, xArg.key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Link gallery switch, ordered like mnumediaclick (clear before unchecking) but without the
    ''' default-menu call.
    ''' </summary>
    Public Sub mnulinksclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim IsGalleryExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {xArg.Key})
            If IsGalleryExists OrElse Not xArg.GalleryChatHistoryType = GalleryType.Links Then
                Modcommon.ICHAT_TABS.GalleryClearBody(Me, xArg)
            End If
            UnCheckGalleryMenu(xArg, True)
            webChat.Document.InvokeScript("changegallerycaption", New String() {xArg.Key, ChangeLanguageForText("Links")})
            xArg.GalleryHistoryFirstMessageDate = #1/1/1900#
            xArg.GalleryHistoryFirstMessageID = String.Empty
            xArg.GalleryView = GalleryType.Links
            xArg.GalleryChatHistoryType = GalleryType.Links
            If Not IsGalleryExists Then
                webChat.Document.InvokeScript("togglegallery", New String() {xArg.Key})
            End If
            GetGalleryLogforDate(xArg, xArg.key, New Date(Now.Year, Now.Month, 1), Date.Today, 0)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Multichat"

#Region "Acknowledgement"
    ''' <summary>
    ''' Queues UpdatAckMessages on the form's UI thread without waiting. The lambda captures the
    ''' list itself, so changes the caller makes before it runs are seen.
    ''' </summary>
    Public Sub ThreadUpdatAckMessages(ByVal ackUsersList As List(Of LastChatRoomLog))
        Try
            BeginInvoke(New MethodInvoker(Sub() UpdatAckMessages(ackUsersList)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders acknowledgement state for a batch of room log entries in the chat page, one entry at
    ''' a time.
    ''' </summary>
    Public Sub UpdatAckMessages(ByVal ackUsersList As List(Of LastChatRoomLog))
        Try
            ' Null or empty input does nothing, which also protects the Item(0) read below.
            If ackUsersList Is Nothing OrElse ackUsersList.Count = 0 Then
                Exit Sub
            End If
            ' Every entry is rendered against the chat tab of the first entry's GroupChatKey, so a
            ' batch is expected to belong to one room.
            Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(Me, ackUsersList.Item(0).GroupChatKey)
            Dim myDisplayname As String = ExClient.Client().Displayname
            For Each user As LastChatRoomLog In ackUsersList
                ' Entries with an empty Type are skipped entirely.
                If String.IsNullOrEmpty(user.Type) = False Then
                    If String.IsNullOrEmpty(user.DisplayName) Then
                        ' With no display name, the message is only marked through
                        ' SetAcknowledgementMessage. The current user's name is passed when Type
                        ' is "S"; otherwise an empty name is passed.
                        SetAcknowledgementMessage(xArg, user.MessageID, user.TableName, False, (IIf(user.Type = "S", myDisplayname, "")), True, True)
                    Else
                        Dim userdisplayname As String = String.Empty
                        Dim classname As String = "s-active"
                        Dim clickname As String = "ack-s-status"
                        Dim title As String = String.Empty
                        Dim lastdisplayname As String = String.Empty
                        userdisplayname = user.DisplayName
                        lastdisplayname = userdisplayname
                        ' When the acknowledging user is the current user, the page hides that
                        ' message's acknowledge button, and the status keeps the active class and
                        ' click handler.
                        If userdisplayname = ExClient.Client.Displayname Then
                            webChat.Document.InvokeScript("hideacknowledgementbutton", New String() {user.MessageID})
                            If lastdisplayname <> ExClient.Client().Displayname Then
                                If String.IsNullOrEmpty(lastdisplayname) Then lastdisplayname = userdisplayname
                                clickname = String.Empty
                                classname = "r-inactive"
                            End If
                        Else
                            ' All statements after Then belong to this single-line If. Another
                            ' user's acknowledgement is drawn inactive, with no click handler and
                            ' a title built by GetAckButton.
                            If lastdisplayname <> ExClient.Client().Displayname Then clickname = String.Empty : classname = "r-inactive" : title = Modcommon.ICHAT_DESIGN.GetAckButton(xArg, user.MessageID, user.TableName)
                        End If
                        ' InsertAckStatus receives the class, handler and title chosen above. For
                        ' the current user these stay "s-active" and "ack-s-status".
                        InsertAckStatus(xArg, classname, user.MessageID, user.TableName, clickname, title, lastdisplayname)
                        webChat.Document.InvokeScript("updateacknowledgement", New String() {user.MessageID, "s-inactive", "s-active"})
                        ' The time shown is when this batch is processed (Now), not a time carried
                        ' by the log entry.
                        webChat.Document.InvokeScript("addackuser", New String() {user.MessageID, userdisplayname, Modcommon.ToShortDateTimeFormat(Now)})
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


#End Region

    ''' <summary>
    ''' Returns early when the form is disposed, since BeginInvoke cannot run on a disposed control.
    ''' Otherwise it queues UpdateOfflineFiles on the UI thread.
    ''' </summary>
    Private Sub ThreadUpdateOfflineFiles()
        Try
            If (IsDisposed) Then
                Exit Sub
            End If
            BeginInvoke(New MethodInvoker(Sub() UpdateOfflineFiles()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches pending offline files to messages shown in the browser and replaces their HTML with
    ''' file-log HTML. It then drops the handled entries and schedules the full clear task.
    ''' </summary>
    Private Sub UpdateOfflineFiles()
        Try
            If OM.File.Util.OfflineFileCollections.Count = 0 Then
                Exit Sub
            End If
            Dim items As List(Of String)
            Dim xArg As ExtendsChatArgs
            Dim xmlString As String
            Dim keys As New List(Of String)
            Dim splitText() As String
            For Each key As String In OM.File.Util.OfflineFileCollections.Keys
                items = OM.File.Util.OfflineFileCollections.Item(key)
                For Each item As String In items
                    ' Each item is a "<D<"-separated record. Field 0 is the file path, 1 the chat
                    ' key, 2 and 3 (a date string) feed GetFileLogHtml, 4 is an alternate element
                    ' ID, and 5 to 7 are passed through. Records with fewer than 7 fields are
                    ' ignored.
                    splitText = Split(item, "<D<")
                    If splitText.Count >= 7 Then
                        ' A record is used when the browser holds an element for either the
                        ' collection key or field 4.
                        If CheckMessageExistsInWebbrowser(key) OrElse CheckMessageExistsInWebbrowser(splitText(4)) Then
                            ' The key is added once per matching item, so a key can appear more
                            ' than once in the removal list.
                            keys.Add(key)
                            xArg = Modcommon.ICHAT_TABS.GetExtendsArg(splitText(1))
                            ' Field 7 is optional. An 8-field record passes splitText(7), and a
                            ' 7-field record passes an empty string.
                            xmlString = GetFileLogHtml(xArg, ConvertDateString(splitText(3)), IO.Path.GetFileName(splitText(0)), splitText(0), "file received", splitText(2), key, 0, 0, 0, "", splitText(5), splitText(6), If(splitText.Count > 7, splitText(7), ""), False, "")
                            ' The element with the collection key is tried first; field 4 is the
                            ' fallback when that replacement fails.
                            If Not LoadContentToElementOuterHtml(key, xmlString) Then
                                LoadContentToElementOuterHtml(splitText(4), xmlString)
                            End If
                        End If
                    End If
                Next
            Next
            ' Removal happens after both loops, because removing from the dictionary while
            ' enumerating its Keys would throw.
            If keys.Count > 0 Then
                OfflineFileActions.RemoveOfflineFiles(keys.ToArray)
            End If
            ' Registers the clear-all task under a fixed name with interval 600. This runs
            ' whenever the collection was non-empty, even if no record matched.
            ToDoIntervalTask.Add("CLEARALLOFFLINEFILE", AddressOf OfflineFileActions.ClearAllOfflineFile, 600)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the user suggestion list the first time it becomes visible while empty. It loads users
    ''' for the active chat, applies an empty search, and selects the first cell.
    ''' </summary>
    Private Sub lstUserArg_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstUserArg.VisibleChanged
        Try
            If lstUserArg.Visible AndAlso lstUserArg.RowCount = 0 Then
                LoadShortCutCommandUsers(GetExtendsArg)
                LoadShortCutCommandUsersBySearch("")
                If lstUserArg.RowCount > 0 Then
                    lstUserArg.Item(0, 0).Selected = True
                    ' Shows the list again if it is no longer visible after loading.
                    If Not lstUserArg.Visible Then lstUserArg.Visible = True
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any earlier notification is hidden before a new one is created, so _voipNotification tracks
    ''' at most one window. The form is shown before its content is set.
    ''' </summary>
    Private Sub ShowVoipNotification(ByVal key As String, ByVal name As String, ByVal channel As String, ByVal isVoice As Boolean, ByVal isVisible As Boolean, Optional isremotedesktop As Boolean = False)
        Try
            If _voipNotification IsNot Nothing Then _voipNotification.HideVoipNotification()
            _voipNotification = New VoipNotification
            _voipNotification.Show()
            _voipNotification.ShowVoipNotification(key, name, channel, isVoice, isremotedesktop)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when val is False. It resets the call start time to the 1/1/1900 empty value and
    ''' hides and releases the notification; True leaves everything unchanged.
    ''' </summary>
    Public Sub ToggleVoipNotification(ByVal xArg As ExtendsChatArgs, ByVal val As Boolean)
        Try
            If Not val Then
                xArg.CallStartTime = #1/1/1900#
                If Not _voipNotification Is Nothing Then
                    _voipNotification.HideVoipNotification()
                    _voipNotification = Nothing
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the new-message alert for a chat, stops window flashing when appropriate, updates the
    ''' taskbar title, and clears the active key.
    ''' </summary>
    Public Sub TurnOffChatWindowNotification(ByVal xArg As ExtendsChatArgs)
        Try
            ' Nothing is turned off while this chat still has unread messages recorded.
            If UnreadMessageCollection.CheckUserExists(xArg.Key) Then Exit Sub
            webChat.Document.InvokeScript("shownewmsgalert", New String() {xArg.Key, 0})
            ' Flashing stops outside the default view, or in the default view only when no user
            ' has unread messages left.
            If Not DEFAULTVIEW OrElse UnreadMessageCollection.GetUserCount = 0 Then
                FlashWin.StopWin(Me.Handle)
            End If
            frmMain.ChangeTitleInTaskBarOnActive(xArg.Key)
            ActiveChatHelper.ClearActiveKey()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Caps the form at the screen's working area. The number of messages stays as it is unless the
    ''' size actually changed.
    ''' </summary>
    Private Sub SetMaxSize()
        Try
            Dim workingSize As Size = SystemScreenWorkingAreaSize(Me)
            If Not Me.MaximumSize = workingSize Then
                Me.MaximumSize = workingSize
                ' Message count follows orientation. A 1920x1040 area gives 10, and a 1080x1880
                ' area (taller than wide) gives 20.
                _noOfMessage = 10
                If workingSize.Height > workingSize.Width Then
                    _noOfMessage = 20
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moving the form can place it on another screen, so the size cap and message count are
    ''' recomputed.
    ''' </summary>
    Private Sub ChatMaster_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        Try
            SetMaxSize()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets only the size cap and leaves _noOfMessage as it is. A later SetMaxSize then finds the
    ''' size already equal and also keeps the count.
    ''' </summary>
    Private Sub OnMonitorChanged(ByVal workingSize As Drawing.Size)
        Try
            Me.MaximumSize = workingSize
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCustom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCustom.Click
        Try
            ' Opens the log viewer with the current search box text, using 1/1/1900 for both date
            ' bounds.
            Actions.OpenViewLogForm(GetExtendsArg, "", txtSearchLog.Text, True, False, True, True, #1/1/1900#, #1/1/1900#, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes from the given list any log whose message is already shown in the browser, and
    ''' returns that same list instance. For IDs A, B, C with B on screen, the list becomes A, C.
    ''' Returns Nothing if an exception occurs.
    ''' </summary>
    Private Function TrimLogMessages(ByVal logs As List(Of UserLog)) As List(Of UserLog)
        Try
            Dim keys As New List(Of String)
            For Each log As UserLog In logs
                ' IDs are collected first and removed with one RemoveAll, rather than removing
                ' while the For Each runs.
                If CheckMessageExistsInWebbrowser(log.MessageID) Then
                    keys.Add(log.MessageID)
                End If
            Next
            If keys.Count > 0 Then
                logs.RemoveAll(Function(r) keys.Contains(r.MessageID))
            End If
            Return logs
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Scrolls the plugin panel to the first plugin control whose Key matches. Non-plugin controls
    ''' are skipped, and no match leaves the panel unchanged.
    ''' </summary>
    Public Sub FocusToPluginControl(ByVal key As String)
        Try
            Dim pluginDetails As OM.Plugin.Details
            For Each ctrl As Control In pnlPluginContainer.Controls
                pluginDetails = TryCast(ctrl, OM.Plugin.Details)
                If (Not pluginDetails Is Nothing AndAlso pluginDetails.Key = key) Then
                    pnlPluginContainer.ScrollControlIntoView(ctrl)
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuOutputDrive_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ShowSharedFilesChooser()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the drive file chooser without blocking. The room key is set only for chat rooms, so
    ''' one-to-one and group chats open it unscoped.
    ''' </summary>
    Public Sub ShowSharedFilesChooser()
        Try
            Dim frmChooser As New DriveFilesChooser(Me)
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg.IsChatRoom Then frmChooser.RoomKey = xArg.key
            frmChooser.Show()
            frmChooser.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a dragged drive file to the reply area when the file belongs to the current chat. The
    ''' drag text needs at least three "||" fields; field 1 is the path and field 2 is passed on.
    ''' Shorter text throws, and the error is caught and logged.
    ''' </summary>
    Private Sub DragDriveFileToChatWindow(ByVal dragText As String)
        Try
            Dim splitText() As String = Split(dragText, "||")
            Dim filePath As String = splitText(1)
            ' Two GetDirectoryName calls give the grandparent path. For "a\b\c\f.txt" that is
            ' "a\b", and this value is compared with the chat key.
            Dim processname As String = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(filePath))
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim showFile As Boolean
            Dim key As String
            ' Rooms and group chats compare against their own key; one-to-one chats use the user
            ' ID form of the key.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                key = xArg.key
            Else
                key = Modcommon.UserID(xArg.Key)
            End If
            ' A path containing "conference" is shown in the matching room, or in a one-to-one
            ' chat whose user belongs to that room according to OMDB. Other paths are shown in any
            ' chat that is not a chat room.
            If processname.Contains("conference") Then
                If processname = key Then
                    showFile = True
                ElseIf Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Modcommon.OMDB.CheckRoomUserExists(processname, Modcommon.UserID(key)) Then
                    showFile = True
                End If
            ElseIf Not xArg.IsChatRoom Then
                showFile = True
            End If
            If showFile Then
                ShowReplyMessage("3", IO.Path.GetFileName(filePath), filePath, splitText(2), True, False, "", "", False, False, False, "")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the leave form. It passes the chat partner's user ID only for one-to-one chats that
    ''' have a ToUser; otherwise the Long default of 0 is passed.
    ''' </summary>
    Public Sub OpenNewLeave()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim key As Long
            If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat AndAlso Not xArg.ToUser Is Nothing Then
                key = xArg.ToUser.UserId
            End If
            Actions.OpenLeave("0", key, False, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveQuickLeave(ByVal xArg As ExtendsChatArgs)
        Try
            webChat.Document.InvokeScript("removequickleave", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In the default view the main form's state decides, otherwise this form's state decides.
    ''' Returns False if the check throws.
    ''' </summary>
    Private Function IsMaximizedState() As Boolean
        Try
            If DEFAULTVIEW Then
                Return frmMain.WindowState = FormWindowState.Maximized
            Else
                Return Me.WindowState = FormWindowState.Maximized
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' In the default view, leave icons are refreshed for every open chat key not containing
    ''' "conference". Otherwise only this window's own key is refreshed.
    ''' </summary>
    Private Sub OnSetUserLeaves(ByVal userIDs As List(Of Long))
        Try
            If DEFAULTVIEW Then
                Dim items() As String = BrowserChatCollection.GetChatKesys()
                If items IsNot Nothing AndAlso items.Count > 0 Then
                    For i As Integer = 0 To items.Count - 1
                        If Not items(i).Contains("conference") Then OnSetUserLeave(Modcommon.UserID(items(i)))
                    Next
                End If
            Else
                If Not _sendKey.Bare.Contains("conference") Then OnSetUserLeave(Modcommon.UserID(_sendKey))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes one user's leave icon and tooltip in the page. It exits silently when the user is
    ''' unknown or has no open chat.
    ''' </summary>
    Private Sub OnSetUserLeave(ByVal userID As Long)
        Try
            ' CInt throws OverflowException for IDs above Int32.MaxValue; the exception is caught
            ' and logged, so the icon is not updated.
            Dim user As LUser = UserCollection.GetUser(CInt(userID))
            If user Is Nothing Then Exit Sub
            Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetChatExtendsArg(Me, user.Key)
            If xArg Is Nothing Then Exit Sub
            Dim userCssClass As String = String.Empty
            Dim userTitle As String = String.Empty
            ' The CSS class and title are filled through the two variables passed in.
            UserLeavesHelper.GetLeavesCSSClassAndTitle(user.UserId, userCssClass, userTitle)
            ' The loading GIF is embedded from resources and wrapped in an img tag that is passed
            ' to the page along with the class and title.
            Dim loadImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif")
            Dim img As String = String.Format("<img class='load' src='{0}' />", loadImg)
            webChat.Document.InvokeScript("changeuserleaveicon", New String() {xArg.Key, userCssClass, userTitle, img})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new reminder, pre-filled with the partner's user ID only in one-to-one chats;
    ''' otherwise the ID is 0.
    ''' </summary>
    Private Sub mnuNewReminder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim key As Long
            If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat AndAlso Not xArg.ToUser Is Nothing Then
                key = xArg.ToUser.UserId
            End If
            Actions.OpenNewReminder(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new task. One-to-one chats pass the partner's user ID, chat rooms pass the room key,
    ''' and group chats pass 0 and Nothing.
    ''' </summary>
    Private Sub mnuNewTask_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim key As Long
            Dim roomjid As String = Nothing
            If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat AndAlso Not xArg.ToUser Is Nothing Then
                key = xArg.ToUser.UserId
            End If
            If xArg.IsChatRoom Then
                roomjid = xArg.key
            End If
            Actions.OpenNewTask(key, roomjid)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
