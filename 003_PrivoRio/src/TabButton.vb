' Builds one tab of the chat tab strip: a photo, a name line and a message or status line with
' close, history and acknowledgement icons, plus the history and close context menus. Activation
' starts from a click, which calls ChangeToActiveTab, then ShowAsActiveTab, then ChangeActiveTab;
' that last step demotes every other active tab and moves the visible window of tabs in the shared
' container frmMain.TabCon. A press-and-move in Tabbed view drags the tab through that same
' container, which carries the tab's key in _dragkey. lblMsg.Tag holds an "N" or "M" marker that
' ChangeActiveTab, ChangeUsernameOrange and ChangeChatStatus read and reset. The history menu
' items here mirror the checked items of the chat form found by Chatkey.
Imports System.Drawing.Drawing2D
Imports OM.User
Imports OM.Common
Imports PrivoRio.Common
Imports PrivoRio.Internals.FileExchange

Public Class TabButton

	Friend WithEvents lblPhoto As System.Windows.Forms.Label
	Friend WithEvents lblUserName As System.Windows.Forms.Label
	Friend WithEvents lblMsg As System.Windows.Forms.Label
	Friend WithEvents lblClose As System.Windows.Forms.Label
	Friend WithEvents lblChatHistory As System.Windows.Forms.Label
	Friend WithEvents lblAcknowledgement As System.Windows.Forms.Label

	Friend WithEvents pnlmsg As PanelEx
	Friend WithEvents pnlusername As PanelEx
	''' <summary>
	''' Set on mouse down and cleared on mouse up, click or right-click; tab_MouseMove starts a drag
	''' only while it is True.
	''' </summary>
	Private _MouseIsDown As Boolean = False

	''' <summary>
	''' Background used for inactive tabs in the non-tabbed view and for the demoted chat form in
	''' ChangeActiveTab.
	''' </summary>
	Private _chatBackColor As Color = ColorTranslator.FromHtml("#fdfafa")

	Private _ActiveTab As Boolean
	''' <summary>
	''' Key of the chat this tab shows; a key containing "conference" selects the group-chat paths
	''' throughout the class.
	''' </summary>
	Public Chatkey As String
	''' <summary>
	''' Last history menu item this tab checked, so CheckedMenu can uncheck it before checking
	''' another.
	''' </summary>
	Private _mnu As ToolStripMenuItem
	''' <summary>
	''' Pointer position at mouse down, in the coordinates of the control that raised the event; the
	''' drag threshold in tab_MouseMove measures from it.
	''' </summary>
	Private _startpoint As Point
	''' <summary>
	''' Created on the first hover and shared by the history and acknowledgement icons.
	''' </summary>
	Private _tolTip As ToolTip
	''' <summary>
	''' Frees the icon handle that Bitmap.GetHicon creates for the drag cursor; disposing the bitmap
	''' does not release it.
	''' </summary>
	Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean


	Public Property ActiveTab() As Boolean
		Get
			Return _ActiveTab
		End Get
		Set(value As Boolean)
			_ActiveTab = value
		End Set
	End Property

	Sub New()
		' Turns on double-buffered user painting so the custom borders drawn in TabButton_Paint do
		' not flicker.
		SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
		' Layout stays suspended while the child controls are created, docked and added, and
		' resumes once at the end of the constructor.
		SuspendLayout()
		InitializeComponent()
		DoubleBuffered = True
		Me.lblPhoto = New System.Windows.Forms.Label()
		Me.lblUserName = New System.Windows.Forms.Label()
		Me.lblMsg = New System.Windows.Forms.Label()
		Me.lblClose = New System.Windows.Forms.Label()
		Me.lblChatHistory = New System.Windows.Forms.Label()
		Me.lblAcknowledgement = New System.Windows.Forms.Label()
		Me.pnlmsg = New PanelEx()
		Me.pnlusername = New PanelEx()

		' pnlusername fills the space left over; the order of the Controls.Add calls below decides
		' which docked control gets its space first, so reordering them changes the layout.
		pnlusername.BackColor = Color.White
		pnlusername.Dock = DockStyle.Fill
		pnlusername.Controls.Add(lblUserName)
		pnlusername.Controls.Add(lblClose)
		pnlusername.Size = New Size(15, 26)

		pnlmsg.BackColor = Color.White
		pnlmsg.Dock = DockStyle.Bottom
		pnlmsg.Controls.Add(lblMsg)
		pnlmsg.Controls.Add(lblChatHistory)
		pnlmsg.Controls.Add(lblAcknowledgement)
		' Only the height matters under Dock Bottom: the message line is 18 px tall.
		pnlmsg.Size = New Size(15, 18)

		lblPhoto.Dock = DockStyle.Left
		lblPhoto.Size = New Size(39, 69)
		lblPhoto.BackColor = Color.White

		lblUserName.Dock = DockStyle.Fill
		lblUserName.Font = New Font("Segoe UI", 10.75, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		lblUserName.Location = New System.Drawing.Point(0, 0)
		lblUserName.Size = New System.Drawing.Size(23, 23)
		lblUserName.AutoEllipsis = True
		lblUserName.ForeColor = ColorTranslator.FromHtml("#373738")
		lblUserName.BackColor = Color.Transparent
		lblUserName.TextAlign = ContentAlignment.TopLeft
		lblUserName.AutoSize = False


		lblMsg.Dock = DockStyle.Fill
		lblMsg.Size = New Size(446, 22)
		lblMsg.AutoEllipsis = True
		lblMsg.ImageAlign = ContentAlignment.MiddleLeft
		lblMsg.TextAlign = ContentAlignment.TopLeft
		lblMsg.ForeColor = ColorTranslator.FromHtml("#8b8b8a")
		lblMsg.BackColor = Color.Transparent
		lblMsg.Font = New Font("Segoe UI", 8, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		' "N" is the resting marker; ChangeActiveTab calls ChangeUsernameOrange only when the
		' marker is "M", and that method sets it back to "N".
		lblMsg.Tag = "N"
		lblMsg.Padding = New Padding(0, 0, 0, 2)

		lblClose.Dock = DockStyle.Right
		lblClose.Size = New Size(12, 20)
		lblClose.ImageAlign = ContentAlignment.TopCenter
		lblClose.BackColor = Color.Transparent
		lblClose.Visible = True

		lblChatHistory.Cursor = Cursors.Hand
		lblChatHistory.Dock = DockStyle.Right
		lblChatHistory.Size = New Size(16, 15)
		lblChatHistory.Image = My.Resources.Resources.history_14
		lblChatHistory.ImageAlign = ContentAlignment.MiddleCenter
		lblChatHistory.BackColor = Color.Transparent
		' The history icon starts hidden; ChangeActiveTabColor and the drag restore show it only
		' for one-to-one chats or for conference tabs named as a chat room.
		lblChatHistory.Visible = False

		lblAcknowledgement.Cursor = Cursors.Hand
		lblAcknowledgement.Dock = DockStyle.Right
		lblAcknowledgement.BringToFront()
		lblAcknowledgement.Size = New Size(20, 20)
		lblAcknowledgement.Image = My.Resources.Resources.ack_icon_orange
		lblAcknowledgement.ImageAlign = ContentAlignment.MiddleCenter
		lblAcknowledgement.Padding = New Padding(0, 0, 3, 0)
		lblAcknowledgement.BackColor = Color.Transparent
		' Hidden until ShowAckIcon finds an unread acknowledgement for Chatkey.
		lblAcknowledgement.Visible = False

		Controls.Add(pnlmsg)
		Controls.Add(pnlusername)
		AllowDrop = False
		Controls.Add(lblPhoto)
		' The 5 px padding is the frame that TabButton_Paint fills; the drag code shrinks it and
		' restores it to the same value.
		Padding = New Padding(5, 5, 5, 5)
		Size = New System.Drawing.Size(146, 48)
		ResumeLayout(False)
	End Sub

#Region "Mouse Event"
	Private _endpoint As Point

	''' <summary>
	''' Activates the tab only if it is not already active, just as lblUserName_Click does.
	''' </summary>
	Private Sub tab_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
		If ActiveTab = False Then
			ChangeToActiveTab()
		End If
	End Sub

	''' <summary>
	''' Clearing the flag on release stops later pointer moves from starting a drag.
	''' </summary>
	Private Sub tab_Mouseup(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp, lblPhoto.MouseUp, lblUserName.MouseUp, lblMsg.MouseUp
		_MouseIsDown = False
	End Sub
	''' <summary>
	''' Records the press point that the drag threshold in tab_MouseMove measures from.
	''' </summary>
	Private Sub tab_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown, lblMsg.MouseDown, lblUserName.MouseDown, lblPhoto.MouseDown
		_MouseIsDown = True
		_startpoint = New Point(e.X, e.Y)
	End Sub
	''' <summary>
	''' Turns a press-and-move into a drag of this tab: it snapshots the tab as the cursor, blanks
	''' the tab, runs the drag, then restores the dropped tab.
	''' </summary>
	Private Sub tab_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove, lblMsg.MouseMove, lblUserName.MouseMove, lblChatHistory.MouseMove, lblPhoto.MouseMove
		Try
			If frmMain.TabCon Is Nothing Then Exit Sub
			' Restores the close glyph that TabButton_MouseLeave clears, so it shows only while
			' the pointer is over the tab.
			If lblClose.Image Is Nothing Then lblClose.Image = My.Resources.closegc
			_endpoint = New Point(e.X, e.Y)
			If WINDOW_VIEW = WindowViewType.Tabbed AndAlso _MouseIsDown AndAlso _startpoint <> _endpoint Then
				' Dead zone: a move of 1 to 4 px on either axis ends the handler. For a press at
				' (10,10), a move to (12,30) exits on X, while (10,30) goes on because X has not
				' changed and Y moved 20.
				If e.X < _startpoint.X AndAlso e.X > _startpoint.X - 5 Then Exit Sub
				If e.X > _startpoint.X AndAlso e.X < _startpoint.X + 5 Then Exit Sub
				If e.Y < _startpoint.Y AndAlso e.Y > _startpoint.Y - 5 Then Exit Sub
				If e.Y > _startpoint.Y AndAlso e.Y < _startpoint.Y + 5 Then Exit Sub

				' The tab is made active first so that the snapshot taken below shows its active
				' colors.
				If ActiveTab = False Then
					ShowAsActiveTab()
				End If

				Dim c As Control = CType(sender, Control)

				Dim hIcon As IntPtr
				' The tab is drawn into a bitmap whose icon handle becomes the drag cursor; hIcon
				' lives beyond the Using block and is freed at the end.
				Using b As New Bitmap(Me.Width, Me.Height)
					Me.DrawToBitmap(b, New Rectangle(Point.Empty, Me.Size))
					hIcon = b.GetHicon
					frmMain.TabCon.Dragcursor = New Cursor(hIcon)
				End Using

				' Every child is hidden so the tab's slot looks empty while it is dragged.
				lblClose.Visible = False
				lblUserName.Visible = False
				lblPhoto.Visible = False
				lblChatHistory.Visible = False
				lblMsg.Visible = False
				lblAcknowledgement.Visible = False

				' The container's drop logic finds the dragged tab through _dragkey and Dragtype.
				frmMain.TabCon._dragkey = Chatkey
				Padding = New Padding(0, 0, 0, 1)
				Margin = New Padding(0, 3, 0, 0)
				frmMain.TabCon.Dragtype = Me.GetType
				' DoDragDrop does not return until the drop ends or is cancelled, so the cursor
				' can be disposed right after it.
				frmMain.TabCon.pnlTabContainer.DoDragDrop(Me, DragDropEffects.Move)
				frmMain.TabCon.Dragcursor.Dispose()
				' After the drop, _dragkey may name a tab that is still blanked; a hidden
				' lblUserName marks it, and its children, colors and padding are restored.
				If frmMain.TabCon._dragkey IsNot Nothing AndAlso frmMain.TabCon.TabButtonsCol.Contains(frmMain.TabCon._dragkey) = True Then
					Dim t As TabButton = frmMain.TabCon.TabButtonsCol.Item(frmMain.TabCon._dragkey)
					If t.lblUserName.Visible = False Then
						t.lblClose.Visible = True
						t.lblUserName.Visible = True
						t.lblPhoto.Visible = True
						' The history icon comes back only for one-to-one chats or for conferences
						' whose name contains the localized "Chat Room".
						If frmMain.TabCon._dragkey.Contains("conference") = False OrElse t.lblUserName.Text.Contains(ChangeLanguageForText("Chat Room")) Then
							If t.lblChatHistory.Visible = False Then
								t.lblChatHistory.Visible = True
							End If
						End If
						If AckUnreadMessageCollection.CheckUserExists(frmMain.TabCon._dragkey) Then
							t.lblAcknowledgement.Visible = True
						End If
						t.lblMsg.Visible = True
						t.SetActiveColor()
						t.Padding = New Padding(5, 5, 5, 5)
					End If

				End If

				' The flag is cleared so the next move does not start a second drag without a new
				' press.
				_MouseIsDown = False
				' Last: user32 is missing under Mono, where this call throws.
				DestroyIcon(hIcon)
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

#End Region

	''' <summary>
	''' Demotes this tab: it hides the history icon, loads the inactive photo variant (last argument
	''' False), applies inactive colors and sets a margin that depends on the view.
	''' </summary>
	Public Sub ChangeInActiveTabColor()
		Try

			ActiveTab = False
			lblChatHistory.Visible = False
			If Chatkey.Contains("conference") = False Then
				Dim l As LUser = UserCollection.GetUser(UserID(Chatkey))
				If l IsNot Nothing Then
					lblPhoto.Image = CropToCircle(GetUserPhoto(l.UserId, l.UserStatus, True, False, False))
				End If
			End If
			If WINDOW_VIEW = WindowViewType.Tabbed Then
				SetInActiveColor()
				' The active tab gets a top margin of 4 in Tabbed view, so the 3 here leaves
				' inactive tabs offset by 1 px.
				Margin = New Padding(0, 3, 0, 0)
			Else
				SetInActiveColor()
				Margin = New Padding(0, 0, 4, 0)
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try

	End Sub

	''' <summary>
	''' Colors must be set before ShowAckIcon runs, because ShowAckIcon reads lblUserName.ForeColor
	''' to choose the icon variant.
	''' </summary>
	Public Sub SetActiveColor()
		SetTabColor("#373738", "#ffffff")
		ShowAckIcon()
	End Sub

	''' <summary>
	''' Shows the acknowledgement icon when Chatkey has unread acknowledgements: the white variant
	''' when the name color's HTML form is "#FFFFFF" and the orange one otherwise. Errors are
	''' swallowed.
	''' </summary>
	Public Sub ShowAckIcon()
		Try
			If String.IsNullOrEmpty(Chatkey) Then Return
			If AckUnreadMessageCollection.CheckUserExists(Chatkey) Then
				If ColorTranslator.ToHtml(Me.lblUserName.ForeColor) = "#FFFFFF" Then

					Me.lblAcknowledgement.Image = My.Resources.ack_icon_white
				Else
					Me.lblAcknowledgement.Image = My.Resources.ack_icon_orange
				End If
				Me.lblAcknowledgement.Visible = True
			Else
				Me.lblAcknowledgement.Visible = False
			End If
		Catch ex As Exception

		End Try
	End Sub
	''' <summary>
	''' The inactive background is "#bcc8d4" in Tabbed view and _chatBackColor in any other view.
	''' </summary>
	Public Sub SetInActiveColor()
		If WINDOW_VIEW = WindowViewType.Tabbed Then
			SetTabColor("#6F6F70", "#bcc8d4")
		Else
			SetTabColor("#6F6F70", ColorTranslator.ToHtml(_chatBackColor))
		End If
		ShowAckIcon()
	End Sub
	Public Sub SetOrangeColor()
		SetTabColor("#ffffff", "#f98c01")
		ShowAckIcon()
	End Sub

	''' <summary>
	''' Sets the text color of the name and message labels and the background of both panels and the
	''' photo; the labels above them are transparent and show that background.
	''' </summary>
	Public Sub SetTabColor(ByVal foreColor As String, ByVal backColor As String)
		lblUserName.ForeColor = ToColor(foreColor)
		lblMsg.ForeColor = ToColor(foreColor)

		pnlusername.BackColor = ToColor(backColor)
		pnlmsg.BackColor = ToColor(backColor)
		lblPhoto.BackColor = ToColor(backColor)
	End Sub
	''' <summary>
	''' Loads the active photo variant, applies active colors and shows the history icon; if the
	''' user cannot be found, the method returns before changing anything.
	''' </summary>
	Public Sub ChangeActiveTabColor()
		Try

			If Chatkey.Contains("conference") = False Then
				Dim l As LUser = UserCollection.GetUser(UserID(Chatkey))
				If l Is Nothing Then Exit Sub
				lblPhoto.Image = CropToCircle(GetUserPhoto(l.UserId, l.UserStatus, True, False, True))
			End If
			SetActiveColor()

			If Chatkey.Contains("conference") = False OrElse lblUserName.Text.Contains(ChangeLanguageForText("Chat Room")) Then
				If lblChatHistory.Visible = False Then
					lblChatHistory.Visible = True
				End If
			End If
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Passes the call on to the chat form and clears the marker; if no chat form exists, the call
	''' throws, the error is logged and the marker stays as it was.
	''' </summary>
	Public Sub ChangeOrangeColorforMessage()
		Try
			CType(GetChatForm(Chatkey), frmChat).ChangeMsgtimeColor()
			lblMsg.Tag = "N"
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Makes this the container's active tab and syncs the user list selection. With more than one
	''' tab it demotes every other active tab and sets ActiveTab; with a single tab both steps are
	''' skipped. When arrange is False it also recolors the demoted chat form and swaps the border
	''' pens of the two chat panels.
	''' </summary>
	Public Sub ChangeActiveTab(Optional ByVal arrange As Boolean = True)
		Try
			frmMain.TabCon.TabActiveChatkey = Chatkey
			frmUsers.ChangeUserSelection(Chatkey)
			ChangeActiveTabColor()
			If WINDOW_VIEW = WindowViewType.Tabbed Then
				Margin = New Padding(0, 4, 0, 0)
			Else
				Margin = New Padding(0, 0, 4, 0)
			End If

			Dim c As ChatMaster
			Dim g As PanelEx
			If frmMain.TabCon.TabButtonsCol.Count > 1 Then
				For Each t As TabButton In frmMain.TabCon.TabButtonsCol
					If t.ActiveTab AndAlso t.Chatkey.Equals(Chatkey) = False Then
						If arrange = False Then
							c = CType(ChatForms.Item(t.Chatkey), ChatMaster)
							If c Is Nothing Then c = CType(GroupChatForms.Item(t.Chatkey), ChatMaster)
							If c IsNot Nothing Then c.ChangeBackgroundforChat(_chatBackColor)
							Me.Invalidate()
							g = CType(frmMain.TabCon.Pnlschat.Item(t.Chatkey), PanelEx)
							If g IsNot Nothing Then
								' Each chat panel owns a Pen in its Tag; the old pen is disposed
								' before it is replaced so its GDI handle is released.
								If TypeOf g.Tag Is Pen Then CType(g.Tag, Pen).Dispose()
								g.Tag = New Pen(ColorTranslator.FromHtml("#dddada"))
								g.Invalidate()
							End If
							Try
								g = CType(frmMain.TabCon.Pnlschat.Item(Chatkey), PanelEx)
								If g IsNot Nothing Then
									If TypeOf g.Tag Is Pen Then CType(g.Tag, Pen).Dispose()
									g.Tag = New Pen(ColorTranslator.FromHtml("#aacbe8"))
									g.Invalidate()
								End If
							Catch ex As Exception
								Func.LogData("ChangeActiveTab1", ex)
							End Try
						End If
						t.ChangeInActiveTabColor()
						t.Invalidate()
					End If
				Next

				ActiveTab = True
				' c holds the chat form of the last tab demoted with arrange False, and Nothing
				' otherwise; ChangeUsernameOrange looks the form up again anyway.
				If lblMsg.Tag = "M" Then
					ChangeUsernameOrange(c)
				End If
			End If

		Catch ex As Exception
			Func.LogData(ex)
		End Try

		Invalidate()
	End Sub

	''' <summary>
	''' Clears the message marker state: it empties the message line, resets the colors, refreshes
	''' the status text and scrolls the chat form. The guard below and the reset at the end mean one
	''' "M" marker is handled at most once.
	''' </summary>
	Public Sub ChangeUsernameOrange(ByVal fchat As ChatMaster)
		Try

			If lblMsg.Tag = "N" Then Exit Sub
			lblMsg.Text = String.Empty
			lblUserName.ForeColor = ColorTranslator.FromHtml("#373738")
			lblMsg.ForeColor = ColorTranslator.FromHtml("#8b8b8a")
			ChangeChatStatus(Chatkey)
			fchat = CType(ChatForms.Item(Chatkey), ChatMaster)

			If Not (fchat Is Nothing) Then
				fchat.orangescroll = True
				fchat.ChangeChatPopupStatus()
				fchat.CheckNewMessageExists()
				fchat.ScrollToBottom(False)
			End If
			If DEFAULTVIEW Then
				ChangeChatStatus(Chatkey)
			End If
			' The taskbar title count changes only when the main window is visible, not minimized
			' and in the default view.
			If frmMain.WindowState <> FormWindowState.Minimized AndAlso DEFAULTVIEW AndAlso frmMain.Visible = True Then
				If NEWCHATCOUNT IsNot Nothing AndAlso NEWCHATCOUNT <> "" Then
					TitlebarChatCount.ReplaceUser(Chatkey)

				End If
				frmMain.ChangeTitleInTaskBar()
			End If
			lblMsg.Tag = "N"
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Activates the tab, then moves the container's visible window so the active tab is in view,
	''' and re-arranges the tabs when arrange is True.
	''' </summary>
	Public Sub ShowAsActiveTab(Optional ByVal arrange As Boolean = True)
		Try
			frmMain.TabCon.TabActiveChatkey = Chatkey
			frmMain.CheckTaskBarTitle()
			ChangeActiveTab(arrange)


			If frmMain.TabCon.TabButtonsCol.Count > 1 Then
				' TabButtons is the ordered list and TabButtonsCol the keyed collection; the loop
				' finds this tab's position in the order and clears its alert.
				For i As Integer = 0 To frmMain.TabCon.TabButtons.Count - 1
					If frmMain.TabCon.TabButtons.Item(i).chatkey = Chatkey Then
						frmMain.TabCon.TabActiveIndex = i
						frmMain.TabCon.TabButtons.Item(i).alert = False
						Exit For
					End If
				Next
				With frmMain.TabCon
					' CInt rounds to nearest rather than truncating: a 600 px center over a 146 px
					' minimum gives 4.11, so 4 slots, while 660 px gives 4.52, so 5 slots.
					.TabSlots = CInt(.pnlCenter.Width / MINTABWIDTH)
					If .TabSlots > .TabButtons.Count Then .TabSlots = .TabButtons.Count
					' Example with 4 slots and 6 tabs starting at 0, activating index 4: 0+4+4 = 8
					' > 6 and 4 = 0+4, so the start becomes 6-4 = 2 and the last page is full.
					' With 10 tabs the start jumps to 4.
					If .TabActiveIndex >= .TabStartIndex + .TabSlots Then
						If (.TabStartIndex + .TabSlots) + .TabSlots > .TabButtons.Count AndAlso .TabActiveIndex = .TabStartIndex + .TabSlots Then
							.TabStartIndex = .TabButtons.Count - .TabSlots
						Else
							.TabStartIndex = .TabActiveIndex
						End If
					End If
					' The clamps keep both indices at or above 0 and stop the start index from
					' passing the active one.
					If .TabActiveIndex < 0 Then
						.TabActiveIndex = 0
					End If
					If .TabStartIndex < 0 Then
						.TabStartIndex = 0
					End If
					If .TabActiveIndex < .TabStartIndex Then
						.TabStartIndex = .TabActiveIndex
					End If
				End With
				If arrange = True Then frmMain.TabCon.ArrangeTabs("")
			End If

		Catch ex As Exception
			Func.LogData(ex)
		End Try

		Invalidate()
	End Sub

	''' <summary>
	''' Tiles view only tells the container and whitens the chat form; any other view goes through
	''' ShowAsActiveTab.
	''' </summary>
	Public Sub ChangeToActiveTab()
		Try
			If Chatkey.Contains("conference") = False Then
				Dim l As LUser = UserCollection.GetUser(UserID(Chatkey))
				If l IsNot Nothing Then lblPhoto.Image = CropToCircle(GetUserPhoto(l.UserId, l.UserStatus, True, False, True))
			End If
			' Only the inactive name color is replaced, so an orange or white name set elsewhere
			' stays.
			If lblUserName.ForeColor = ColorTranslator.FromHtml("#6F6F70") Then
				lblUserName.ForeColor = ColorTranslator.FromHtml("#373738")
			End If
			If (WINDOW_VIEW = WindowViewType.Tiles) Then
				frmMain.TabCon.ChangeActiveTab(Chatkey, False, False)
				GetChatForm(Chatkey).ChangeBackgroundforChat(Color.White)
			Else
				ShowAsActiveTab()
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Also clears _MouseIsDown, so that a click ends any pending drag before the tab is activated.
	''' </summary>
	Private Sub lblUserName_Click(sender As Object, e As System.EventArgs) Handles lblUserName.Click, lblPhoto.Click, lblMsg.Click, lblUserName.MouseClick, lblUserName.MouseDoubleClick, lblUserName.DoubleClick
		Try
			_MouseIsDown = False
			If ActiveTab = False Then
				ChangeToActiveTab()
			End If

		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Moves the chat form to its acknowledgement message; a missing form is skipped and errors are
	''' swallowed.
	''' </summary>
	Private Sub lblAcknowledgement_Click(sender As Object, e As System.EventArgs) Handles lblAcknowledgement.Click
		Try
			Dim chat As ChatMaster = GetChatForm(Chatkey)
			If chat IsNot Nothing Then chat.FocusToAcknowledgementMessage()

		Catch ex As Exception

		End Try
	End Sub


	''' <summary>
	''' Runs alongside tab_MouseDown for the same events. A right click opens the close menu at the
	''' pointer and clears the press, so no drag can start from it.
	''' </summary>
	Private Sub TabButton_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown, lblUserName.MouseDown, lblMsg.MouseDown, lblPhoto.MouseDown
		Try
			_MouseIsDown = True
			_startpoint = New Point(e.X, e.Y)
			If e.Button = Windows.Forms.MouseButtons.Right Then
				mnuCloseTabs.Show(sender, e.X, e.Y)
				_MouseIsDown = False
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub


	''' <summary>
	''' Conference tabs get mnuMoreHistory and other tabs get mnuHistory; either opens 20 px below
	''' the icon's top.
	''' </summary>
	Private Sub lblChatHistory_Click(sender As Object, e As System.EventArgs) Handles lblChatHistory.Click, lblChatHistory.DoubleClick

		Try
			_MouseIsDown = False
			If Chatkey.Contains("conference") Then
				mnuMoreHistory.Show(lblChatHistory, New Point(0, 20))
			Else
				mnuHistory.Show(lblChatHistory, New Point(0, 20))
			End If
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	''' <summary>
	''' Unchecks all seven range items; each click handler then checks one, so the items act like
	''' radio buttons.
	''' </summary>
	Private Sub UnCheckHistoryMenu()
		mnuAllHistory.Checked = False
		mnuYesterday.Checked = False
		mnuToday.Checked = False
		mnuLast1Month.Checked = False
		mnuLast3days.Checked = False
		mnuLast7Days.Checked = False
		mnuLast3Months.Checked = False
	End Sub

	Private Sub lblChatHistory_MouseHover(sender As Object, e As System.EventArgs) Handles lblChatHistory.MouseHover
		Try
			' Passing components registers the tooltip with the form's component container, so it
			' is disposed with it.
			If _tolTip Is Nothing Then _tolTip = New ToolTip(components)
			_tolTip.SetToolTip(lblChatHistory, ChangeLanguageForText("Chat History"))
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	Private Sub lblAcknowledgement_MouseHover(sender As Object, e As System.EventArgs) Handles lblAcknowledgement.MouseHover
		Try
			If _tolTip Is Nothing Then _tolTip = New ToolTip(components)
			_tolTip.SetToolTip(lblAcknowledgement, ChangeLanguageForText("Acknowledge Message"))
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Clearing the close image hides the glyph once the pointer leaves; tab_MouseMove and
	''' lblClose_MouseMove set it again.
	''' </summary>
	Private Sub TabButton_MouseLeave(sender As Object, e As System.EventArgs) Handles Me.MouseLeave, lblClose.MouseLeave, lblUserName.MouseLeave, lblMsg.MouseLeave, lblChatHistory.MouseLeave, lblPhoto.MouseLeave
		lblClose.Image = Nothing
	End Sub
	''' <summary>
	''' Rebuilds the status line of a one-to-one tab from the user's presence. A message under an
	''' "M" marker survives for online, offline and mobile users, and for other statuses with
	''' non-empty text the method returns early.
	''' </summary>
	Public Sub ChangeChatStatus(ByVal ckey As String)
		Try

			' Clears cached culture data so the times formatted below follow the current regional
			' settings.
			Globalization.CultureInfo.CurrentCulture.ClearCachedData()
			If ckey.Contains("conference") = False Then
				Dim l As LUser = UserCollection.GetUser(UserID(ckey))
				If l Is Nothing Then Exit Sub
				Dim time As String = String.Empty
				Dim spaceCount As Short = 3
				Dim keepMessage As Boolean
				If lblMsg.Tag.Equals("M") Then
					Select Case l.UserStatus
						Case OM.User.UserStatus.OnLine
							keepMessage = True
						Case OM.User.UserStatus.Offline
							lblMsg.ForeColor = ColorTranslator.FromHtml("#8b8b8a")
							keepMessage = True
						Case OM.User.UserStatus.MobileOnline
							keepMessage = True
							If DISPLAY_MOBILE_STATUS_ONLINE = False Then lblMsg.ForeColor = ColorTranslator.FromHtml("#8b8b8a")
						Case Else
							If String.IsNullOrEmpty(lblMsg.Text) = False Then Exit Sub
					End Select
				End If
				If l.UserStatus <> OM.User.UserStatus.OnLine Then
					' An unset DateTime has year 1, so it gets no time suffix. Otherwise a status
					' set today shows a short time, one set yesterday shows "Yesterday" and older
					' ones show the date only, because a midnight Date converts to its date text.
					If l.StatusTime.Year > 1900 Then
						Dim d As Long = DateDiff(DateInterval.Day, l.StatusTime.Date, Now.Date)
						Dim stime As String
						Select Case d
							Case 0
								stime = l.StatusTime.ToShortTimeString
							Case 1
								stime = "Yesterday"
							Case Else
								stime = l.StatusTime.Date
						End Select
						time = String.Format("  | {0}", stime)

					End If
					If lblMsg.ImageAlign <> ContentAlignment.MiddleLeft Then lblMsg.ImageAlign = ContentAlignment.MiddleLeft
					If (l.UserStatus = OM.User.UserStatus.Offline) Then
						lblPhoto.Image = CropToCircle(GetUserPhoto(l.UserId, l.UserStatus, True, False, True))
						lblMsg.Image = My.Resources.useroffline1

					ElseIf l.UserStatus = OM.User.UserStatus.MobileOnline Then
						lblMsg.Image = GetMobileStatusImage()
						lblMsg.ImageAlign = ContentAlignment.TopLeft
						spaceCount = 4
					Else
						lblMsg.Image = My.Resources.useridle3
					End If

					' The leading spaces leave room for the status image at the left edge, and the
					' mobile image needs 4. The result looks like the spaces, the localized
					' status, then "  | Yesterday".
					lblMsg.Text = StrDup(spaceCount, " ") & ChangeLanguageForText(ToFullString(l.UserStatus)) & time
				Else
					If ActiveTab Then
						lblPhoto.Image = CropToCircle(GetUserPhoto(l.UserId, l.UserStatus, True, False, True))
					Else
						lblPhoto.Image = CropToCircle(GetUserPhoto(l.UserId, l.UserStatus, True, False, False))
					End If
					lblMsg.Image = Nothing
					If keepMessage Then
						' Trim removes the padding added above, so text that starts with a status
						' name is an old status line rather than a message, and it is cleared.
						Dim msgText As String = lblMsg.Text.Trim()
						If msgText.StartsWith(ChangeLanguageForText(ToFullString(OM.User.UserStatus.Offline))) OrElse
									msgText.StartsWith(ChangeLanguageForText(ToFullString(OM.User.UserStatus.Busy))) OrElse
									msgText.StartsWith(ChangeLanguageForText(ToFullString(OM.User.UserStatus.Away))) OrElse
									msgText.StartsWith(ChangeLanguageForText(ToFullString(OM.User.UserStatus.OnPhone))) OrElse
									msgText.StartsWith(ChangeLanguageForText(ToFullString(OM.User.UserStatus.InMeeting))) OrElse
									msgText.StartsWith(ChangeLanguageForText(ToFullString(OM.User.UserStatus.MobileOnline))) OrElse
									msgText.StartsWith(ChangeLanguageForText(ToFullString(OM.User.UserStatus.DoNotDisturb))) Then
							keepMessage = False
						End If
					End If

					' keepMessage is False by default, so when the marker is not "M" an online
					' user's line is always cleared and the marker reset.
					If keepMessage = False Then
						lblMsg.Text = String.Empty
						lblMsg.Tag = "N"
						If ActiveTab Then
							lblUserName.ForeColor = ColorTranslator.FromHtml("#373738")
						Else
							lblUserName.ForeColor = ColorTranslator.FromHtml("#6F6F70")
						End If
					End If
				End If
			End If

		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub
	Private Sub TabButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
		Dim rect As Rectangle = Me.ClientRectangle
		Try

			If ActiveTab = False AndAlso WINDOW_VIEW = WindowViewType.Tabbed Then

				Using path As New GraphicsPath
					path.AddLine(rect.Left, rect.Height - 4, rect.Left + rect.Width, rect.Height - 4)
					Using pen As New Pen(ColorTranslator.FromHtml("#6e99c3"))
						e.Graphics.DrawPath(pen, path)
					End Using
				End Using
				Exit Sub
			End If

			If ActiveTab = True AndAlso WINDOW_VIEW = WindowViewType.Tabbed Then
				Dim w As Integer = rect.Width
				Using pen As New Pen(ColorTranslator.FromHtml("#6e99c3"))
					Using p As New Drawing2D.GraphicsPath
						Using sb As New SolidBrush(pen.Color)
							p.AddLine(rect.Left, rect.Top, rect.Left + w, rect.Top)
							p.AddLine(rect.Left + w, rect.Top, rect.Left + w, rect.Top + rect.Height)
							p.AddLine(rect.Left + w, rect.Top + rect.Height, rect.Left, rect.Top + rect.Height)
							p.AddLine(rect.Left, rect.Top + rect.Height, rect.Left, rect.Top)
							e.Graphics.FillPath(sb, p)
						End Using
					End Using
				End Using
				Using p As New Drawing2D.GraphicsPath
					Using sb As New SolidBrush(Color.White)
						p.AddLine(rect.Left + 1, rect.Top + 1, rect.Left + w - 1, rect.Top + 1)
						p.AddLine(rect.Left + w - 1, rect.Top + 1, rect.Left + w - 1, rect.Top + rect.Height + 1)
						p.AddLine(rect.Left + w - 1, rect.Top + rect.Height, rect.Left + 1, rect.Top + rect.Height + 1)
						p.AddLine(rect.Left + 1, rect.Top + rect.Height, rect.Left + 1, rect.Top + 1)
						e.Graphics.FillPath(sb, p)
					End Using
				End Using


				Using pen As New Pen(ColorTranslator.FromHtml(" #6e99c3"))
					e.Graphics.DrawLine(pen, rect.Left + w - 1, rect.Height - 5, rect.Left + w, rect.Height - 5)
				End Using
			End If
		Catch ex As Exception
			Func.LogData(ex)


		End Try
	End Sub

	''' <summary>
	''' Ctrl+W closes the active tab only when this control's Text contains "- Chat".
	''' </summary>
	Private Sub TabButton_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
		If e.Control AndAlso e.KeyCode = Keys.W AndAlso Me.Text.Contains("- Chat") = True Then
			frmMain.TabCon.CloseActiveTabKey()
		End If
	End Sub

	Private Sub TabButton_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

	End Sub

	''' <summary>
	''' The painted frame depends on ClientRectangle, so the whole tab is redrawn after each size
	''' change.
	''' </summary>
	Private Sub TabButton_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
		Me.Invalidate()
	End Sub

	''' <summary>
	''' Looks the key up in the group-chat forms when it contains "conference" and in the one-to-one
	''' forms otherwise; on an exception it logs and returns Nothing.
	''' </summary>
	Private Function GetChatForm(ByVal key As String) As ChatMaster
		Try
			Dim c As ChatMaster
			If key.Contains("conference") = True Then
				c = CType(GroupChatForms.Item(key), ChatMaster)
			Else
				c = CType(ChatForms.Item(key), ChatMaster)
			End If
			Return c
		Catch ex As Exception
			Func.LogData(ex)
		End Try
		Return Nothing
	End Function
	''' <summary>
	''' Closes this tab's chat form and then the tab. The title count update has its own Try so that
	''' a failure there does not stop the close.
	''' </summary>
	Public Sub CloseTab(Optional ByVal isCloseChatTab As Boolean = False)
		Try
			Try
				If TitlebarChatCount.CheckUserExists(Chatkey) Then
					TitlebarChatCount.ReplaceUser(Chatkey)
					frmMain.ChangeTitleInTaskBar()
				End If
			Catch ex As Exception
				Func.LogData("CloseTab1", ex)
			End Try

			Dim chat As ChatMaster = GetChatForm(Chatkey)
			' When at most one chat form is open: with no form, the container removes the tab
			' directly; otherwise the form and its tab are closed. With more forms open, an
			' acknowledgement is sent first unless the call came from a chat tab close.
			If ChatForms.Count + GroupChatForms.Count <= 1 Then
				If chat Is Nothing Then
					frmMain.TabCon.CloseActiveTab(Chatkey, ActiveTab)
					Return
				End If
				CType(chat, Form).Close()
				chat.CloseTab()
			ElseIf chat IsNot Nothing Then
				If isCloseChatTab = False Then chat.AutoSendAcknowledgement()
				CType(chat, Form).Close()
			End If

			' When the call came from a chat tab close, the method returns here and does not
			' remove the tab from the container.
			If isCloseChatTab Then Return

			' If CLOSE_CANCEL is set, the tab stays and the flag is cleared, so it cancels only
			' this one close.
			If Not (frmMain.TabCon Is Nothing) AndAlso CLOSE_CANCEL = False Then
				frmMain.TabCon.CloseActiveTab(Chatkey, ActiveTab)
			Else
				CLOSE_CANCEL = False
			End If
		Catch ex As Exception
			Func.LogData(ex)


		End Try
	End Sub

	Private Sub lblClose_Click(sender As Object, e As System.EventArgs) Handles lblClose.Click
		CloseTab()
	End Sub

	Private Sub mnuCloseTab_Click(sender As Object, e As System.EventArgs) Handles mnuCloseTab.Click
		CloseTab()
	End Sub

	Private Sub mnuCloseOtherTab_Click(sender As Object, e As System.EventArgs) Handles mnuCloseOtherTab.Click
		Try
			Dim t As TabButton
			' Walking from the end keeps the remaining indices valid if CloseTab removes entries
			' from TabButtons.
			For i As Integer = frmMain.TabCon.TabButtons.Count - 1 To 0 Step -1
				If frmMain.TabCon.TabButtonsCol.Contains(frmMain.TabCon.TabButtons.Item(i).Chatkey) Then
					t = frmMain.TabCon.TabButtonsCol.Item(frmMain.TabCon.TabButtons.Item(i).Chatkey)
					If t.Chatkey.Equals(Chatkey) = False Then
						t.CloseTab()
					End If
				End If
			Next
			ShowAsActiveTab()
		Catch ex As Exception
			Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' Loads the full log in the chat form and syncs the chat form's menu checks; unlike the range
	''' handlers, it reloads even when the item is already checked.
	''' </summary>
	Private Sub mnuAllHistory_Click(sender As Object, e As System.EventArgs) Handles mnuAllHistory.Click
		Try
			Dim chat As ChatMaster = GetChatForm()
			chat.AllLog(0, "")
			If chat.Mnu IsNot Nothing Then chat.Mnu.Checked = False
			chat.mnuAllHistory.Checked = True
			chat.mnuAllLog.Checked = True
			_mnu = mnuAllHistory
			UnCheckHistoryMenu()
			mnuAllHistory.Checked = True
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Checks the item that matches a menu name or a localized caption and remembers it in _mnu. An
	''' empty string only unchecks the previous item. The one-month and three-month items match by
	''' name only, and "mnuAllLog" maps to the all-history item.
	''' </summary>
	Public Sub CheckedMenu(ByVal mnu As String)
		Try
			If _mnu IsNot Nothing Then _mnu.Checked = False
			If mnu.Equals("") Then Exit Sub
			If mnu.Contains("mnuLast1Month") Then
				mnuLast1Month.Checked = True
				_mnu = mnuLast1Month
			ElseIf mnu.Contains("mnuToday") OrElse mnu.Equals(ChangeLanguageForText("Today")) Then
				mnuToday.Checked = True
				_mnu = mnuToday
			ElseIf mnu.Contains("mnuYesterday") OrElse mnu.Equals(ChangeLanguageForText("From Yesterday")) Then
				mnuYesterday.Checked = True
				_mnu = mnuYesterday
			ElseIf mnu.Contains("mnuLast3Days") OrElse mnu.Equals(ChangeLanguageForText("Last 3 Days")) Then
				mnuLast3days.Checked = True
				_mnu = mnuLast3days
			ElseIf mnu.Contains("mnuLast7Days") OrElse mnu.Equals(ChangeLanguageForText("Last 7 Days")) Then
				mnuLast7Days.Checked = True
				_mnu = mnuLast7Days
			ElseIf mnu.Contains("mnuLast3Months") Then
				mnuLast3Months.Checked = True
				_mnu = mnuLast3Months
			ElseIf mnu.Contains("mnuAllHistory") Then
				mnuAllHistory.Checked = True
				_mnu = mnuAllHistory
			ElseIf mnu.Contains("mnuAllLog") Then
				mnuAllHistory.Checked = True
				_mnu = mnuAllHistory
			End If
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Each range handler does nothing if its item is already checked. Otherwise it loads that
	''' range in the chat form, moves the form's Mnu and Mnutop markers to the matching items and
	''' checks its own item. A missing form throws and is logged.
	''' </summary>
	Private Sub mnuLast1Month_Click(sender As Object, e As System.EventArgs) Handles mnuLast1Month.Click
		Try
			If mnuLast1Month.Checked Then Exit Sub
			Dim chat As ChatMaster = GetChatForm()
			chat.Last1MonthLog()
			If chat.Mnu IsNot Nothing Then chat.Mnu.Checked = False
			If chat.Mnutop IsNot Nothing Then chat.Mnutop.Checked = False
			chat.Mnu = chat.mnuLast1Month
			chat.Mnutop = chat.mnuLast1Month1
			chat.mnuLast1Month.Checked = True
			UnCheckHistoryMenu()
			_mnu = mnuLast1Month
			mnuLast1Month.Checked = True
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Same pattern for the last three days.
	''' </summary>
	Private Sub mnuLast3days_Click(sender As Object, e As System.EventArgs) Handles mnuLast3days.Click
		Try
			If mnuLast3days.Checked Then Exit Sub
			Dim chat As ChatMaster = GetChatForm()
			chat.Last3DaysLog()
			If chat.Mnu IsNot Nothing Then chat.Mnu.Checked = False
			If chat.Mnutop IsNot Nothing Then chat.Mnutop.Checked = False
			chat.Mnu = chat.mnuLast3Days
			chat.Mnutop = chat.mnuLast3Days1
			chat.mnuLast3Days.Checked = True
			UnCheckHistoryMenu()
			_mnu = mnuLast3days
			mnuLast3days.Checked = True
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Same pattern for the last three months; here only the form's previous Mnu is unchecked
	''' before it moves.
	''' </summary>
	Private Sub mnuLast3Months_Click(sender As Object, e As System.EventArgs) Handles mnuLast3Months.Click
		Try
			If mnuLast3Months.Checked Then Exit Sub
			Dim chat As ChatMaster = GetChatForm()
			chat.Last3MonthLog()
			If chat.Mnu IsNot Nothing Then chat.Mnu.Checked = False
			chat.mnuLast3Months.Checked = True
			chat.Mnu = chat.mnuLast3Months
			chat.Mnutop = chat.mnuLast3Months1
			UnCheckHistoryMenu()
			_mnu = mnuLast3Months
			mnuLast3Months.Checked = True
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Same pattern for the last seven days; the form's previous Mnutop is not unchecked here.
	''' </summary>
	Private Sub mnuLast7Days_Click(sender As Object, e As System.EventArgs) Handles mnuLast7Days.Click
		Try
			If mnuLast7Days.Checked Then Exit Sub
			Dim chat As ChatMaster = GetChatForm()
			chat.Last7DaysLog()
			If chat.Mnu IsNot Nothing Then chat.Mnu.Checked = False
			chat.Mnu = chat.mnuLast7Days
			chat.Mnutop = chat.mnuLast7Days1
			chat.mnuLast7Days.Checked = True
			UnCheckHistoryMenu()
			_mnu = mnuLast7Days
			mnuLast7Days.Checked = True
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Same pattern for today's log.
	''' </summary>
	Private Sub mnuToday_Click(sender As Object, e As System.EventArgs) Handles mnuToday.Click
		Try
			If mnuToday.Checked Then Exit Sub
			Dim chat As ChatMaster = GetChatForm()
			chat.TodayLog()
			If chat.Mnu IsNot Nothing Then chat.Mnu.Checked = False
			chat.Mnu = chat.mnuToday
			chat.Mnutop = chat.mnuToday1
			chat.mnuToday.Checked = True
			UnCheckHistoryMenu()
			_mnu = mnuToday
			mnuToday.Checked = True
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Same pattern for yesterday's log; the form's item is checked after the local menu is reset.
	''' </summary>
	Private Sub mnuYesterday_Click(sender As Object, e As System.EventArgs) Handles mnuYesterday.Click
		Try

			If mnuYesterday.Checked Then Exit Sub
			Dim chat As ChatMaster = GetChatForm()
			chat.YesterdayLog()
			If chat.Mnu IsNot Nothing Then chat.Mnu.Checked = False
			If chat.Mnutop IsNot Nothing Then chat.Mnutop.Checked = False
			chat.Mnu = chat.mnuYesterday
			chat.Mnutop = chat.mnuYesterday1
			UnCheckHistoryMenu()
			_mnu = mnuYesterday
			chat.mnuYesterday.Checked = True
			mnuYesterday.Checked = True
		Catch ex As Exception
			Func.LogData(ex)

		End Try
	End Sub

	''' <summary>
	''' Unlike GetChatForm(key), this overload tests for "conference." with the dot and reads
	''' Chatkey; it returns Nothing if the lookup throws.
	''' </summary>
	Private Function GetChatForm() As ChatMaster
		Dim chat As ChatMaster = Nothing
		Try
			If Chatkey.Contains("conference.") Then
				chat = CType(GroupChatForms.Item(Chatkey), ChatMaster)
			Else
				chat = CType(ChatForms.Item(Chatkey), ChatMaster)
			End If

		Catch ex As Exception
			Func.LogData(ex)
		End Try
		Return chat
	End Function

	''' <summary>
	''' Shows the hover variant of the close glyph while the pointer is over it;
	''' TabButton_MouseLeave clears it.
	''' </summary>
	Private Sub lblClose_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lblClose.MouseMove
		lblClose.Image = My.Resources.closegc1
	End Sub


	''' <summary>
	''' Loads older chat-room logs in the tab's chat form; if no form exists, the call throws.
	''' </summary>
	Private Sub mnuEarlierMessage_Click(sender As Object, e As System.EventArgs) Handles mnuEarlierMessage.Click
		GetChatForm().LoadChatRoomHistoryLogs()
	End Sub


End Class
