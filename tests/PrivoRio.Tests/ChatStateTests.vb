Imports System.IO
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports Application = System.Windows.Forms.Application
Imports KeyEventArgs = System.Windows.Forms.KeyEventArgs
Imports Keys = System.Windows.Forms.Keys
Imports Xunit

''' <summary>
''' A chat window's jobs between two users signed in on the chat server stand-in, ann being the program's own
''' user with bob's chat open: buzz, typing state, the alert on a status change, change password.
''' </summary>
Public Class ChatStateTests
    Inherits AnnAndBob

    Public Sub New()
        Modcommon.ICHAT_TABS = New PrivoRio.BrowserChatTabs()
        ' Ann's roster fills the users list, as the main window hands it on after sign-in.
        Dim roster As IQ = Nothing
        AddHandler _ann.OnRoster, Sub(s, iq) roster = iq
        _ann.RequestRoster(False)
        Assert.True(WaitFor(Function() roster IsNot Nothing))
        PrivoRio.Actions.ProcessRoster(_ann, roster)
        ExClient.Init(_ann)
        ExClient.Signout = False
    End Sub

    Private ReadOnly Property Bob As OM.User.LUser
        Get
            Return DirectCast(OM.User.UserCollection.GetUser(_bob.UserId), OM.User.LUser)
        End Get
    End Property

    ''' <summary>Bob's chat as the users list opens it; ann stays the signed-in client (the main window, loaded with it, makes a client of its own).</summary>
    Private Function OpenBobsChat() As PrivoRio.ChatMaster
        Dim tabs = DirectCast(Modcommon.ICHAT_TABS, PrivoRio.BrowserChatTabs)
        tabs.OpenChatWindow(Bob, Nothing, True, False, False, True, False, False, False)
        ExClient.Init(_ann)
        Return tabs.GetChatForm(Bob.Key)
    End Function

    Private Function AtBob(cond As Func(Of Message, Boolean)) As Message
        Return FirstReceived(_atBob, cond)
    End Function

    <Fact>
    Public Sub SlashBInAChatBuzzesTheOtherSide()
        OpenBobsChat()
        PrivoRio.SystemCommands.Init()

        Assert.True(CommandService.ProcessChatCommand(Bob.Key, "/b"))

        Dim buzz = AtBob(Function(m) m.HasAttribute("buzz"))
        Assert.NotNull(buzz)
        Assert.Equal("BUZZ!", buzz.Body)
    End Sub

    <Fact>
    Public Sub TypingInAChatTellsTheOtherSideAndTheirTypingShowsInIt()
        Dim chat = OpenBobsChat()

        ' A key typed in the send box goes to bob as a message without a body.
        GetType(PrivoRio.ChatMaster).GetMethod("txtsend_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(chat, {chat.txtSend, New KeyEventArgs(Keys.H)})
        Dim notice = AtBob(Function(m) m.Body Is Nothing)
        Assert.NotNull(notice)
        Assert.Equal(MessageType.chat, notice.Type)

        ' Bob's such message shows in the chat as his typing.
        PrivoRio.ChatMaster.ReceiveMessage(New Message With {.Type = MessageType.chat, .From = New Jid(Bob.Key & "/pc"), .To = New Jid(_ann.UserId & "@test.local")})
        Assert.True(WaitFor(Function()
                                Application.DoEvents()
                                Return chat.lblChatStatus.Text = "BOB is typing message"
                            End Function))
    End Sub

    <Fact>
    Public Sub ATypingNoticeTellsTheOtherSideTheState()
        Dim chat = OpenBobsChat()

        GetType(PrivoRio.ChatMaster).GetMethod("txtsend_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(chat, {chat.txtSend, New KeyEventArgs(Keys.H)})

        Dim notice = AtBob(Function(m) m.Body Is Nothing)
        Assert.Equal(OM.Packet.protocol.advanced.chatstates.Chatstate.typing, notice.Chatstate)
    End Sub

    <Fact>
    Public Sub SlashAAlertsOnceOnTheUsersNextStatusChange()
        OpenBobsChat()
        PrivoRio.SystemCommands.Init()
        Assert.True(CommandService.ProcessChatCommand(Bob.Key, "/a"))
        Assert.True(PrivoRio.AlertUserStatusChange.CheckUserExists(Bob.UserId))

        ' Bob steps away; his presence comes to ann as the main window hands it on.
        Dim away As Presence = Nothing
        AddHandler _ann.OnPresence, Sub(s, p) If p.From.Bare = Bob.Key AndAlso p.Show = ShowType.away Then away = p
        _bob.Send(New Presence(ShowType.away, ""))
        Assert.True(WaitFor(Function() away IsNot Nothing))
        PrivoRio.Actions.ProcessPresence(_ann, away)

        Assert.Equal(OM.User.UserStatus.Away, Bob.UserStatus)
        Assert.False(PrivoRio.AlertUserStatusChange.CheckUserExists(Bob.UserId))
    End Sub

    <Fact>
    Public Sub AChangedPasswordIsTheOneTheServerSignsInWith()
        Dim frm As New PrivoRio.ChangePassword()
        frm.Show()
        frm.txtOldPassword.TBox.Text = "annpw"
        frm.txtNewPassword.TBox.Text = "n3w-pw"
        frm.txtConfirmPassword.TBox.Text = "n3w-pw"
        frm.GetType().GetMethod("lblOkPassword_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {Nothing, EventArgs.Empty})

        Assert.True(WaitFor(Function() _sv.Repo.GetUserByLoginName("ann").Password = _sv.Repo.SaltMd5AddSecret("n3w-pw")))
        ' The server's answer closes the dialog and signs out, to sign in again with the new password.
        Assert.True(WaitFor(Function()
                                Application.DoEvents()
                                Return frm.IsDisposed AndAlso ExClient.Signout
                            End Function))
    End Sub

End Class
