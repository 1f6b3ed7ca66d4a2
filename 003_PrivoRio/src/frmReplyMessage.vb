' Shows an earlier message as a quote and lets the user type a reply to it, then sends the reply
' through the shared client connection. Init must be called before the form is used: it stores the
' target Jid and conversation flags, fills the embedded quote control, and builds the sender
' header through SetFromNameImage. Clicking send runs Send. Send builds a client Message, wraps
' the typed text together with the quoted message as JSON when the quote control holds a reply id,
' gives the message to the open or newly opened chat tab, and then transmits it. The form closes
' after every send click. Typing and input-language changes re-check the right-to-left layout of
' the text box.
Imports OM.Common
Imports OM.File
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Public Class frmReplyMessage

    ''' <summary>
    ''' Conversation the quoted message belongs to. Send addresses the reply here unless it is a
    ''' private reply, and the sender header is built from its bare form.
    ''' </summary>
    Private _key As Jid
    Private _isChatRoom As Boolean
    Private _isGroupChat As Boolean
    ''' <summary>
    ''' When set, the reply goes as a one-to-one Chat message to _ReplyPrivatekey instead of to the
    ''' room or group, and the chatroom attribute is left off.
    ''' </summary>
    Private _isReplyPrivate As Boolean
    ''' <summary>
    ''' Set by Init. Send reads its Bare value whenever _isReplyPrivate is set, so a private reply
    ''' needs a non-Nothing key here.
    ''' </summary>
    Public _ReplyPrivatekey As Jid
#Region "Sub New & Init"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        ' Double buffering is applied to the whole control tree and then again to the quote
        ' control, title bar, window buttons and text box, which reduces flicker on repaint and
        ' resize.
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(parentMessageCtrl)
        Moddoublebuffer.DoubleBuffered(pnlTitlebar)
        Moddoublebuffer.DoubleBuffered(lblClose)
        Moddoublebuffer.DoubleBuffered(lblMax)
        Moddoublebuffer.DoubleBuffered(lblMin)
        Moddoublebuffer.DoubleBuffered(txtMessage)
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or
                 ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' With English the designer tooltip is kept. Other languages get a translated "Send"
            ' tooltip.
            If OM_LANGUAGE.Equals("English") Then Return
            Me.ToolTip1.SetToolTip(Me.picSend, ChangeLanguageForText("Send"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies translation, the reply colour of the quote control and the initial text direction
    ''' for any text already in the box.
    ''' </summary>
    Private Sub frmReplyMessage_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            parentMessageCtrl.SetColor(ICHAT_DESIGN.GetReplyMessageColor(False))
            CheckSendBoxRTL()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before Send. Send adds the rid attribute and the JSON wrapping only when
    ''' replyMessageID, stored in the quote control's Tag, is non-empty. Exceptions are only logged,
    ''' so a failure part way leaves the form partly filled.
    ''' </summary>
    Public Sub Init(key As Jid, replyMessageID As String, displayName As String, message As String, messageDate As String, Optional isFile As Boolean = False, Optional isChatRoom As Boolean = False, Optional isGroupChat As Boolean = False, Optional isreplyprivate As Boolean = False, Optional replyprivatekey As Jid = Nothing, Optional isDriveFile As Boolean = False, Optional isQuoteSelection As Boolean = False, Optional ByVal createdName As String = "")
        Try
            Me._key = key
            Me._isChatRoom = isChatRoom
            Me._isGroupChat = isGroupChat
            Me._isReplyPrivate = isreplyprivate
            Me._ReplyPrivatekey = replyprivatekey

            ' The file view is hidden first, so only a drive file, or a message flagged with
            ' isFile, gets a file assigned below.
            Me.parentMessageCtrl.HideFile()
            parentMessageCtrl.Tag = replyMessageID
            Me.parentMessageCtrl.lblName.Text = displayName
            Me.parentMessageCtrl.lblMessage.Text = message
            Me.parentMessageCtrl.MessageDate = messageDate
            Me.parentMessageCtrl.IsDriveFile = isDriveFile
            Me.parentMessageCtrl.IsQuoteSelection = isQuoteSelection
            Me.parentMessageCtrl.Init()
            ' For a private reply the quote control records the conversation's bare Jid, not the
            ' private target. GetReplyJsonMessage later passes it into the reply JSON.
            If _isReplyPrivate Then
                parentMessageCtrl.ReplyPrivateKey = key.Bare
            End If
            If isDriveFile Then
                parentMessageCtrl.AssignFile(message, displayName, isDriveFile, createdName)
            Else
                If isFile Then parentMessageCtrl.AssignFile(message, "", False, "")
            End If

            ' A private reply passes displayName so the header reads "name . conversation".
            ' Otherwise isDisplayDisplayName is False, so the name label set above is kept.
            If _isReplyPrivate Then
                SetFromNameImage(key.Bare, isGroupChat, isChatRoom, True, displayName, isDriveFile, True)
            Else
                SetFromNameImage(key.Bare, isGroupChat, isChatRoom, False, "", isDriveFile, False)
            End If
            If _isReplyPrivate Then
                Me.lblTitle.Text = ChangeLanguageForText("Reply Private Message")
            Else
                Me.lblTitle.Text = ChangeLanguageForText("Reply  Message")
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the header text and picture. Example: a private reply in a room named "Sales" with
    ''' displayname "Ann" gives "Ann . Sales", but no image is set in that branch, so the check at
    ''' the end hides the header. Only the user branches set an image when replying privately.
    ''' </summary>
    Private Sub SetFromNameImage(key As String, isGroupChat As Boolean, isChatRoom As Boolean, isprivatereply As Boolean, Optional displayname As String = "", Optional isDriveFile As Boolean = False, Optional isDisplayDisplayName As Boolean = True)
        Try
            Dim img As Image = Nothing
            Dim titleName As String = String.Empty
            If isprivatereply Then
                If isChatRoom Then
                    Dim chatroom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(key)
                    If chatroom IsNot Nothing Then
                        titleName = displayname & " . " & chatroom.NewChatRoomName
                    End If
                ElseIf isGroupChat Then
                    ' The group title comes from the database and is prefixed with the display
                    ' name. A plugin group with a non-empty tab name replaces it with "name . tab
                    ' - header".
                    titleName = BrowserHelper.CreateGroupChatTitleFromDB(key, Nothing)
                    titleName = displayname & " . " & titleName
                    If PluginServices.IsPluginGroupChat(key) Then
                        Dim pluginName = PluginServices.GetPluginNameFromKey(key)
                        Dim pluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, key, False)
                        If pluginTabInfo IsNot Nothing AndAlso
                        Not String.IsNullOrEmpty(pluginTabInfo.ChatTabName) Then
                            titleName = displayname & " . " & $"{pluginTabInfo.ChatTabName} - {pluginTabInfo.ChatHeader}"
                        End If
                    End If
                    If String.IsNullOrEmpty(titleName) Then titleName = displayname & " . " & ChangeLanguageForText("Groupchat")
                Else
                    ' Direct conversation: the user's name and a photo cropped to a circle of size
                    ' 21. Nothing is set when the user is not in the collection.
                    Dim user = UserCollection.GetUser(UserID(key))
                    If user IsNot Nothing Then

                        titleName = user.Name
                        img = OM.Common.Modcommon.CropToCircle(
                    GetUserPhoto(CInt(user.UserId), user.UserStatus, True, False, True, True, 5, False, "", ""),
                  21)
                    End If
                End If
            Else
                If isChatRoom Then
                    Dim room = OMDB.GetChatRoom(key)
                    If room IsNot Nothing Then
#Region "Room name"
                        titleName = room.NewChatRoomName
                        'If No ProfileImage
                        If Not RoomProfileHelper.ProfileExists(room.PhotoKey) Then
                            img = My.Resources.Resources.c_hash
                        Else
                            img = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, room.PhotoKey), False, False),
                                               21)
                        End If
#End Region
                    Else
                        ' Room missing from the database: hash icon and the literal title
                        ' "ChatRoom".
                        img = My.Resources.Resources.c_hash
                        titleName = "ChatRoom"
                    End If
                ElseIf isGroupChat Then
                    titleName = BrowserHelper.CreateGroupChatTitleFromDB(key, Nothing)
                    ' The default group icon is replaced by the subject photo only when a logged
                    ' file name exists in TEMP_PATH. Because the plugin check is an ElseIf, the
                    ' plugin image and title apply only when no subject file name is logged.
                    Dim groupChatSubjectPhotoLogInfo As OM.OMDB.DTO.UserLog = OMLOGDB.GetGroupChatSubject(key)
                    img = My.Resources.Resources.c_gc
                    If groupChatSubjectPhotoLogInfo IsNot Nothing AndAlso
                       Not String.IsNullOrEmpty(groupChatSubjectPhotoLogInfo.FileName) Then
                        Dim groupChatSubjectPhotoPath As String = IO.Path.Combine(TEMP_PATH,
                                                                                  groupChatSubjectPhotoLogInfo.FileName)
                        If IO.File.Exists(groupChatSubjectPhotoPath) Then

                            img = ImageHandler.GetProfileImage(groupChatSubjectPhotoPath, 26, 26)
                        End If
                    ElseIf PluginServices.IsPluginGroupChat(key) Then
                        Dim pluginName As String = PluginServices.GetPluginNameFromKey(key)
                        Dim pluginImagePath As String = IO.Path.Combine(TEMP_PATH, $"{pluginName}.png")
                        ' The plugin image is expected in TEMP_PATH as "<pluginName>.png". The
                        ' plugin tab title is applied only when that file exists.
                        If IO.File.Exists(pluginImagePath) Then
                            img = ImageHandler.GetProfileImage(pluginImagePath, 36, 36)
                            Dim pluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, key, False)
                            If pluginTabInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(pluginTabInfo.ChatTabName) Then
                                titleName = $"{pluginTabInfo.ChatTabName} - {pluginTabInfo.ChatHeader}"
                            End If
                        End If
                    End If
                    ' Translated "Groupchat" stands in when the database gave no title.
                    If String.IsNullOrEmpty(titleName) Then titleName = ChangeLanguageForText("Groupchat")
                Else
                    Dim user = UserCollection.GetUser(UserID(key))
                    If user IsNot Nothing Then
                        titleName = user.Name

                        img = OM.Common.Modcommon.CropToCircle(
                    GetUserPhoto(CInt(user.UserId), user.UserStatus, True, False, True, True, 5, False, "", ""),
                  21)
                    End If
                End If
            End If
            ' Drive-file quotes keep the name label set by Init.
            If Not isDriveFile AndAlso isDisplayDisplayName Then
                parentMessageCtrl.lblName.Text = titleName
            End If

            ' The header shows only when both a title and an image were found; otherwise both
            ' controls are hidden.
            If Not String.IsNullOrEmpty(titleName) AndAlso img IsNot Nothing Then
                lblFromUser.Text = titleName
                picFromUser.Image = img
            Else
                lblFromUser.Visible = False
                picFromUser.Visible = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Send"

    ''' <summary>
    ''' Works in two guarded phases. The first builds the body text and the second addresses the
    ''' message, shows it locally and transmits it. An exception in either phase is logged and ends
    ''' that phase.
    ''' </summary>
    Private Sub Send()
        Dim msg As New protocol.client.Message()
        Dim txt As String = txtMessage.Text

        Try

            ' Before Windows 10, emoji codes in the typed text are converted to Unicode.
            If IS_WINDOWS_10 = False Then txt = StringHelper.ReplaceEmojiCodeToUniCode(txt)

            If _isChatRoom OrElse _isGroupChat Then
                ' A reply in a room or group goes as Groupchat unless it is private. A private
                ' reply is always Chat.
                If Not _isReplyPrivate Then msg.Type = MessageType.Groupchat Else msg.Type = MessageType.Chat
            Else
                msg.Type = MessageType.Chat
            End If
            msg.Body = txt
            ' With a reply id the rid attribute is added and the body becomes the JSON wrapping of
            ' the typed text plus the quoted message.
            If Not String.IsNullOrEmpty(parentMessageCtrl.Tag) Then
                msg.SetAttribute("rid", parentMessageCtrl.Tag)
                msg.Body = GetReplyJsonMessage(txt)
            End If

            ' Empty input stops here, so nothing is shown or sent.
            If String.IsNullOrEmpty(txt) Then Return
            ' From here txt is the trimmed body, which may be the JSON. After the LT/GT
            ' replacements and optional UNC conversion it becomes the final body below.
            txt = msg.Body.Trim
            If txt Is Nothing Then Exit Sub
            txt = StringHelper.ReplaceAmpLT(txt)
            txt = StringHelper.ReplaceAmpGT(txt)

            If CONVERT_TO_NETWORK_PATH Then txt = Pathing.ConvertUNCPath(txt)

        Catch ex As Exception
            Func.LogData("Send2", ex)
        End Try

        Try
            If txt Is Nothing OrElse String.IsNullOrEmpty(txt.Trim) Then Exit Sub
            ExClient.Client().IsActive = True
            msg.From = ExClient.Client().MyJid
            If _isReplyPrivate Then msg.To = _ReplyPrivatekey Else msg.To = _key
            msg.Body = txt
            ' Each send gets a new id. The namespaces on the message and its first child are
            ' cleared.
            msg.Id = Func.GetUniqueAlphaNumericID
            msg.Namespace = String.Empty
            If msg.FirstChild IsNot Nothing Then msg.FirstChild.Namespace = String.Empty
            If _isChatRoom AndAlso Not _isReplyPrivate Then msg.SetAttribute("chatroom", "1")

            Dim sendToKey As String
            If _isReplyPrivate Then
                sendToKey = _ReplyPrivatekey.Bare
            Else
                sendToKey = _key.Bare
            End If

            ' An open tab for the bare target processes the message with its extend args and is
            ' activated. Otherwise the matching window is opened first: a room from its database
            ' record, a group from _key, or a user from the collection. The local display happens
            ' before the message is transmitted.
            Dim form As ChatMaster
            If ICHAT_TABS.IsChatFormExsits(sendToKey) Then

                form = ICHAT_TABS.GetChatForm(sendToKey)
                Dim args = ICHAT_TABS.GetExtendsArg(sendToKey)
                form.ProcessMessage(msg, "", args)
                Modcommon.ActivateChatWindow(form, args)
            Else

                If _isChatRoom AndAlso Not _isReplyPrivate Then
                    Dim chatroom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(sendToKey)
                    form = ICHAT_TABS.OpenChatRoom(chatroom, Nothing, False, True, "", "", "", False)
                ElseIf _isGroupChat AndAlso Not _isReplyPrivate Then
                    form = ICHAT_TABS.OpenGroupChat(_key, True, True, False, True, "", False, False, "", False)
                Else
                    If Not _isReplyPrivate Then
                        form = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(Me._key)), Nothing, True, True, False, True, False, False, False)
                    Else
                        form = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(sendToKey)), Nothing, True, True, False, True, False, False, False)
                    End If
                End If
                form.ProcessMessage(msg, sendToKey, Nothing)
            End If

            ExClient.Client().Send(msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The quoted text comes from lblMessage.Tag for a quote selection and from the label text
    ''' otherwise, with emoji codes converted. Drive files override this with the raw Tag. Any
    ''' exception returns the new text without the JSON wrapping.
    ''' </summary>
    Private Function GetReplyJsonMessage(ByVal newMessage As String) As String
        Try
            Dim myMessage As String
            If parentMessageCtrl.IsQuoteSelection Then
                myMessage = StringHelper.ReplaceEmojiCodeToUniCode(parentMessageCtrl.lblMessage.Tag)
            Else
                myMessage = StringHelper.ReplaceEmojiCodeToUniCode(parentMessageCtrl.lblMessage.Text)
            End If
            If Me.parentMessageCtrl.IsDriveFile Then myMessage = parentMessageCtrl.lblMessage.Tag
            newMessage = StringHelper.GetReplyJsonMessage(newMessage, Me.parentMessageCtrl.lblName.Text, parentMessageCtrl.MessageDate, myMessage, parentMessageCtrl.IsFile, "", "", "", False, parentMessageCtrl.ReplyPrivateKey, "", parentMessageCtrl.IsDriveFile, parentMessageCtrl.IsQuoteSelection, "")
        Catch

        End Try
        Return newMessage
    End Function
#End Region

#Region "Button Send"

    ''' <summary>
    ''' The button is disabled and the cursor shows waiting while Send runs. The form then closes
    ''' whether or not anything was sent.
    ''' </summary>
    Private Sub picSend_Click(sender As Object, e As System.EventArgs) Handles picSend.Click
        Me.Cursor = Cursors.WaitCursor
        picSend.Enabled = False
        Try
            Send()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.Cursor = Cursors.Default

        picSend.Enabled = True
        CloseForm()
    End Sub

    Private Sub CloseForm()

        Me.Close()
    End Sub
#End Region

#Region "KeyDown Txt"

    Private Sub frmReplyMessage_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode

                ' Escape closes the form without sending.
                Case Keys.Escape
                    CloseForm()
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


#End Region

    Private Sub txtMessage_TextChanged(sender As Object, e As System.EventArgs) Handles txtMessage.TextChanged
        CheckSendBoxRTL()
    End Sub

    Private Sub frmReplyMessage_InputLanguageChanged(sender As Object, e As System.Windows.Forms.InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        ' An input-language change forces the full right-to-left check, unlike ordinary typing.
        CheckSendBoxRTL(True)
    End Sub

    ''' <summary>
    ''' CheckRTL decides the direction. The selection length is saved before the direction changes.
    ''' If there was no selection but the change created one, it is cleared so typing does not
    ''' overwrite text. Any error is ignored.
    ''' </summary>
    Private Sub CheckSendBoxRTL(Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim rtl = CheckRTL(txtMessage.Text, isFullRTL)
            Dim selectionLength As Int16
            If txtMessage.RightToLeft <> rtl Then

                selectionLength = txtMessage.SelectionLength

                txtMessage.RightToLeft = rtl
                If selectionLength = 0 AndAlso txtMessage.SelectionLength > 0 Then txtMessage.SelectionLength = 0
            End If

        Catch

        End Try
    End Sub

End Class
