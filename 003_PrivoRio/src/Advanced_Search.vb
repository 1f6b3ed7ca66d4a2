''' <summary>
''' The advanced-search panel of the view-log window: keyword, from/to user, days and kind of
''' message are put together into the search text the view log understands
''' ("keyword from:(name) days:7 is:image") and searched.
''' </summary>
Public Class Advanced_Search
    Inherits Form

    Private ReadOnly _owner As frmViewLog
    Private ReadOnly _txtKeyword As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly _cboDirection As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _txtUser As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly _nudDays As New NumericUpDown With {.Dock = DockStyle.Top, .Minimum = 0, .Maximum = 3650}
    Private ReadOnly _cboIs As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly _btnSearch As New Button With {.Dock = DockStyle.Top}

    Public Sub New(owner As frmViewLog)
        _owner = owner
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Owner = owner
        Height = 190
        Location = owner.PointToScreen(New Point(owner.pnlTop3.Left, owner.pnlTop3.Bottom))
        _cboDirection.Items.AddRange({"from/to", "from", "to"})
        _cboDirection.SelectedIndex = 0
        _cboIs.Items.AddRange({"", "file", "image", "audiovideo", "wordexcelpdf", "link", "others", "starred", "poll", "groupchat", "announcement"})
        _cboIs.SelectedIndex = 0
        _btnSearch.Text = ChangeLanguageForText("Search")
        For Each c As Control In {_btnSearch, _cboIs, _nudDays, _txtUser, _cboDirection, _txtKeyword}
            Controls.Add(c)
        Next
        AddHandler _btnSearch.Click, AddressOf Search
        AddHandler Deactivate, Sub() CloseAdvancedSearch()
    End Sub

    ''' <summary>The search text for the chosen filters.</summary>
    Private Function BuildSearchText() As String
        Dim parts As New List(Of String)
        If _txtKeyword.Text.Trim <> "" Then parts.Add(_txtKeyword.Text.Trim)
        If _txtUser.Text.Trim <> "" Then parts.Add(_cboDirection.Text & ":(" & _txtUser.Text.Trim & ")")
        If _nudDays.Value > 0 Then parts.Add("days:" & CInt(_nudDays.Value))
        If _cboIs.Text <> "" Then parts.Add("is:" & _cboIs.Text)
        Return String.Join(" ", parts)
    End Function

    Private Sub Search(sender As Object, e As EventArgs)
        Try
            _owner.txtFilterSearch.TBox.Text = BuildSearchText()
            CloseAdvancedSearch()
            _owner.SearchFilter()
        Catch ex As Exception
            LogData("Advanced_Search-Search", ex)
        End Try
    End Sub

    Public Sub CloseAdvancedSearch()
        Try
            If IsDisposed Then Exit Sub
            Hide()
            _owner.OnADFormClosed()
            Close()
        Catch ex As Exception
            LogData("Advanced_Search-CloseAdvancedSearch", ex)
        End Try
    End Sub

End Class
