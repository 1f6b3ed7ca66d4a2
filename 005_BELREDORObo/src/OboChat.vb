Option Strict On

Imports OM.Common
Imports mshtml

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class OboChat
    Inherits OM.Plugin.Details

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sits in Finally so the base form is disposed even if disposing the component list
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(OboChat))
        Me.pnlSendContainer = New System.Windows.Forms.Panel()
        Me.lblAttach = New System.Windows.Forms.Label()
        Me.lblHelp = New System.Windows.Forms.Label()
        Me.lblStop = New System.Windows.Forms.Label()
        Me.txtSend = New OM.Common.UndoTextBox()
        Me.pnlItems = New System.Windows.Forms.Panel()
        Me.btnRemoveFile = New System.Windows.Forms.Button()
        Me.lblFileName = New System.Windows.Forms.Label()
        Me.picPreview = New System.Windows.Forms.PictureBox()
        Me.mnuChatReceive = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyReceive = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.webChat = New OM.Common.WebBrowserEx()
        Me.SplitterEX1 = New OM.Common.SplitterEX()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlSendContainer.SuspendLayout()
        Me.mnuChatReceive.SuspendLayout()
        Me.SuspendLayout()
        '
        'Titlebar
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(619, 25)
        Me.lblMin.Location = New System.Drawing.Point(659, 0)
        Me.lblMax.Location = New System.Drawing.Point(684, 0)
        Me.lblOMicon.Image = My.Resources.obo_22
        Me.lblClose.Location = New System.Drawing.Point(709, 0)
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(759, 25)
        '
        'pnlSendContainer
        '
        Me.pnlSendContainer.Controls.Add(Me.lblAttach)
        Me.pnlSendContainer.Controls.Add(Me.lblHelp)
        Me.pnlSendContainer.Controls.Add(Me.lblStop)
        Me.pnlSendContainer.Controls.Add(Me.txtSend)
        Me.pnlSendContainer.Controls.Add(Me.pnlItems)
        Me.pnlSendContainer.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlSendContainer.Location = New System.Drawing.Point(5, 379)
        Me.pnlSendContainer.Name = "pnlSendContainer"
        Me.pnlSendContainer.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.pnlSendContainer.Size = New System.Drawing.Size(759, 99)
        Me.pnlSendContainer.TabIndex = 3
        '
        'lblStop
        '
        Me.lblStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStop.BackColor = System.Drawing.Color.Transparent
        Me.lblStop.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblStop.Image = CType(resources.GetObject("lblStop.Image"), System.Drawing.Image)
        Me.lblStop.Location = New System.Drawing.Point(719, 62)
        Me.lblStop.Name = "lblStop"
        Me.lblStop.Size = New System.Drawing.Size(32, 32)
        Me.lblStop.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.lblStop, "Stop")
        Me.lblStop.Visible = False
        '
        'lblAttach
        '
        Me.lblAttach.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblAttach.BackColor = System.Drawing.Color.Transparent
        Me.lblAttach.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAttach.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAttach.ForeColor = System.Drawing.Color.FromArgb(CType(CType(130, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(130, Byte), Integer))
        Me.lblAttach.Location = New System.Drawing.Point(5, 62)
        Me.lblAttach.Name = "lblAttach"
        Me.lblAttach.Size = New System.Drawing.Size(32, 32)
        Me.lblAttach.TabIndex = 21
        Me.lblAttach.Text = "+"
        Me.lblAttach.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblAttach.Visible = False
        Me.ToolTip1.SetToolTip(Me.lblAttach, "Attach File")
        '
        'lblHelp
        '
        Me.lblHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHelp.BackColor = System.Drawing.Color.Transparent
        Me.lblHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblHelp.Font = New System.Drawing.Font("Segoe UI", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHelp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(130, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(130, Byte), Integer))
        Me.lblHelp.Location = New System.Drawing.Point(719, 62)
        Me.lblHelp.Name = "lblHelp"
        Me.lblHelp.Size = New System.Drawing.Size(32, 32)
        Me.lblHelp.TabIndex = 22
        Me.lblHelp.Text = "?"
        Me.lblHelp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblHelp.Visible = False
        Me.ToolTip1.SetToolTip(Me.lblHelp, "Examples")
        '
        'txtSend
        '
        Me.txtSend.BackColor = System.Drawing.Color.White
        Me.txtSend.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSend.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSend.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.txtSend.Location = New System.Drawing.Point(5, 35)
        Me.txtSend.MaxLength = 0
        Me.txtSend.Multiline = True
        Me.txtSend.Name = "txtSend"
        Me.txtSend.Size = New System.Drawing.Size(749, 59)
        Me.txtSend.TabIndex = 1
        '
        'pnlItems
        '
        Me.pnlItems.BackColor = System.Drawing.Color.White
        Me.pnlItems.Controls.Add(Me.btnRemoveFile)
        Me.pnlItems.Controls.Add(Me.lblFileName)
        Me.pnlItems.Controls.Add(Me.picPreview)
        Me.pnlItems.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlItems.Location = New System.Drawing.Point(5, 0)
        Me.pnlItems.Name = "pnlItems"
        Me.pnlItems.Padding = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.pnlItems.Size = New System.Drawing.Size(749, 35)
        Me.pnlItems.TabIndex = 20
        Me.pnlItems.Visible = False
        '
        'btnRemoveFile
        '
        Me.btnRemoveFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveFile.FlatAppearance.BorderSize = 0
        Me.btnRemoveFile.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRemoveFile.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemoveFile.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(60, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.btnRemoveFile.Location = New System.Drawing.Point(725, 5)
        Me.btnRemoveFile.Name = "btnRemoveFile"
        Me.btnRemoveFile.Size = New System.Drawing.Size(22, 22)
        Me.btnRemoveFile.TabIndex = 2
        Me.btnRemoveFile.Text = "X"
        Me.btnRemoveFile.UseVisualStyleBackColor = True
        '
        'lblFileName
        '
        Me.lblFileName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFileName.AutoEllipsis = True
        Me.lblFileName.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.lblFileName.Location = New System.Drawing.Point(30, 8)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(690, 18)
        Me.lblFileName.TabIndex = 1
        '
        'picPreview
        '
        Me.picPreview.Location = New System.Drawing.Point(4, 7)
        Me.picPreview.Name = "picPreview"
        Me.picPreview.Size = New System.Drawing.Size(24, 24)
        Me.picPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picPreview.TabIndex = 0
        Me.picPreview.TabStop = False
        '
        'mnuChatReceive
        '
        Me.mnuChatReceive.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyReceive, Me.mnuClearHistory})
        Me.mnuChatReceive.Name = "mnuChatSend"
        Me.mnuChatReceive.Size = New System.Drawing.Size(153, 70)
        '
        'mnuCopyReceive
        '
        Me.mnuCopyReceive.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyReceive.Name = "mnuCopyReceive"
        Me.mnuCopyReceive.Size = New System.Drawing.Size(152, 22)
        Me.mnuCopyReceive.Text = "Copy"
        '
        'mnuClearHistory
        '
        Me.mnuClearHistory.Name = "mnuClearHistory"
        Me.mnuClearHistory.Size = New System.Drawing.Size(152, 22)
        Me.mnuClearHistory.Text = "Clear History"
        Me.mnuClearHistory.Visible = False
        '
        'webChat
        '
        Me.webChat.AllowWebBrowserDrop = False
        Me.webChat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webChat.IsWebBrowserContextMenuEnabled = False
        Me.webChat.Location = New System.Drawing.Point(5, 25)
        Me.webChat.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webChat.Name = "webChat"
        Me.webChat.ScriptErrorsSuppressed = True
        Me.webChat.Size = New System.Drawing.Size(759, 349)
        Me.webChat.TabIndex = 2
        '
        'SplitterEX1
        '
        Me.SplitterEX1.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.SplitterEX1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SplitterEX1.Location = New System.Drawing.Point(5, 374)
        Me.SplitterEX1.MainColor = System.Drawing.Color.White
        Me.SplitterEX1.Margin = New System.Windows.Forms.Padding(0)
        Me.SplitterEX1.MinExtra = 50
        Me.SplitterEX1.MinSize = 99
        Me.SplitterEX1.Name = "SplitterEX1"
        Me.SplitterEX1.NoTemplateFile = True
        Me.SplitterEX1.Size = New System.Drawing.Size(759, 5)
        Me.SplitterEX1.TabIndex = 11
        Me.SplitterEX1.TabStop = False
        '
        'OboChat
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(769, 483)
        Me.Controls.Add(Me.webChat)
        Me.Controls.Add(Me.SplitterEX1)
        Me.Controls.Add(Me.pnlSendContainer)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "OboChat"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Obo"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlSendContainer, 0)
        Me.Controls.SetChildIndex(Me.SplitterEX1, 0)
        Me.Controls.SetChildIndex(Me.webChat, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlSendContainer.ResumeLayout(False)
        Me.pnlSendContainer.PerformLayout()
        Me.mnuChatReceive.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' WithEvents lets Handles clauses subscribe to these controls' events.
    ''' </summary>
    Friend WithEvents webChat As OM.Common.WebBrowserEx
    Friend WithEvents pnlSendContainer As System.Windows.Forms.Panel
    Public WithEvents SplitterEX1 As OM.Common.SplitterEX
    Friend WithEvents txtSend As OM.Common.UndoTextBox
    Friend WithEvents mnuChatReceive As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopyReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearHistory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblStop As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents pnlItems As System.Windows.Forms.Panel
    Friend WithEvents lblAttach As System.Windows.Forms.Label
    Friend WithEvents lblHelp As System.Windows.Forms.Label
    Friend WithEvents btnRemoveFile As System.Windows.Forms.Button
    Friend WithEvents lblFileName As System.Windows.Forms.Label
    Friend WithEvents picPreview As System.Windows.Forms.PictureBox

#Region "Fields"
    Private _chatProvider As IChatProvider
    ''' <summary>
    ''' Field initialisers run before the constructor body, so this helper receives the form before
    ''' InitializeComponent has created any controls.
    ''' </summary>
    Private _oboScript As New OboScriptHelper(Me)
    Private _htmlDocument As IHTMLDocument2
    Private _canSend As Boolean
    Private _isDoubleClicked As Boolean
    Private _doubleClickTime As DateTime
    Private _mousePosition As Point
    Private _activeElement As HtmlElement
    Private _prevName As String
    Private _prevDate As DateTime
    Private _historyFromDate As DateTime
    Private _historyFirstMessageID As String
    Private _isInitialEmptyChat As Boolean
    Private _historyLatestMessageID As String
    Private _historyLatestMessageDate As New Date(1900, 1, 1)
    Private _noOfMessage As Int16 = 10
    Private _scrollTop As Long
    Private _message As String
    Private _streamMessageID As String
    Private _aichatId As Long
    Private _chatName As String
    Private _customFormIcon As Icon
    Public IsMoreSearch As Boolean
    Public Agent As String = String.Empty
    Private _agents As New List(Of String)
    Private _selFileDetails As String
    Private _attachedFilePath As String = String.Empty
    Private _agentPopup As AgentSuggestPopup
    Private _suppressAgentSuggest As Boolean
    Private _suggestMode As Integer
    Private _mentionStart As Integer = -1
    Private _userPhotoCache As New Dictionary(Of Long, Image)
    Private Const MENTION_MAX_USERS As Integer = 50
#End Region

    ''' <summary>
    ''' Stays 0 for the Obo chat and for any key whose group part does not parse as a Long.
    ''' </summary>
    Public ReadOnly Property AIChatID As Long
        Get
            Return _aichatId
        End Get
    End Property

    Public Sub New()
        ' With no key given, the window opens as the Obo chat.
        MyClass.New(ModCommon.OBO_KEY)
    End Sub

    ''' <summary>
    ''' Builds the controls, takes the icon, plugin name and AI chat ID from chatKey, then applies
    ''' buffering and the background colour. It never calls SetProvider, so no chat provider is
    ''' chosen here.
    ''' </summary>
    Public Sub New(chatKey As String)
        InitializeComponent()
        ' Key is set first because SetTabImage reads it to pick the icon and, for other chats, to
        ' parse _aichatId.
        Key = chatKey
        SetTabImage()

        ' Buffering runs after InitializeComponent, so the controls exist on the form when it is
        ' passed Me.
        DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        SetBGColor()
    End Sub

    ''' <summary>
    ''' Chooses how messages are sent. The Obo key gets the "socket" provider, any other key gets a
    ''' provider built from its stored AIChat record, and "api" is the fallback. It reads _aichatId,
    ''' so it only picks correctly after SetTabImage has run.
    ''' </summary>
    Private Sub SetProvider()
        Try
            ' This is an exact, case-sensitive match against OBO_KEY, a different test from the
            ' IsOboChat call in SetTabImage. A Nothing Key throws here and ends in the Catch
            ' below.
            If Key.Equals(ModCommon.OBO_KEY) Then ' obo chat - calls the socket directly
                _chatProvider = ChatProviderFactory.CreateProvider("socket")


            Else
                Dim objAIChat As OM.OMDB.DTO.AIChat = Nothing

                ' No lookup without a database or a positive ID, so objAIChat then stays Nothing.
                If DBHelper.OMDB IsNot Nothing AndAlso _aichatId > 0 Then
                    objAIChat = DBHelper.OMDB.GetAIChat(_aichatId)


                End If

                If objAIChat IsNot Nothing Then ' AI Chat
                    _chatProvider = ChatProviderFactory.CreateProvider(objAIChat)


                Else ' default AI chat
                    ' Reached when the database is missing, the ID is not positive, or GetAIChat
                    ' returns Nothing.
                    _chatProvider = ChatProviderFactory.CreateProvider("api")


                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so _chatProvider keeps its earlier value, which
            ' is Nothing on the first call.
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each branch sets TabImage and TabImageName as a matching pair. Only the Obo branch sets
    ''' _chatName, so other chats keep Nothing there.
    ''' </summary>
    Private Sub SetTabImage()
        If OM.Plugin.Func.IsOboChat(Key) = True Then
            TabImage = My.Resources.obo_36
            TabImageName = "obo_36.png"
            _chatName = "Obo"
        Else
            TabImage = My.Resources.ai_36
            TabImageName = "ai_36.png"
            ' A failed parse sets _aichatId to 0, so SetProvider skips the database lookup and
            ' falls back to the "api" provider.
            Long.TryParse(OM.Plugin.Func.GetKeyFromPluginGroupChatKey("Obo", Key), _aichatId)
        End If
        ' PluginName is "Obo" for every chat, AI chats included, unlike the tab image.
        PluginName = "Obo"
    End Sub

    ''' <summary>
    ''' Text is assigned before the host call, so the form caption changes even if ChangeTabTitle
    ''' throws. That exception, or one from a missing PLUGIN_HOST, is only logged. Key is passed
    ''' both as the first argument and again as the third.
    ''' </summary>
    Private Sub UpdateTabName(aiChatName As String)
        Try
            Text = aiChatName
            ModCommon.PLUGIN_HOST.ChangeTabTitle(Key, Text, Key, Me)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
