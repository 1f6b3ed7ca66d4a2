' Backs the settings window: the constructor turns on double buffering, Escape closes the window,
' and a preview box paints the shared video frame under a rounded border. VideoDeviceRec fills the
' camera and sound-device combo boxes from the device dictionaries on RemoteDesktop and restores
' the saved camera choice. The hidden-user and hidden-group panels hold removable name chips,
' whose add and remove handlers move themselves onto the UI thread. The shared RemoteDesktop state
' links SendLocalVideoImg, which only asks for a repaint, to the paint handler, which reads the
' current frame.
Imports OM.Common.Common
Imports OM.Common
Imports OM.Plugin
Imports OM.Snip
Imports OM.RD
Imports System.IO
Imports NAudio.Wave

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    Dim _isDraggingGroup As Boolean = False
    Public _selectedlabelname As String = ""
    Private _selectedbutton As Control
    ''' <summary>
    ''' An 18x18 copy of the resource image is built once when the form is created.
    ''' </summary>
    Private _selectedlabelimg As Image = New Bitmap(My.Resources.DisplayDetails, New Size(18, 18))
    Public _video As Boolean = False
    Dim _voice As Boolean = False
    ''' <summary>
    ''' These four fields and the one below are declared without As, so their type is Object,
    ''' holding a Boolean.
    ''' </summary>
    Dim _masterVolumnTrackbarMouseDown = False
    Dim _masterVolumnTrackbarScrolling = False
    Dim _activationLevelTrackbarMouseDown = False
    Dim _activationLevelTrackbarScrolling = False
    Dim _isLoadRDSettings = False
    Private isMsgNotify As Boolean = False

    Private _layoutChatRoomItemsBusy As Boolean = False
    Private _generalPanelStyled As Boolean = False
    Public ReadOnly Property SelectedGroupItem() As GroupItem
        Get
            Return _selectedGroupItem
        End Get
    End Property

    ''' <summary>
    ''' InitializeComponent must run first so that the controls exist before any of them gets double
    ''' buffering.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.DoubleBuffered = True
        ' Add any initialization after the InitializeComponent() call.
        OM.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
        ' Each control named from here on is also double-buffered directly, on top of the pass
        ' over all controls above.
        OM.Common.Moddoublebuffer.DoubleBuffered(stcSettings)
        OM.Common.Moddoublebuffer.DoubleBuffered(dgvStatus)
        OM.Common.Moddoublebuffer.DoubleBuffered(cbointerval)
        OM.Common.Moddoublebuffer.DoubleBuffered(cbocolormode)
        OM.Common.Moddoublebuffer.DoubleBuffered(gbxvideodev)
        OM.Common.Moddoublebuffer.DoubleBuffered(gbxvideocode)

        OM.Common.Moddoublebuffer.DoubleBuffered(pctPhoto)
        OM.Common.Moddoublebuffer.DoubleBuffered(PnlButton)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlchat)
        OM.Common.Moddoublebuffer.DoubleBuffered(PnlCustomStatus)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnldisp1)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlEscape)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlGeneral)
        OM.Common.Moddoublebuffer.DoubleBuffered(PnlleftSettings)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlLinkserver)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlMsg1)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlNetworkk)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlOther)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlPreset)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlRemoteDesktop)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlVoiceChat)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlVideochat)
        OM.Common.Moddoublebuffer.DoubleBuffered(PnlChatRooms)
        OM.Common.Moddoublebuffer.DoubleBuffered(PnlCustomGroup)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnlHideUser)
        OM.Common.Moddoublebuffer.DoubleBuffered(pnldisplayoptions)
    End Sub
    ''' <summary>
    ''' Escape clears SHOWLOGIN and disposes the form; e.Handled is set for every key this handler
    ''' receives, not only Escape.
    ''' </summary>
    Private Sub frmSettings_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            SHOWLOGIN = False
            Me.Dispose(True)
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Only requests a repaint; picvideo_Paint then draws whatever RemoteDesktop.VideoBmp holds at
    ''' that moment.
    ''' </summary>
    Public Sub SendLocalVideoImg()
        Try
            picvideo.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The frame is drawn stretched to the whole box first, and the corner masking and border are
    ''' drawn over it, so the corners hide the image; swapping the order would let the frame show
    ''' past the rounded edge.
    ''' </summary>
    Private Sub picvideo_Paint(sender As Object, e As PaintEventArgs) Handles picvideo.Paint
        Try
            If RemoteDesktop.VideoBmp IsNot Nothing Then

                e.Graphics.DrawImage(
                                         RemoteDesktop.VideoBmp,
                                        0,
                                        0,
                                        picvideo.Width,
                                        picvideo.Height)
            End If

            ' Rounded border, standard background
            Dim g = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' One pixel is taken off the width and height so the right and bottom edges of the
            ' border fall inside the box, e.g. a 160x120 box gives a path from 0,0 to 159,119.
            Dim rect As New Rectangle(0, 0, picvideo.Width - 1, picvideo.Height - 1)
            ' This is the size of each arc's bounding square, so the visible corner radius is 10
            ' pixels; in the 160x120 example the top-right arc starts at x = 139.
            Dim radius As Integer = 20

            Using path As New Drawing2D.GraphicsPath()
                path.AddArc(rect.X, rect.Y, radius, radius, 180, 90)
                path.AddArc(rect.Right - radius, rect.Y, radius, radius, 270, 90)
                path.AddArc(rect.Right - radius, rect.Bottom - radius, radius, radius, 0, 90)
                path.AddArc(rect.X, rect.Bottom - radius, radius, radius, 90, 90)
                path.CloseFigure()

                ' Fill background with standard color only outside the rounded corners
                Dim bgColor As Color = If(picvideo.Parent IsNot Nothing, picvideo.Parent.BackColor, SystemColors.Control) ' Standard background
                ' The region covers the full box without the one-pixel cut, so the pixels outside
                ' the path, including the last row and column, are filled with the parent's
                ' colour.
                Using bgRegion As New Region(New Rectangle(0, 0, picvideo.Width, picvideo.Height))
                    bgRegion.Exclude(path)
                    Using bgBrush As New SolidBrush(bgColor)
                        g.FillRegion(bgBrush, bgRegion)
                    End Using
                End Using

                ' With Inset alignment the one-pixel stroke stays on the inside of the path.
                Using pen As New Pen(Color.FromArgb(209, 213, 219), 1) ' Theme border color
                    pen.Alignment = Drawing2D.PenAlignment.Inset
                    g.DrawPath(pen, path)
                End Using
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Layout of the three combo boxes is suspended while they are refilled, and is resumed after
    ''' the inner block even when that block fails, because its Catch logs the error and carries on.
    ''' </summary>
    Public Sub VideoDeviceRec()
        Try
            cboSndinput.SuspendLayout()
            cboSndoutput.SuspendLayout()
            cbovdev.SuspendLayout()

            '----------------- get devices -----------------
            Try
                If RemoteDesktop.VideoDevices.Count > 0 Then
                    If gbxvideodev.Enabled = False Then
                        gbxvideodev.Enabled = True
                    End If

                    ' Each dictionary entry becomes an ItemData built from the value and then the
                    ' key; the sound lists below are built the same way.
                    For Each key In RemoteDesktop.VideoDevices.Keys
                        Dim item As New ItemData(RemoteDesktop.VideoDevices(key), key)
                        cbovdev.CBox.Items.Add(item)
                    Next
                Else
                    gbxvideodev.Enabled = False
                End If

                Dim vauto As VideochatOptions = UserSettings.GetVideoChatOptions

                'loads saved items
                Try 'select saved video device
                    If cbovdev.CBox.Items.Count > 0 Then 'select saved video device
                        If String.IsNullOrEmpty(vauto.camera) Then
                            cbovdev.CBox.SelectedIndex = 0
                        Else
                            ' The saved camera is a string assigned to an integer index, e.g. "1"
                            ' with two devices selects the second one; a non-numeric value or one
                            ' out of range, such as "5", throws and the Catch selects the first
                            ' device.
                            cbovdev.CBox.SelectedIndex = vauto.camera
                        End If
                    End If
                Catch ex As Exception 'in case there is slightest error, select first device
                    cbovdev.CBox.SelectedIndex = 0
                End Try



                ' Only the sound lists are cleared before they are refilled.
                cboSndinput.CBox.Items.Clear()
                cboSndoutput.CBox.Items.Clear()

                For Each key In RemoteDesktop.SoundinputDev1.Keys
                    Dim item As New ItemData(RemoteDesktop.SoundinputDev1(key), key)
                    cboSndinput.CBox.Items.Add(item)
                Next
                ' The first input device is always selected, whatever was saved, and the box text
                ' is set to its display string.
                If cboSndinput.CBox.Items.Count > 0 Then
                    cboSndinput.CBox.SelectedIndex = 0
                    cboSndinput.CBox.Text = cboSndinput.CBox.Items(cboSndinput.CBox.SelectedIndex).ToString
                End If

                For Each key In RemoteDesktop.SoundoutputDev1.Keys
                    Dim item As New ItemData(RemoteDesktop.SoundoutputDev1(key), key)
                    cboSndoutput.CBox.Items.Add(item)
                Next
                If cboSndoutput.CBox.Items.Count > 0 Then
                    cboSndoutput.CBox.SelectedIndex = 0
                    cboSndoutput.CBox.Text = cboSndoutput.CBox.Items(cboSndoutput.CBox.SelectedIndex).ToString
                End If
                ' WASAPI is checked on every call.
                rbtWASAPI.Checked = True

                If RemoteDesktop.VideoDevices.Count > 0 Then
                    ' Settings are saved when cameras exist but no capture format key is stored
                    ' yet; if the key is Nothing, Equals throws, the inner Catch logs it and the
                    ' voice-chat load is skipped.
                    If vauto.captureformatkey.Equals("") Then SaveVideoChatSettings()
                End If

                If Modcommon.ENABLE_VOICE_CHAT Then
                    LoadVoiceChat()
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            cbovdev.ResumeLayout()
            cboSndinput.ResumeLayout()
            cboSndoutput.ResumeLayout()
            ' Output devices are loaded after the layouts resume, even if the device fill above
            ' failed.
            LoadOutputDevices()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Called from any thread; off the UI thread it re-invokes itself through Invoke and waits for
    ''' it to finish.
    ''' </summary>
    Private Sub OnUserAdded(ByVal sender As Object, ByVal e As SearchRoundedTextBox.UserEventArgs)

        Try
            If FLPHideUser.InvokeRequired Then
                FLPHideUser.Invoke(Sub() OnUserAdded(sender, e))
            Else
                FLPHideUser.SuspendLayout()
                Dim _ci As New OM.Common.CurveUser(e.DisplayName)
                _ci.SetFontSize(8.5)
                ' Two handlers are attached to the chip: one removes the chip from this panel and
                ' the other tells the search box that the user is gone.
                AddHandler _ci.RemoveUser, Sub(name As String) OnUserRemoved(_ci, name)
                _ci.CanDelete = e.CanDelete
                _ci.Dock = DockStyle.None
                _ci.UserKey = e.UserKey
                AddHandler _ci.RemoveUser, AddressOf txtHideUser.RemoveUserBox
                FLPHideUser.Controls.Add(_ci)

                ' The panel Tag is set to "1" whenever the chip list changes.
                pnlHideUser.Tag = "1"
                FLPHideUser.ResumeLayout()

                ' Scrolling waits until ResumeLayout has placed the new chip, so its final
                ' position is used.
                FLPHideUser.ScrollControlIntoView(_ci)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Chips are matched by their label text; the backward loop removes only the first match from
    ''' the end, so with duplicate names the chip added last goes.
    ''' </summary>
    Private Sub OnUserRemoved(ByVal sender As Object, ByVal displayName As String)

        Try
            If FLPHideUser.InvokeRequired Then
                FLPHideUser.Invoke(Sub() OnUserRemoved(sender, displayName))
            Else
                FLPHideUser.SuspendLayout()
                For idx As Integer = FLPHideUser.Controls.Count - 1 To 0 Step -1
                    Dim _ci = TryCast(FLPHideUser.Controls(idx), OM.Common.CurveUser)
                    If _ci IsNot Nothing Then
                        If _ci.lblDisplayname.Text = displayName Then
                            FLPHideUser.Controls.Remove(_ci)
                            _ci.Dispose()
                            Exit For
                        End If
                    End If
                Next
                ' After a removal, the first TextBox in the panel is set back to 100x24.
                For Each itm As Control In FLPHideUser.Controls
                    If TypeOf itm Is TextBox Then
                        itm.Size = New Size(100, 24)
                        Exit For
                    End If
                Next

                pnlHideUser.Tag = "1"
                FLPHideUser.ResumeLayout()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors OnUserAdded for the hidden-group panel, but marks the hidden-user panel's Tag.
    ''' </summary>
    Private Sub OnGroupAdded(ByVal sender As Object, ByVal e As SearchRoundedTextBox.UserEventArgs)

        Try
            If FLPhidegroup.InvokeRequired Then
                FLPhidegroup.Invoke(Sub() OnGroupAdded(sender, e))
            Else
                FLPhidegroup.SuspendLayout()
                Dim _ci As New OM.Common.CurveUser(e.DisplayName)
                _ci.SetFontSize(8.5)
                AddHandler _ci.RemoveUser, Sub(name As String) OnGroupRemoved(_ci, name)
                _ci.CanDelete = e.CanDelete
                _ci.Dock = DockStyle.None
                _ci.UserKey = e.UserKey
                AddHandler _ci.RemoveUser, AddressOf txthidegroup.RemoveUserBox
                FLPhidegroup.Controls.Add(_ci)

                pnlHideUser.Tag = "1"
                FLPhidegroup.ResumeLayout()

                FLPhidegroup.ScrollControlIntoView(_ci)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors OnUserRemoved for the hidden-group panel; here too the hidden-user panel's Tag is
    ''' set.
    ''' </summary>
    Private Sub OnGroupRemoved(ByVal sender As Object, ByVal groupName As String)

        Try
            If FLPhidegroup.InvokeRequired Then
                FLPhidegroup.Invoke(Sub() OnGroupRemoved(sender, groupName))
            Else
                FLPhidegroup.SuspendLayout()
                For idx As Integer = FLPhidegroup.Controls.Count - 1 To 0 Step -1
                    Dim _ci = TryCast(FLPhidegroup.Controls(idx), OM.Common.CurveUser)
                    If _ci IsNot Nothing Then
                        If _ci.lblDisplayname.Text = groupName Then
                            FLPhidegroup.Controls.Remove(_ci)
                            _ci.Dispose()
                            Exit For
                        End If
                    End If
                Next
                For Each itm As Control In FLPhidegroup.Controls
                    If TypeOf itm Is TextBox Then
                        itm.Size = New Size(100, 24)
                        Exit For
                    End If
                Next

                pnlHideUser.Tag = "1"
                FLPhidegroup.ResumeLayout()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The name width shared by the hidden users' and groups' chips: the widest name, at most the panel allows.</summary>
    Public Function GetusercontrolWidth() As Integer
        Dim w As Integer = 0
        For Each c In FLPHideUser.Controls.OfType(Of OM.Common.CurveUser)().Concat(FLPhidegroup.Controls.OfType(Of OM.Common.CurveUser)())
            w = Math.Max(w, TextRenderer.MeasureText(c.lblDisplayname.Text, c.lblDisplayname.Font).Width)
        Next
        ' The cap comes from the hidden-user panel alone, also for group chips; e.g. a widest name
        ' of 180 in a panel 200 wide gives min(180, 160) = 160, a panel under 40 wide gives 0, and
        ' no chips gives 0.
        Return Math.Min(w, Math.Max(0, FLPHideUser.ClientSize.Width - 40))
    End Function

    ''' <summary>Where the settings window sits on the screen (its client origin when it is shown inside the main window).</summary>
    Private Function GetFormLocation() As Point
        ' A top-level form's Location is already in screen coordinates; an embedded one maps its
        ' client origin to the screen.
        Return If(TopLevel, Location, PointToScreen(Point.Empty))
    End Function

    ''' <summary>True when a list view's items are taller than the list, so its vertical scroll bar shows.</summary>
    Private Shared Function IsVScrollVisible(handle As IntPtr) As Boolean
        ' Unknown handles, handles of controls that are not list views, and empty lists all count
        ' as having no scroll bar.
        Dim lsv = TryCast(Control.FromHandle(handle), ListView)
        If lsv Is Nothing OrElse lsv.Items.Count = 0 Then Return False
        ' Either the last item reaches below the client area, e.g. bottom 420 in a list 300 high,
        ' or the list is scrolled so that its first item is no longer on top.
        Return lsv.GetItemRect(lsv.Items.Count - 1).Bottom > lsv.ClientSize.Height OrElse lsv.TopItem IsNot lsv.Items(0)
    End Function

End Class
