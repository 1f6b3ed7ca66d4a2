' Drives the chat window's gallery filter menu, applies acknowledgement and offline-file updates
' that arrive from other threads, and handles the VoIP popup, window size limits, drive-file
' drops, leave shortcuts and screen clips. Each gallery handler sets the filter state on the
' current chat's ExtendsChatArgs, drives the page through InvokeScript calls, and loads that
' filter's log from the first day of the current month to today. Methods with a Thread prefix only
' post their work to the UI thread with BeginInvoke, because webChat's document is touched there.
' Screen clips go into one ImageEditor per chat key, and _snipImageEditor and _snipEditorOwner
' point at the most recent one.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports OM.User
Imports OM.Common
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports OM.Snip
Imports OM.DragDrop
Imports OM.ChatCommands
Imports System.Threading
Imports System.Net.Http
Imports System.Security.Permissions
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports OM.Client


Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Rebuilds the send box's caret after the caret timer fires and keeps the insertion point
    ''' where it was.
    ''' </summary>
    Private Sub CaretTimerElapsed()
        Try
            ' The selection start is read before the timer stops and focus moves, so it can be put
            ' back afterwards.
            Dim selstart As Integer = txtSend.SelectionStart
            StopCaretTimer()
            ' The caret is one pixel wide and as tall as one measured character in the send box's
            ' font. The zero bitmap handle gives a solid caret.
            Dim tSize As Size = TextRenderer.MeasureText("x", txtSend.Font)
            CreateCaret(txtSend.Handle, IntPtr.Zero, 1, CInt(tSize.Height))
            ShowCaret(txtSend.Handle)
            txtSend.SelectionStart = selstart
            txtSend.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Gallery MenuEvents"

    ''' <summary>
    ''' Shows every file type in the gallery. It unchecks the menu, asks the page whether this
    ''' chat's gallery panel exists, clears the old body when needed, and sets the caption. It then
    ''' clears both first-message markers, stores the new type as the view and history type, opens
    ''' the panel if it was closed, and loads the current month. The other gallery handlers follow
    ''' the same steps with their own type and caption.
    ''' </summary>
    Public Sub mnuallclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                UnCheckGalleryMenu(xArg, True)
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                ' The body is cleared when the panel is already showing, whatever its type, or
                ' when the last type differs. Old content survives only when a closed panel is
                ' reopened on the same type.
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.AllFiles) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("All Files")})
                ' The 1900 date and the empty ID are the markers' empty values. They are set
                ' before the load so that no earlier filter's position carries over.
                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.AllFiles
                .GalleryChatHistoryType = GalleryType.AllFiles
                If Not isExists Then
                    ' The toggle runs only when the panel is absent, because toggling an open
                    ' panel would close it.
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If
                ' Loads from day 1 of the current month through today, starting at 0. On day 14 of
                ' a month the range runs from day 1 to day 14.
                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow for the WordEXCELPDF type, captioned "Word".
    ''' </summary>
    Public Sub mnufilesclick()
        Try

            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                UnCheckGalleryMenu(xArg, True)
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.WordEXCELPDF) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("Word")})
                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.WordEXCELPDF
                .GalleryChatHistoryType = GalleryType.WordEXCELPDF
                If Not isExists Then
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If

                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow for the AudioVideos type.
    ''' </summary>
    Public Sub mnuVideoclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                UnCheckGalleryMenu(xArg, True)
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.AudioVideos) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("Audio/Videos")})
                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.AudioVideos
                .GalleryChatHistoryType = GalleryType.AudioVideos
                If Not isExists Then
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If

                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for the Others type.
    ''' </summary>
    Public Sub mnuOthersclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                UnCheckGalleryMenu(xArg, True)
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.Others) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("Others")})
                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.Others
                .GalleryChatHistoryType = GalleryType.Others
                If Not isExists Then
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If

                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for the Starred type.
    ''' </summary>
    Public Sub mnuStarredclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                UnCheckGalleryMenu(xArg, True)
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.Starred) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("Starred")})
                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.Starred
                .GalleryChatHistoryType = GalleryType.Starred
                If Not isExists Then
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If

                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for the Poll type.
    ''' </summary>
    Public Sub mnuPollclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                UnCheckGalleryMenu(xArg, True)
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.Poll) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("Poll")})
                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.Poll
                .GalleryChatHistoryType = GalleryType.Poll
                If Not isExists Then
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If

                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Images view. Unlike the handlers above, the clear check runs before the menu is unchecked.
    ''' It also runs the page's checkdefaultgallerymenu script.
    ''' </summary>
    Public Sub mnumediaclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.Images) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                UnCheckGalleryMenu(xArg, True)
                webChat.Document.InvokeScript("checkdefaultgallerymenu", New String() {.Key})

                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("Images")})

                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.Images
                .GalleryChatHistoryType = GalleryType.Images
                If Not isExists Then
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If

                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Links view. The clear check also runs before the menu is unchecked, but there is no
    ''' default-menu script.
    ''' </summary>
    Public Sub mnulinksclick()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            With xArg
                Dim isExists As Boolean = webChat.Document.InvokeScript("checkgalleryexists", New String() {.Key})
                If isExists OrElse (.GalleryChatHistoryType <> GalleryType.Links) Then ICHAT_TABS.GalleryClearBody(Me, xArg)
                UnCheckGalleryMenu(xArg, True)
                webChat.Document.InvokeScript("changegallerycaption", New String() {.Key, ChangeLanguageForText("Links")})
                .GalleryHistoryFirstMessageDate = #1/1/1900#
                .GalleryHistoryFirstMessageID = String.Empty
                .GalleryView = GalleryType.Links
                .GalleryChatHistoryType = GalleryType.Links
                If Not isExists Then
                    webChat.Document.InvokeScript("togglegallery", New String() {.Key})
                End If

                GetGalleryLogforDate(xArg, .Key, New Date(DateAndTime.Now.Year, DateAndTime.Now.Month, 1), Date.Today, 0)
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Thread Started from Webservice"

    ''' <summary>
    ''' Posts the update to the UI thread without waiting, so a web-service thread can call this
    ''' method.
    ''' </summary>
    Public Sub ThreadUpdatAckMessages(ByVal ackUsersList As List(Of LastChatRoomLog))
        Try
            BeginInvoke(New MethodInvoker(Sub() UpdatAckMessages(ackUsersList)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Every item is applied to the chat found through the first item's GroupChatKey, so the list
    ''' is expected to hold one chat's acknowledgements. A null or empty list does nothing.
    ''' </summary>
    Public Sub UpdatAckMessages(ByVal ackUsersList As List(Of LastChatRoomLog))
        Try
            If ackUsersList Is Nothing OrElse ackUsersList.Count = 0 Then Return
            Dim xParam As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, ackUsersList(0).GroupChatKey)
            Dim _displayName As String = ExClient.Client.Displayname
            For Each item In ackUsersList
                ' Items with an empty Type are skipped entirely.
                If Not String.IsNullOrEmpty(item.Type) Then
                    ' An empty DisplayName marks a join/leave system entry. The own display name
                    ' is passed only when Type is "S", otherwise an empty string.
                    If String.IsNullOrEmpty(item.DisplayName) Then
                        'set data for tab window in system type acknowlegement (join or leave the group)
                        SetAcknowledgementMessage(xParam, item.MessageID, item.TableName, False, IIf(item.Type = "S", _displayName, ""), True, True)
                    Else
                        Dim _actualName As String = String.Empty
                        Dim _pStatus As String = "s-active"
                        Dim _pDStatus As String = "ack-s-status"
                        Dim sendStatusBtn As String = String.Empty
                        Dim _status As String = String.Empty
                        Dim _name As String = String.Empty
                        _actualName = item.DisplayName
                        _name = _actualName
                        ' An acknowledgement from the current user hides that message's
                        ' acknowledge button. In this branch _name equals the client's display
                        ' name, so the s-active and ack-s-status defaults stay and no button is
                        ' built.
                        If _actualName = ExClient.Client.Displayname Then
                            webChat.Document.InvokeScript("hideacknowledgementbutton", New String() {item.MessageID})
                            If _name <> ExClient.Client.Displayname Then
                                If String.IsNullOrEmpty(_name) Then _name = _actualName
                                _pDStatus = ""
                                _pStatus = "r-inactive"
                            End If
                        Else
                            'other user.
                            If _name <> ExClient.Client.Displayname Then
                                ' Another user's acknowledgement marks the status r-inactive with
                                ' no detail class. It also builds an acknowledge button for the
                                ' message's table.
                                _pDStatus = ""
                                _pStatus = "r-inactive"
                                sendStatusBtn = ICHAT_DESIGN.GetAckButton(xParam, item.MessageID, item.TableName)
                            End If

                        End If
                        ' Writes the status row with the classes and button chosen above. The name
                        ' shown is the acknowledging user's.
                        InsertAckStatus(xParam, _pStatus, item.MessageID, item.TableName, _pDStatus,
                              sendStatusBtn, _name)


                        ' In both branches the message moves from s-inactive to s-active. The user
                        ' is then listed with the current time in short format.
                        webChat.Document.InvokeScript("updateacknowledgement", New String() {item.MessageID, "s-inactive", "s-active"})
                        webChat.Document.InvokeScript("addackuser", New String() {item.MessageID, _actualName, ToShortDateTimeFormat(Date.Now)})

                    End If
                End If
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Skips posting once the form is disposed, since BeginInvoke needs a live window handle.
    ''' </summary>
    Private Sub ThreadUpdateOfflineFiles()
        Try
            If IsDisposed Then Return
            BeginInvoke(New MethodInvoker(Sub() UpdateOfflineFiles()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Each key in Util.OfflineFileCollections holds strings split on "&lt;D&lt;". Field 0 is a
    ''' file path, field 1 a chat key, field 3 a date string and field 4 a client-generated ID.
    ''' Fields 2, 5, 6 and an optional 7 are passed on unchanged. Only entries whose message is
    ''' already on the page get their file HTML rebuilt. Matched keys are removed, and a clear-all
    ''' task is scheduled whenever the collection was not empty.
    ''' </summary>
    Private Sub UpdateOfflineFiles()
        Try
            If Util.OfflineFileCollections.Count = 0 Then Return
            Dim tmpList As List(Of String)
            Dim xParam As ExtendsChatArgs
            Dim htmlContent As String
            Dim clientMessage As String()
            Dim removeItems As New List(Of String)

            For Each item As String In Util.OfflineFileCollections.Keys
                tmpList = CType(Util.OfflineFileCollections.Item(item), List(Of String))
                For Each msg In tmpList
                    clientMessage = Split(msg, "<D<", -1, CompareMethod.Binary)
                    ' Strings with fewer than 7 fields are ignored. For example, a string with six
                    ' "<D<" separators yields 7 fields and is handled, while one with five is not.
                    If clientMessage.Count >= 7 Then
                        ' A match on either the collection key or the client-generated ID counts.
                        ' The key is queued for removal even if the HTML swap later fails.
                        If CheckMessageExistsInWebbrowser(item) OrElse CheckMessageExistsInWebbrowser(clientMessage(4)) Then
                            removeItems.Add(item)
                            xParam = ICHAT_TABS.GetExtendsArg(clientMessage(1))
                            ' Field 7 is used only when present, otherwise an empty string. The
                            ' label is always "file received".
                            htmlContent = GetFileLogHtml(xParam, ConvertDateString(clientMessage(3)), IO.Path.GetFileName(clientMessage(0)), clientMessage(0), "file received", clientMessage(2), item,
                                                     0, 0, 0, "", clientMessage(5), clientMessage(6), If(clientMessage.Count > 7, clientMessage(7), ""), False, "")
                            ' The rebuilt HTML replaces the element found by the collection key
                            ' first, then falls back to the client-generated ID.
                            If Not LoadContentToElementOuterHtml(item, htmlContent) Then
                                'try with client generated ID if exists 
                                LoadContentToElementOuterHtml(clientMessage(4), htmlContent)
                            End If
                        End If
                    End If
                Next
            Next

            ' Removal waits until after both loops so the collection is not changed while its keys
            ' are being enumerated.
            If removeItems.Count > 0 Then
                OfflineFileActions.RemoveOfflineFiles(removeItems.ToArray())
            End If

            ' Schedules OfflineFileActions.ClearAllOfflineFile under the CLEARALLOFFLINEFILE name
            ' with the value 600.
            ToDoIntervalTask.Add("CLEARALLOFFLINEFILE", AddressOf OfflineFileActions.ClearAllOfflineFile, 600)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the user list becomes visible while empty, it is filled for the current chat with an
    ''' empty search and its first cell is selected. The scroll bar sync runs on every visibility
    ''' change, shown or hidden.
    ''' </summary>
    Private Sub lstUserArg_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstUserArg.VisibleChanged
        Try
            If lstUserArg.Visible Then
                If lstUserArg.RowCount = 0 Then
                    LoadShortCutCommandUsers(GetExtendsArg())
                    LoadShortCutCommandUsersBySearch("")
                    If lstUserArg.RowCount > 0 Then
                        lstUserArg.Item(0, 0).Selected = True
                        If Not lstUserArg.Visible Then lstUserArg.Visible = True
                    End If
                End If
            End If
            SyncUserArgSlimScrollBar()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "VoIP Notification"

    ''' <summary>
    ''' Any previous popup is hidden and replaced by a new instance. The form is shown first, and
    ''' its call details are set afterwards.
    ''' </summary>
    Private Sub ShowVoipNotification(ByVal key As String, ByVal name As String, ByVal channel As String, ByVal isVoice As Boolean, ByVal isVisible As Boolean, Optional ByVal isremotedesktop As Boolean = False)
        Try

            If _voipNotification IsNot Nothing Then _voipNotification.HideVoipNotification()
            _voipNotification = New VoipNotification()
            _voipNotification.Show()
            _voipNotification.ShowVoipNotification(key, name, channel, isVoice, isremotedesktop)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only a false value acts. It resets the call start time to the 1900 value and hides and drops
    ''' the popup. True changes nothing.
    ''' </summary>
    Public Sub ToggleVoipNotification(ByVal xArg As ExtendsChatArgs, ByVal val As Boolean)
        Try
            If Not val Then
                xArg.CallStartTime = #1/1/1900#
                If _voipNotification IsNot Nothing Then
                    _voipNotification.HideVoipNotification()
                    _voipNotification = Nothing
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Does nothing while the chat still has unread messages. Otherwise it zeroes the page's
    ''' new-message alert, updates the taskbar title and clears the active key.
    ''' </summary>
    Public Sub TurnOffChatWindowNotification(ByVal xArg As ExtendsChatArgs)
        Try
            If UnreadMessageCollection.CheckUserExists(xArg.Key) Then Return
            webChat.Document.InvokeScript("shownewmsgalert", New String() {xArg.Key, 0})
            ' Outside the default view, flashing always stops. In the default view it stops only
            ' when no user has unread messages left.
            If Not DEFAULTVIEW OrElse UnreadMessageCollection.GetUserCount() = 0 Then
                FlashWin.StopWin(Handle)
            End If
            frmMain.ChangeTitleInTaskBarOnActive(xArg.Key)
            ActiveChatHelper.ClearActiveKey()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Caps the window at the working area of its screen. The number of messages is set only when
    ''' that area changes: 10 for landscape and 20 when height exceeds width. For example, a
    ''' 1920×1040 area gives 10 and a 1080×1880 area gives 20.
    ''' </summary>
    Private Sub SetMaxSize()
        Try
            Dim mSize As Size = OM.Common.Modcommon.SystemScreenWorkingAreaSize(Me)

            If Not MaximumSize = mSize Then
                MaximumSize = mSize
                _noOfMessage = 10
                If mSize.Height > mSize.Width Then
                    _noOfMessage = 20
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moving the window can place it on another screen, so the cap is recomputed on every move.
    ''' </summary>
    Private Sub ChatMaster_LocationChanged(sender As Object, e As System.EventArgs) Handles Me.LocationChanged
        Try
            SetMaxSize()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets only the size cap and leaves _noOfMessage alone. A later SetMaxSize call on the same
    ''' screen then sees no change and does not reset the count.
    ''' </summary>
    Private Sub OnMonitorChanged(workingSize As Size)
        Try
            MaximumSize = workingSize
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the log viewer with the search box text, leaving both dates at the 1900 value.
    ''' </summary>
    Private Sub mnuCustom_Click(sender As System.Object, e As System.EventArgs) Handles mnuCustom.Click
        Try
            Actions.OpenViewLogForm(GetExtendsArg(), "", txtSearchLog.Text, True, False, True, True, #1/1/1900#, #1/1/1900#, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Removes entries already shown on the page from the given list in place, and returns that
    ''' same list. If a check throws, the exception is logged and the function returns Nothing.
    ''' </summary>
    Private Function TrimLogMessages(ByVal logs As List(Of UserLog)) As List(Of UserLog)
        Try
            Dim existItems As New List(Of String)
            For Each item In logs
                If CheckMessageExistsInWebbrowser(item.MessageID) Then
                    existItems.Add(item.MessageID)
                End If
            Next
            If existItems.Count > 0 Then
                logs.RemoveAll(Function(itm) existItems.Contains((itm.MessageID)))
            End If

            Return logs

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Scrolls to the first plugin control whose Key matches. Controls that are not plugin details
    ''' are skipped, and no match leaves the view as it is.
    ''' </summary>
    Public Sub FocusToPluginControl(ByVal key As String)
        Try
            Dim xControl As Control
            For Each c As Control In pnlPluginContainer.Controls
                xControl = TryCast(c, OM.Plugin.Details)
                If xControl IsNot Nothing Then
                    If CType(xControl, OM.Plugin.Details).Key = key Then
                        pnlPluginContainer.ScrollControlIntoView(c)
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuOutputDrive_Click(sender As Object, e As EventArgs) Handles mnuOutputDrive.Click
        Try
            ShowSharedFilesChooser()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new chooser on every call. The room key is set only for chat rooms.
    ''' </summary>
    Public Sub ShowSharedFilesChooser()
        Try
            Dim _driveFiles As New DriveFilesChooser(Me)
            With Me.GetExtendsArg
                If .IsChatRoom Then
                    _driveFiles.RoomKey = .Key
                End If
            End With
            _driveFiles.Show()
            _driveFiles.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The drag text is split on "||": field 1 is the file path and field 2 is passed on to the
    ''' reply. The folder compared below is the file's grandparent directory. For example, for a
    ''' path A\B\C\f.txt it is A\B.
    ''' </summary>
    Private Sub DragDriveFileToChatWindow(ByVal dragText As String)
        Try
            Dim fileDetails() As String = Split(dragText, "||", -1, CompareMethod.Binary)
            Dim filePath As String = fileDetails(1)
            Dim folderName As String = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(filePath))
            Dim xParam As ExtendsChatArgs = GetExtendsArg()
            Dim localKey As String
            ' Group chats and rooms use their own key, while one-to-one chats use UserID of the
            ' key.
            If xParam.IsGroupChat OrElse xParam.IsChatRoom Then
                localKey = xParam.Key
            Else
                localKey = UserID(xParam.Key)
            End If
            Dim canSend As Boolean
            ' Files under a "conference" folder go through only when the folder equals the local
            ' key, or in a one-to-one chat when the room-user check passes. Any other file goes
            ' through everywhere except chat rooms.
            If folderName.Contains("conference") Then
                If folderName = localKey Then
                    canSend = True
                Else
                    If Not xParam.IsGroupChat AndAlso Not xParam.IsChatRoom AndAlso OMDB.CheckRoomUserExists(folderName, UserID(localKey)) Then
                        canSend = True
                    End If
                End If
            Else
                If Not xParam.IsChatRoom Then
                    canSend = True
                End If
            End If
            If canSend Then
                ' An allowed file is staged as a reply of type "3" named after the file.
                ShowReplyMessage("3", IO.Path.GetFileName(filePath), filePath, fileDetails(2), True, False, "", "", False, False, False, "")
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The target user is filled only for a one-to-one chat with a known ToUser. Otherwise it stays
    ''' 0.
    ''' </summary>
    Public Sub OpenNewLeave()
        Try
            Dim xParam As ExtendsChatArgs = GetExtendsArg()
            Dim toUserId As Long
            If Not xParam.IsChatRoom AndAlso Not xParam.IsGroupChat AndAlso xParam.ToUser IsNot Nothing Then
                toUserId = xParam.ToUser.UserId
            End If
            Actions.OpenLeave(0, toUserId, False, 0)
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

#Region "Screen clip"

    ''' <summary>
    ''' A clip of the screen for the chat key: the whole screen is taken and shown in the snip
    ''' editor, which hands the clip back through the host (OpenChatForm → OnSendImageFromSnip).
    ''' </summary>
    Public Sub ScreenClipper(chatKey As String, isPrintScreen As Boolean)
        ' Only the primary screen's bounds are captured. With isPrintScreen set, the shot goes to
        ' the clipboard and no editor opens.
        Try
            Dim bounds As Rectangle = Screen.PrimaryScreen.Bounds
            Dim shot As New Bitmap(bounds.Width, bounds.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)
            End Using
            If isPrintScreen Then
                Clipboard.SetImage(shot)
                Exit Sub
            End If
            ' The editor for this chat key is reused if one exists. A new one gets frmMain as host
            ' and is stored under the key.
            Dim editor As ImageEditor = GetSnipEditor(chatKey)
            If editor Is Nothing Then
                editor = New ImageEditor With {.ChatKey = chatKey, .Host = frmMain}
                SetSnipEditor(chatKey, editor)
            End If
            editor.Image = shot
            ' The most recent editor and this form are recorded as the current snip editor and its
            ' owner.
            _snipImageEditor = editor
            _snipEditorOwner = Me
            editor.Show()
            editor.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The host asks for a new clip for this chat.</summary>
    Public Sub OnNewScreenClipper(chatKey As String)
        ' Always takes the editor path, never the clipboard one.
        ScreenClipper(chatKey, False)
    End Sub

    ''' <summary>
    ''' A finished clip (a picture file) for the chat: sent at once, or shown as a file waiting for
    ''' its caption (a reply to replyMessageID).
    ''' </summary>
    Public Sub OnSendImageFromSnip(filename As String, chatKey As String, send As Boolean, Optional replyMessageID As String = "", Optional displayName As String = "", Optional messageDate As Date = #1/1/1900#)
        ' Returns silently when this window has no tab for the chat key or the file is missing.
        ' Otherwise it either sends at once through SendDropFile or waits for a caption with the
        ' reply details.
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
            If xArg Is Nothing OrElse Not IO.File.Exists(filename) Then Exit Sub
            If send Then
                SendDropFile(filename, String.Empty, xArg)
            Else
                WaitFileWithCaptionAndSend(filename, replyMessageID, displayName, messageDate)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The chat's snip editor goes with the chat.</summary>
    Private Sub RemoveScreenClipperHander(chatKey As String)
        ' Drops the chat's entry before closing the editor. _snipImageEditor is cleared only when
        ' it points at this editor, so another chat's editor stays recorded.
        Try
            Dim editor As ImageEditor = GetSnipEditor(chatKey)
            If editor Is Nothing Then Exit Sub
            SetSnipEditor(chatKey, Nothing)
            If _snipImageEditor Is editor Then _snipImageEditor = Nothing
            editor.Close()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The picture on the clipboard goes to the chat as a file waiting for its caption.</summary>
    Private Sub SendPrintScreen()
        ' Does nothing when the clipboard holds no image or FILE_BLOCK is set. The name has
        ' year-month-day and hour-minute-second digits, so two saves within the same second share
        ' one path.
        Try
            If Not Clipboard.ContainsImage() OrElse FILE_BLOCK Then Exit Sub
            Dim path As String = IO.Path.Combine(TEMP_PATH, String.Format("Screenshot_{0:yyyyMMdd_HHmmss}.png", Now))
            ' The clipboard image is disposed as soon as the PNG is written, before the file is
            ' passed on.
            Using img As Image = Clipboard.GetImage()
                img.Save(path, Imaging.ImageFormat.Png)
            End Using
            WaitFileWithCaptionAndSend(path)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
