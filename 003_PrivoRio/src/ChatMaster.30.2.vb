' Part of the ChatMaster chat window class, this file provides a menu item that shows a value in
' its caption and detaches its click handler on disposal, plus a teardown routine for the error
' timer. It also finds the most recent message sent by another user by reading the chat page's
' HTML from the bottom up. Other handlers read the shared keys CHAT_KEY and CLOSECHAT_KEY to look
' up a chat argument. One switches the page's filter menu through script, and another consumes the
' closed-chat key to open a user's profile.
Imports System.Data.Entity.SqlServer
Imports System.ComponentModel
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Management
Imports OM
Imports OM.CommonModule.OriginalPasteMessage
Imports OM.DragDrop
Imports OM.RD1
Imports OM.OMDB
Imports OM.Packet
Imports OM.Plugin
Imports OM.ProtoBuf
Imports OM.User
Imports OM.UserActions
Imports OM.Common
Imports OM.ChatStyle
Imports OM.ChatCommands
Imports Microsoft.VisualBasic.PowerPacks

Imports NAudio.CoreAudioApi
Imports OM.Client
Imports System.Timers
Imports Newtonsoft.Json
Imports OM.TokenType

Partial Public Class ChatMaster
    Inherits Plugin.Details

    ''' <summary>
    ''' Menu item whose Tag holds value and whose caption appends it in parentheses, so value "5"
    ''' with text "Delay" shows "Delay (5)"; the localized "Preset Settings" text is shown bare.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        ''' <summary>
        ''' Kept so Dispose can remove exactly the delegate that the constructor attached.
        ''' </summary>
        Private _handler As EventHandler

        Public Sub New(ByVal value As String, ByVal text As String, ByVal instant As String, ByVal handler As EventHandler)
            If text.Equals(ChangeLanguageForText("Preset Settings")) Then
                Me.Text = text
            Else
                Me.Text = text & " (" & value & ")"
            End If
            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            _handler = handler
            AddHandler Me.Click, handler
        End Sub

        ''' <summary>
        ''' Base disposal runs first, then the stored click handler is detached so the item no
        ''' longer holds the caller's delegate.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            RemoveHandler Me.Click, _handler
        End Sub
    End Class

    Public Delegate Sub LoadUsersEventHandler()
    Public Delegate Sub NotificationMessageEventHandler(ByVal xArg As ExtendsChatArgs, ByVal message As String)
    Public Delegate Sub PMessageEventHandler(ByVal m As OM.Packet.protocol.client.Message)
    Public Delegate Sub SetStyleSheetEventHandler(ByVal wBrowser As WebBrowser)

#Region "Chat Log Declaration"

    ''' <summary>
    ''' Groups a date range, a month count and a chat key so they travel as one object.
    ''' </summary>
    Private Class ChatLogArg
        Public StartDate As DateTime
        Public EndDate As DateTime
        Public Months As Integer
        Public ChatKey As String
    End Class
#End Region

    ''' <summary>
    ''' Returns at once if the timer is already Nothing, so repeated calls are harmless; any
    ''' exception during teardown is swallowed.
    ''' </summary>
    Private Sub StopOboErrorTimer()
        Try
            If _oboErrorTimer Is Nothing Then
                Exit Sub
            End If

            _oboErrorTimer.Stop()
            _oboErrorTimer.Enabled = False
            RemoveHandler _oboErrorTimer.Elapsed, AddressOf ThreadOboErrorTimerElapsed
            ' Clearing the field makes the next call take the early exit above.
            _oboErrorTimer = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the content of the latest message not written by the current user, or an empty
    ''' string if none qualifies or an error is logged.
    ''' </summary>
    Private Function GetLastReceiverMessage() As String
        Try
            Dim sarg = GetExtendsArg()
            ' The div class is the message CSS with the "message " prefix stripped; it is used
            ' both to count and to index the message elements.
            Dim chatStr As String = ICHAT_DESIGN.GetMessageCSS("").Replace("message ", "").Trim()
            Dim count = ICHAT_TABS.GetClassNameDivCount(Me, sarg, chatStr)
            Dim message As String = String.Empty
            Dim element As HtmlElement = Nothing
            ' Walks from the last element down, so the first match is the newest message; a count
            ' of zero skips the loop and yields empty.
            For n = count - 1 To 0 Step -1
                element = ICHAT_TABS.GetClassNameDivElementByIndex(Me, sarg, chatStr, n)
                If element Is Nothing Then Continue For
                Dim classname As String = element.GetAttribute("classname").ToLower
                If classname.Equals("status") Then Continue For
                Dim dt = element.GetAttribute("tm")
                Dim uid = element.GetAttribute("un")
                sarg.IsEditFile = False
                ' Messages whose unescaped "un" attribute equals the client's display name are the
                ' user's own and are skipped.
                If DecodeEscapeSingleQuotes(uid).Equals(Client().Displayname) Then Continue For
                Dim innerhtml = element.InnerHtml
                If RegexHelper.IsWorkflowMessage(innerhtml) Then Continue For
                ' Workflow messages and file-link messages are passed over because they carry no
                ' plain text to return.
                If innerhtml.Contains("window.external.OpenReceivedFile") OrElse innerhtml.Contains("window.external.OpenOrDownloadFile") Then Continue For
                Dim sarg1 = GetSelectMessageDetails(element, False)
                ' If the details cannot be read, the search stops instead of falling back to older
                ' messages.
                If sarg1 Is Nothing Then Exit For
                Return sarg1.Content
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

        Return String.Empty
    End Function

#Region "Chat filter tab"
    ''' <summary>
    ''' Acts only on args flagged as filter-file tabs and selects the matching menu entry by calling
    ''' the page script with the arg's key.
    ''' </summary>
    Public Sub SwitchToChatFilterTab(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            If Not xArg.IsFilterFileTab Then Exit Sub

            webChat.Document.InvokeScript("selectchatfiltermenubykey", {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub picChatTab_Click(sender As Object, e As EventArgs) Handles picChatTab.Click
        Try
            Dim sarg = ICHAT_TABS.GetExtendsArg(CHAT_KEY)
            If sarg Is Nothing Then Exit Sub
            SwitchToChatFilterTab(sarg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Treats CLOSECHAT_KEY as single-use and clears it even when no arg or user is found; the
    ''' profile opens only when the user lookup succeeds.
    ''' </summary>
    Private Sub mnuViewProfile_Click(sender As Object, e As EventArgs)
        Try
            Dim sarg = ICHAT_TABS.GetExtendsArg(CLOSECHAT_KEY)
            Dim us As LUser
            If sarg IsNot Nothing Then
                us = UserCollection.GetUser(UserID(sarg.Key))
            End If
            CLOSECHAT_KEY = String.Empty
            If us IsNot Nothing Then OpenUserProperties(us)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
