Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>
''' The popup chat window's tools with ann signed in on the chat server stand-in and bob on the other
''' end: the window is opened as the contact list opens it (ICHAT_TABS.OpenChatWindow) and driven
''' through its controls' events.
''' </summary>
Public Class ChatToolsTests
    Inherits AnnAndBob
    Private _chat As PrivoRio.ChatMaster
    Private ReadOnly _bobUser As OM.User.LUser

    Public Sub New()
        Modcommon.TEMP_PATH = _sv.Dir
        Modcommon.CHATLOG_SAVE = True
        Modcommon.ENABLE_BUZZ = True
        Modcommon.DEFAULTVIEW = False
        Modcommon.WINDOW_VIEW = WindowViewType.Popup
        Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
        Modcommon.ICHAT_DESIGN = New PrivoRio.BubbleChatView()
        _bobUser = New OM.User.LUser With {.UserId = _bob.UserId, .Name = "BOB", .Key = BobJid.Bare, .JKey = BobJid, .UserStatus = OM.User.UserStatus.Online}
        OM.User.UserCollection.Add(_bobUser.UserId, _bobUser)
        OM.User.UserCollection.Add(_ann.UserId, New OM.User.LUser With {.UserId = _ann.UserId, .Name = "ANN", .Key = _ann.UserId & "@test.local", .JKey = New Jid(_ann.UserId & "@test.local"), .UserStatus = OM.User.UserStatus.Online})
        Dim users As New PrivoRio.UserHost()
    End Sub

    ''' <summary>ann opens the chat with bob as the contact list does, on the test's own thread, whose queue BobGot pumps.</summary>
    Private Sub OpenChat()
        _chat = Modcommon.ICHAT_TABS.OpenChatWindow(_bobUser)
        Application.DoEvents()
    End Sub

    Private ReadOnly Property BobJid As Jid
        Get
            Return New Jid(_bob.UserId & "@test.local")
        End Get
    End Property

    ''' <summary>True once bob has received an element whose text holds s (the window's queue is pumped meanwhile).</summary>
    Private Function BobGot(s As String) As Boolean
        Return FirstReceived(Of Element)(_atBob, Function(el) el.ToString().Contains(s), AddressOf Application.DoEvents) IsNot Nothing
    End Function

    ''' <summary>Raises a control's event as the user's input does (its protected On… method).</summary>
    Private Shared Sub Raise(c As Control, onMethod As String, e As EventArgs)
        c.GetType().GetMethod(onMethod, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    <Fact>
    Public Sub TheBuzzIconSendsABuzzToTheOtherUser()
        OpenChat()
        Raise(_chat.picBuzz, "OnClick", EventArgs.Empty)

        Assert.True(BobGot("buzz=""1"""))
    End Sub

    <Fact>
    Public Sub TheFileIconsMenuReachesTheDrivePicker()
        OpenChat()
        Raise(_chat.picFileSend, "OnClick", EventArgs.Empty)
        Assert.True(_chat.mnuFiles.Visible)

        _chat.mnuOutputDrive.PerformClick()

        Assert.Contains(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is PrivoRio.DriveFilesChooser)
    End Sub

    <Fact>
    Public Sub APresetPickedFromThePresetIconsMenuReachesTheOtherUser()
        OpenChat()
        Modcommon.OMDB.AddPresetMessages({New OM.OMDB.DTO.PresetMessage With {.PresetMsg = "On my way", .ShortcutKey = "Ctrl+1", .InstantSend = "Yes"}})
        Modcommon.CHAT_PRESET_MESSAGES = Nothing

        Raise(_chat.picPresetMessage, "OnClick", EventArgs.Empty)
        _chat.mnuPresetMessages.DropDownItems(0).PerformClick()

        Assert.True(BobGot("On my way"))
    End Sub

    <Fact>
    Public Sub AClipSentFromTheClipperReachesTheOtherUserAsAFile()
        OpenChat()
        Raise(_chat.picScreenClipper, "OnClick", EventArgs.Empty)
        Dim editor = Application.OpenForms.OfType(Of OM.Snip.ImageEditor)().Single()
        Assert.Equal(BobJid.Bare, editor.ChatKey)

        editor.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Send").PerformClick()

        Assert.True(BobGot("Screenshot_"))
        Assert.True(editor.IsDisposed)
    End Sub

    <Fact>
    Public Sub HoveringMoreShowsTheMoreIcons()
        OpenChat()
        Raise(_chat.picMore, "OnMouseHover", EventArgs.Empty)

        Assert.True(_chat.pnlMoreIcons.Visible)
        Assert.Contains(_chat.picPoll, _chat.pnlMoreIcons.Controls.Cast(Of Control)())
    End Sub

    <Fact>
    Public Sub BoldPickedOnTheFontIconIsKeptWhenTheStoredSizeIsNotInItsList()
        OpenChat()
        Modcommon.CHAT_FONT_SIZE = "13"
        Modcommon.CHAT_FONT_BOLD = "Normal"
        Dim f As New PrivoRio.frmFont(_chat)
        f.Show()
        Application.DoEvents()

        f.tsbBold.PerformClick()
        ' the popup loses the focus: it saves and closes
        Raise(f, "OnDeactivate", EventArgs.Empty)

        Assert.Equal("Bold", Modcommon.OMDB.GetSettingsValue("ChatFontBold", "", True))
        Assert.Equal("13", Modcommon.OMDB.GetSettingsValue("ChatFontSize", "", True))
    End Sub

    <Fact>
    Public Sub ShowToolbarOnTheToolBarsMenuTogglesAndKeepsTheSetting()
        OpenChat()
        Modcommon.SHOW_TOOLBAR = False
        Assert.Same(_chat.mnuShowToolbars, _chat.pnlChatTool.ContextMenuStrip)

        _chat.mnuShowToolbar.PerformClick()

        Assert.True(_chat.pnlMoreIcons.Visible)
        Assert.True(PrivoRio.UserSettings.GetDefaultMainOptions().ShowToolBar)
    End Sub

    <Fact>
    Public Sub AFileDroppedOnTheWindowGoesToTheOtherUser()
        OpenChat()
        Dim file = Path.Combine(_sv.Dir, "notes.txt")
        IO.File.WriteAllText(file, "agenda")

        Raise(_chat, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))

        Assert.True(BobGot("notes.txt"))
    End Sub

    <Fact>
    Public Sub AFolderAndAFileDroppedWhileFilesAreBlockedAreTypedOnLinesOfTheirOwn()
        OpenChat()
        Dim folder = Path.Combine(_sv.Dir, "minutes")
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(_sv.Dir, "notes.txt")
        IO.File.WriteAllText(file, "agenda")
        Modcommon.FILE_BLOCK = True
        Try
            Raise(_chat, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {folder, file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Application.DoEvents()

            Assert.Equal(folder & vbCrLf & file, _chat.txtSend.Text)
        Finally
            Modcommon.FILE_BLOCK = False
        End Try
    End Sub

    <Fact>
    Public Sub AnAIReplyThatOnlyAsksNotToAnswerLeavesTheMessageBoxEmpty()
        OpenChat()

        _chat.OnOboReplyCompleted(BobJid.Bare, """")

        Assert.Equal("", _chat.txtSend.Text)
    End Sub

    <Fact>
    Public Sub AnImageWithBracesInItsNameDroppedOnTheWindowGoesToTheOtherUser()
        OpenChat()
        Dim file = Path.Combine(_sv.Dir, "plan {draft}.png")
        Using bmp As New Drawing.Bitmap(8, 8)
            bmp.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using

        Raise(_chat, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))

        Assert.True(BobGot("plan {draft}.png"))
    End Sub

    <Fact>
    Public Sub AWindowMovedOffTheScreenKeepsItsPlaceAndIsBroughtBackWhenShown()
        OpenChat()
        _chat.Left = SystemInformation.VirtualScreen.Width + 100
        Raise(_chat, "OnResizeEnd", EventArgs.Empty)
        Assert.Equal(CStr(_chat.Left), Modcommon.OMDB.GetSettingsValue("ChatLeft", "", True))

        _chat.Hide()
        _chat.Show()

        Assert.True(_chat.Right <= SystemInformation.VirtualScreen.Width)
    End Sub

    <Fact>
    Public Sub TheDesktopIconOpensTheScreenShareChoice()
        OpenChat()
        Raise(_chat.picViewDesktop, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))

        Assert.Contains(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is BELREDOR.RDPro.frmRDProOption)
    End Sub

    <Fact>
    Public Sub ADragOverTheChatTabsHoldsTheChatArea()
        OpenChat()
        Dim page As New PrivoRio.ChatScriptHelper(_chat)

        page.DragEnterNavChatTab()

        Assert.False(_chat.pnlReceive.Enabled)
    End Sub

    <Fact>
    Public Sub ANameTypedRightBeforeAQuotedRoomNameStaysApartFromIt()
        Assert.Equal({"@", "bob", """Sales team"""}, PrivoRio.ChatCommandFunc.ConvertToArray("@bob""Sales team"""))
    End Sub

    Public Overrides Sub Dispose()
        Try
            _chat?.Close()
        Catch
        End Try
        MyBase.Dispose()
        Modcommon.DEFAULTVIEW = True
        Modcommon.WINDOW_VIEW = WindowViewType.Tabbed
    End Sub

End Class
