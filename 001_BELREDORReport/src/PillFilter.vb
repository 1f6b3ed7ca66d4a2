Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports OM.Common
Imports OM.Common.PillDropDownLabel

''' <summary>
''' The hidden Roundedcombobox stays the source of the items and the selection. The pill only
''' shows the current choice and passes picks back to it.
''' </summary>
Public Class PillFilter

  '******************************************************************************
  ' Props
  '******************************************************************************
  Public Const PILL_HEIGHT As Integer = 28

  '--------------------------------------------------
  ' The host height owns the pill's outer margin: the control is taller than the pill shape,
  ' giving a margin both above and below the pill.
  '--------------------------------------------------
  Private Const PILL_HOST_HEIGHT As Integer = 32  ' pill + 2px margin top & bottom

  '--------------------------------------------------
  ' Vertical padding (px) between a menu row's items and the flat sides of the rounded menu —
  ' equal above the first row and below the last
  '--------------------------------------------------
  Private Const MENU_ROW_PAD_Y As Integer = 5

  '--------------------------------------------------
  ' The drop-down's own vertical padding (px)
  '--------------------------------------------------
  Private Const MENU_V_PAD As Integer = 5

  '--------------------------------------------------
  ' Entry Props
  '--------------------------------------------------
  Private ReadOnly _combo As Roundedcombobox
  Private ReadOnly _pill As Common.PillDropDownLabel

  '--------------------------------------------------
  ' Currently-open drop-down menu (null when closed)
  '--------------------------------------------------
  Private _menu As ContextMenuStrip

  '--------------------------------------------------
  ' When >= 0, Place() centers the pill on this Y (a row center) instead of on the combo — so all
  ' pills share one baseline.
  '--------------------------------------------------
  Private _rowCenterY As Integer = -1

  '--------------------------------------------------
  ' True while SetVisible changes the pill's visibility.
  '--------------------------------------------------
  Private _suppressHide As Boolean

  '--------------------------------------------------
  ' Re-entrancy guard for the combo↔pill visibility swap.
  '--------------------------------------------------
  Private _syncing As Boolean

  '--------------------------------------------------
  ' The pill label (callers may set CaptionSize, ToolTipText, etc.)
  '--------------------------------------------------
  Public ReadOnly Property Pill As Common.PillDropDownLabel
    Get
      Return _pill
    End Get
  End Property


  '******************************************************************************
  ' Body
  '******************************************************************************
  '=================================================================================================
  ' Wires a pill onto a hidden Roundedcombobox and returns the filter; its Pill lets callers set
  ' CaptionSize, ToolTipText, Visible, etc. The Roundedcombobox stays the data source.
  ' combo     - Roundedcombobox
  ' outline   - outlined (border + text) pill when True, solid when False
  ' caption   - left caption glyph + tooltip over the pill
  ' Return    - PillFilter if wired, or nothing
  Public Shared Function Attach(combo As Roundedcombobox, Optional outline As Boolean = False, Optional caption As String = "") As PillFilter
    ' The pill is added to the combo's parent and uses its coordinates, so a combo without a
    ' parent cannot be wired.
    If combo Is Nothing OrElse combo.Parent Is Nothing Then Return Nothing
    Return New PillFilter(combo, outline, caption)
  End Function


  '=================================================================================================
  ' ctor — pill sized exactly to its text, dropping into the combo's location, host hidden
  ' combo     - Roundedcombobox
  ' outline   - outlined fill when True
  ' caption   - left caption glyph + tooltip
  Private Sub New(combo As Roundedcombobox, outline As Boolean, caption As String)
    _combo = combo

    _pill = New PillDropDownLabel
    ' Same font as the combo, and the menu reuses it, so text measurement matches across all
    ' three.
    _pill.Font = combo.Font

    _pill.Caption = caption
    _pill.ShowCaret = true
    ' AutoSize is off because SyncText sets Width from GetPreferredWidth and Height is set
    ' explicitly.
    _pill.AutoSize = false
    _pill.PillHeight = PILL_HEIGHT

    '--- The control spans the taller host height, so the body + caption center in it with a margin
    '--- both above and below (the shape stays PILL_HEIGHT tall)
    _pill.Height = PILL_HOST_HEIGHT

    _pill.PillStyle = If(outline, PillDropDownLabel.PillFillStyle.Outline, PillDropDownLabel.PillFillStyle.Solid)
    ' ApplyTheme branches on PillStyle, so it must run after the style is set.
    ApplyTheme()

    combo.Parent.Controls.Add(_pill)
    ' Added to the same parent so the combo's Left and Top can be copied directly. BringToFront
    ' keeps it above its siblings.
    _pill.BringToFront()

    '--- The pill replaces the combo on screen; the combo stays hidden as the data source
    combo.Visible = False

    AddHandler _pill.Click, AddressOf OnPillClick

    ' A single selection change can raise both events, so SyncText may run twice. It gives the
    ' same result each time.
    AddHandler combo.CBox.SelectedIndexChanged, AddressOf OnComboChanged
    AddHandler combo.CBox.SelectedValueChanged, AddressOf OnComboChanged
    AddHandler combo.LocationChanged, AddressOf OnComboMoved
    ' Attached after the combo is hidden, so that first hide never reaches
    ' OnComboVisibleChanged.
    AddHandler combo.VisibleChanged, AddressOf OnComboVisibleChanged

    ' Sets the first text and width and places the pill before anything is shown.
    SyncText()
  End Sub


  '=================================================================================================
  ' Re-pulls style from the current ReportCardStyle.
  Public Sub ApplyTheme()
    Try
      '--- Outline fill takes the border + caption color from the theme
      If _pill.PillStyle = PillDropDownLabel.PillFillStyle.Outline Then
        ' The outline branch never sets PillColor, and the solid branch never sets
        ' PillBorderColor.
        _pill.ForeColor = Template.PLUGIN_FORE_COLOR2
        _pill.PillBorderColor = ReportCardStyle.CardBorderColor
        _pill.CaptionColor = ReportCardStyle.CaptionColor
        _pill.CaretColor = ReportCardStyle.CaptionColor
      Else
        _pill.PillColor = Template.SELECT_BLUE_COLOR
        _pill.ForeColor = Color.White
        _pill.CaptionColor = Color.FromArgb(207, 228, 248)
        _pill.CaretColor = Color.White
      End If

      ' Transparent so the parent shows through around the rounded shape and the host margin.
      _pill.BackColor = Color.Transparent
      _pill.Invalidate()
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub


  '=================================================================================================
  ' Reflects the combo's current text/selection onto the pill, resizes the pill to fit, and
  ' re-anchors it. Safe to call repeatedly.
  Public Sub SyncText()
    Try
      '--- Combo text, or the selected item when the text is empty; "--" markers are stripped
      Dim txt As String = Convert.ToString(_combo.CBox.Text)

      ' The fallback uses the item's ToString, not DisplayMember as ItemText does.
      If String.IsNullOrEmpty(txt) AndAlso _combo.CBox.SelectedItem IsNot Nothing Then
        txt = Convert.ToString(_combo.CBox.SelectedItem)
      End If

      ' Example: "-- All --" becomes "All". A "--" anywhere in the text is removed too.
      txt = txt.Replace("--", "").Trim()
      _pill.Text = txt

      '--- Size the pill to exactly its text (padding provided by the drawing logic)
      Dim w As Integer = _pill.GetPreferredWidth()
      _pill.Width = w

      ' Place does not depend on the pill's width. Resizing the combo afterwards does not raise
      ' LocationChanged.
      Place()

      '--- Invisible combo sized to match the pill
      _combo.Width = w
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub


  '=================================================================================================
  ' Centers the pill vertically on rowCenterY (re-anchors when the owner re-fits its columns).
  Public Sub CenterOn(rowCenterY As Integer)
    Try
      ' Stored so later Place calls from text syncs or combo moves keep this anchor. A negative
      ' value goes back to centering on the combo.
      _rowCenterY = rowCenterY
      Place()
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub


  '=================================================================================================
  ' Pill horizontal start follows the combo; vertical center comes from the owner's CenterOn anchor.
  Private Sub Place()
    _pill.Left = _combo.Left

    If _rowCenterY >= 0 Then
      ' Example: row centre 40 and pill height 32 give Top 24.
      _pill.Top = _rowCenterY - _pill.Height \ 2
    Else
      ' Example: a 24px combo with a 32px pill gives an offset of -4, so the pill extends 4px
      ' above and below the combo.
      _pill.Top = _combo.Top + (_combo.Height - _pill.Height) \ 2
    End If
  End Sub


  '=================================================================================================
  ' The combo's selection changed: sync the pill's text + width.
  Private Sub OnComboChanged(sender As Object, e As EventArgs)
    SyncText()
  End Sub


  '=================================================================================================
  ' The combo moved: re-anchor the pill. SyncText() is not called here, as it resizes the combo.
  Private Sub OnComboMoved(sender As Object, e As EventArgs)
    Try
      Place()
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub


  '=================================================================================================
  ' Keeps pill and combo as opposite halves of one state:
  '  combo shows -> pill shows and the combo is hidden again
  '  combo hides -> a visible pill hides too, unless SetVisible is running
  Private Sub OnComboVisibleChanged(sender As Object, e As EventArgs)
    Try
      ' Hiding the combo below raises VisibleChanged again. This guard stops that nested call.
      If _syncing Then Return

      _syncing = True
      Try
        ' Showing the combo counts as showing the filter: the pill appears and the combo goes
        ' back to being the hidden data source.
        If _combo.Visible Then
          _pill.Visible = True
          _combo.Visible = False
        ElseIf _pill.Visible AndAlso Not _suppressHide Then
          _pill.Visible = False
        End If
      Finally
        _syncing = False
      End Try
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub


  '=================================================================================================
  ' Shows/hides the pill, with the combo sync suppressed while it does so.
  Public Sub SetVisible(value As Boolean)
    Try
      _suppressHide = True
      _pill.Visible = value
      _suppressHide = False
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub

  '=================================================================================================
  ' Opens a drop-down menu of the combo's items.
  ' Each row carries the matching index in Tag and Checked marks the current selection; clicking a
  ' row hands the index to the combo so its selection wiring fires as normal.
  Private Sub OnPillClick(sender As Object, e As EventArgs)
    Try
      ' Each click rebuilds the menu, so items, indexes and the checked row always match the
      ' combo at that moment.
      If _menu IsNot Nothing Then _menu.Dispose()
      _menu = New ContextMenuStrip

      '--- Styled to the plugin panel, drawn by the pill menu renderer
      _menu.ShowImageMargin = False
      _menu.ShowCheckMargin = False
      _menu.BackColor = Template.BACKGROUND_COLOR
      _menu.ForeColor = Template.FORE_COLOR
      _menu.Font = _pill.Font
      _menu.Renderer = New PillMenuRenderer()
      _menu.DropShadowEnabled = True

      '--- Vertical padding baked into the menu itself -> the distance between the top/bottom rows
      '--- and the rounded border stays constant
      _menu.Padding = New Padding(0, MENU_ROW_PAD_Y, 0, MENU_ROW_PAD_Y)

      '--- Right-side clearance for the ✓ tick (drawn by the renderer in its reserved slot)
      '--- + the extra width that keeps every row at least as wide as the pill
      Dim checkSlot = 23 + ExtraMenuWidth()
      ' 23 matches TICK_PAD + TICK_WIDTH (12 + 11), the slot the renderer reserves for the tick.
      For i As Integer = 0 To _combo.CBox.Items.Count - 1
        Dim item As New ToolStripMenuItem(ItemText(i))
        ' The index, not the item, goes in Tag so OnMenuItemClick can set SelectedIndex
        ' directly.
        item.Tag = i
        ' With SelectedIndex -1, no row is checked.
        item.Checked = (i = _combo.CBox.SelectedIndex)

        '--- Text left-padded TEXT_PAD from the edge, MENU_ROW_PAD_Y above and below;
        '--- the tick (renderer) sits in the reserved right slot
        item.Padding = New Padding(PillMenuRenderer.TEXT_PAD, MENU_ROW_PAD_Y, checkSlot, MENU_ROW_PAD_Y)
        item.TextAlign = ContentAlignment.MiddleLeft

        AddHandler item.Click, AddressOf OnMenuItemClick
        _menu.Items.Add(item)
      Next
      ' An empty combo shows no menu. The empty strip stays in _menu until the next click
      ' disposes it.
      If _menu.Items.Count = 0 Then Exit Sub

      ' Sizing and rounding wait for Opened, because the menu has no real dimensions until it is
      ' laid out.
      AddHandler _menu.Opened, AddressOf OnMenuOpened
      _menu.Show(_pill, _pill.DropDownOrigin)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub


  '=================================================================================================
  ' On open: round the drop-down and widen it to whatever the longest row actually renders at (the
  ' measured text plus menu trim plus every item's padding, in one pass). Never below the pill.
  Private Sub OnMenuOpened(sender As Object, e As EventArgs)
    Try
      If _menu Is Nothing Then Return

      '--- Longest row's actual preferred width (text + padding)
      Dim maxW As Integer = 0
      For Each it As ToolStripItem In _menu.Items
        ' Size.Empty asks for the unconstrained width, including each item's Padding.
        maxW = Math.Max(maxW, it.GetPreferredSize(Drawing.Size.Empty).Width)
      Next

      '--- maxW is the full drawn row width; add TRIM = Width - DisplayRectangle.Width so the
      '--- shown rows span the whole menu width
      Dim trim As Integer = Math.Max(0, _menu.Width - _menu.DisplayRectangle.Width)
      maxW += trim

      ' The menu is never narrower than the pill.
      maxW = Math.Max(maxW, _pill.Width)

      '--- Assigning an explicit Size disables the menu's auto-sizing
      If maxW > _menu.Width Then
        ' Height is read before AutoSize is turned off, so the rows keep the height already laid
        ' out.
        Dim h As Integer = _menu.Height
        _menu.AutoSize = False
        _menu.Size = New Size(maxW, h)
      End If

      '--- Round the menu (its own rounded Region) — rows are inset in OnRenderMenuItemBackground
      PillMenuRenderer.RoundMenu(_menu)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub


  '=================================================================================================
  ' How much each menu row's minimum width is padded out from its text (px), so every row is at
  ' least as wide as the pill.
  Private Function ExtraMenuWidth() As Integer
    Try
      '--- The measured text only spans the longest option -> pad every row's minimum width up to at
      '--- least the pill so they share one width.
      Dim maxText As Integer = 0
      For i As Integer = 0 To _combo.CBox.Items.Count - 1
        ' Measured with the pill's font, which the menu also uses, so the widths match the drawn
        ' rows.
        maxText = Math.Max(maxText, TextRenderer.MeasureText(ItemText(i), _pill.Font).Width)
      Next
      ' Example: longest text 60 gives 95 (60 + 12 + 12 + 11). A 120px pill then needs 25 extra,
      ' for a right padding of 48.
      maxText += PillMenuRenderer.TEXT_PAD + PillMenuRenderer.TICK_PAD + PillMenuRenderer.TICK_WIDTH   ' text pad + tick pad + the ✓ tick slot

      ' Zero when the text is already at least as wide as the pill.
      Return Math.Max(0, _pill.Width - maxText)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
    ' If measuring fails, 0 is returned and the rows just fit their text.
    Return 0
  End Function


  '=================================================================================================
  ' Plain-text label for combo item index, resolving DisplayMember properties.
  Private Function ItemText(index As Integer) As String
    Try
      Dim item As Object = _combo.CBox.Items(index)
      ' A Nothing item shows as an empty row.
      If item Is Nothing Then Return String.Empty

      Dim disp As String = _combo.CBox.DisplayMember
      If Not String.IsNullOrEmpty(disp) Then
        ' Only a public property with exactly that name is resolved. Otherwise the item's
        ' ToString is used.
        Dim p As PropertyInfo = item.GetType().GetProperty(disp)
        If p IsNot Nothing Then
          Return Convert.ToString(p.GetValue(item, Nothing))
        End If
      End If
      Return Convert.ToString(item)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
    Return String.Empty
  End Function


  '=================================================================================================
  ' Clicking a menu row selects that combo item, which fires the combo's selection events.
  Private Sub OnMenuItemClick(sender As Object, e As EventArgs)
    Try
      Dim it As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      ' Setting SelectedIndex raises the combo's change events, which resync the pill through
      ' OnComboChanged.
      If it IsNot Nothing Then _combo.CBox.SelectedIndex = CInt(it.Tag)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub

End Class
