' Provides user-list handlers for the frmUsers form and the comparers that order its rows. Dates
' get a short label that depends on how far they lie from today. A grid resize or a click on the
' more label drives loading of earlier messages, and the shared LoadPrevMsg flag keeps the two
' paths from overlapping. The pause menu items all route to one routine. Before the context menu
' opens, the right-clicked row is marked. The comparers parse "|^|"-separated strings and put
' pinned recent entries first, then sort by chat time or by position in a DataTable.
Imports System.Media
Imports OM.DragDrop
Imports OM.Common
Imports OM.ChatCommands
Imports OM.RD
Imports OM.User
Imports OM.OMDB
Imports System.ComponentModel

Partial Public Class frmUsers

    ''' <summary>
    ''' Compares calendar days, not elapsed hours: a time of 23:50 yesterday checked at 00:05 today
    ''' gives a difference of 1 and shows "Yesterday". If an exception is logged, the function falls
    ''' off its end and returns Nothing.
    ''' </summary>
    Private Function FormatSearchDate(dt As DateTime) As String
        Try

            Const DAY_INTERAL As DateInterval = DateInterval.Day
            Dim ItemDate = dt.Date
            Dim sText As String
            ' The difference is positive for past days, so a future date gives a negative value
            ' and takes the Case Else branch.
            Select Case DateDiff(DAY_INTERAL, ItemDate, Now.Date)
                Case 0
                    sText = dt.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
                Case 1
                    sText = "Yesterday"
                Case Else
                    Dim sFormat As String = "MMM/dd/yyyy"
                    If dt.Year = Now.Year Then
                        sFormat = "MMM/dd"
                    End If
                    ' No culture is passed here, unlike the time branch, so the month abbreviation
                    ' and the "/" date separator follow the current culture.
                    sText = dt.ToString(sFormat)
            End Select

            Return sText
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub dgvFilterUsers_SizeChanged(sender As Object, e As EventArgs) Handles dgvFilterUsers.SizeChanged
        Try
            ' Rows are rechecked only once the form exists, while no earlier-message load is
            ' running, and when the user log view is selected.
            If Not Me.Created OrElse LoadPrevMsg OrElse Not USER_LOG_SELECTED Then Return
            CheckRowsAndShowMoreLabel()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblMore_Click(sender As Object, e As EventArgs) Handles lblMore.Click
        Try
            ' The flag is set first, so the SizeChanged handler stays idle during the load that
            ' the next calls start.
            LoadPrevMsg = True
            ToggleMoreLabel(False)
            PressEnterLabelSearchLog("B")
            StartPreviousMessageTimer()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The four pause handlers differ only in which menu item they pass to the shared
    ''' PauseNotifications routine.
    ''' </summary>
    Private Sub mnuFor30minutes_Click(sender As Object, e As EventArgs) Handles mnuFor30minutes.Click
        PauseNotifications(mnuFor30minutes)
    End Sub

    Private Sub mnuFor1hour_Click(sender As Object, e As EventArgs) Handles mnuFor1hour.Click
        PauseNotifications(mnuFor1hour)
    End Sub

    Private Sub mnuFor2hours_Click(sender As Object, e As EventArgs) Handles mnuFor2hours.Click
        PauseNotifications(mnuFor2hours)
    End Sub

    Private Sub mnuUntilTomorrow_Click(sender As Object, e As EventArgs) Handles mnuUntilTomorrow.Click
        PauseNotifications(mnuUntilTomorrow)
    End Sub

    Private Sub ApplyFontToControls()
        Try
            ' Layout stays suspended while three fonts change, so the labels are laid out once
            ' instead of after each assignment.
            Me.SuspendLayout()

            lblAllUser.Font = New Font("Calibri", 11, System.Drawing.FontStyle.Regular)
            lblFavouriteUser.Font = New Font("Calibri", 11, System.Drawing.FontStyle.Regular)
            lblRecent.Font = New Font("Calibri", 11, System.Drawing.FontStyle.Regular)

            lblAllUser.UseCompatibleTextRendering = False
            lblFavouriteUser.UseCompatibleTextRendering = False
            lblRecent.UseCompatibleTextRendering = False
        Catch ex As Exception
            LogData(ex)
        End Try
        ' This sits outside the Try, so layout resumes even if a font assignment throws.
        Me.ResumeLayout()
    End Sub

    Private Sub mnuUser_Opening(sender As Object, e As CancelEventArgs) Handles mnuUser.Opening
        Try
            Dim dgvTemp As DataGridView = GetDataGridVisible()

            ' SelIndex is checked against the grid that is visible now, because it may point past
            ' that grid's rows.
            If SelIndex >= 0 AndAlso SelIndex < dgvTemp.Rows.Count AndAlso dgvTemp.Visible Then
                ' The cast expects column 0 to hold a TextAndImageCell. Any other cell type
                ' throws, and that exception is logged. UpdateCellValue then repaints the cell so
                ' the flag shows.
                CType(dgvTemp(0, SelIndex), TextAndImageCell).mouserightclickrow = True
                dgvTemp.UpdateCellValue(0, SelIndex)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles dgvUsers.KeyPress, dgvFilterUsers.KeyPress
        Try
            Dim dgv As DataGridView = DirectCast(sender, DataGridView)
            ' The handler is shared by both grids. Only letters and digits start a search, and
            ' they are lowercased first, so "A" and "a" search alike.
            If Char.IsLetterOrDigit(e.KeyChar) Then
                Dim ch As Char = Char.ToLower(e.KeyChar)
                StartToSearchUser(dgv, ch)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A menu item whose Tag keeps the raw value. For example, value "5" with text "Away" displays
    ''' "Away (5)", but the localized "Preset Settings" text is shown without the suffix.
    ''' </summary>
    Public Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem


        Public instantsend As String
        Public Sub New(value As String, text As String, instant As String, ByVal handler As EventHandler)
            If text.Equals(ChangeLanguageForText("Preset Settings")) Then
                Me.Text = text
            Else
                Me.Text = text & " (" & value & ")"
            End If

            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            instantsend = instant
            AddHandler Me.Click, handler
        End Sub
    End Class

    ''' <summary>
    ''' Orders "|^|"-separated strings, using field 3 as the name for the lookups. A string with
    ''' fewer than two fields throws before the Try and reaches the sort. A string with fewer than
    ''' four fields throws inside the Try, is logged, and yields 0, so the pair counts as equal.
    ''' </summary>
    Public Class CDataGridViewRecentOpenedChatComparer
        Inherits Comparer(Of String)

        Private dt As DataTable
        Private TXTSEPARATOR As String = "|^|"

        Public Sub New()
        End Sub

        Public Sub New(ByVal dtt As DataTable)
            dt = dtt
        End Sub

        Public Overrides Function Compare(x As String, y As String) As Integer
            Dim username1() As String = Strings.Split(x, TXTSEPARATOR)
            Dim username2() As String = Strings.Split(y, TXTSEPARATOR)
            Dim Fullname1 As String = username1(1)
            Dim Fullname2 As String = username2(1)
            Dim Favorite1 As String = username1(0)
            Dim Favorite2 As String = username2(0)
            Dim Name1 As String = ""
            Dim Name2 As String = ""
            Dim FilterIndex1 As Integer = 0
            Dim FilterIndex2 As Integer = 0
            Try

                Name1 = username1(3)
                Name2 = username2(3)

                ' Takes the first table row whose column 0 contains the whole string, which is a
                ' containment test, not an equality test. When no row matches, the index stays 0,
                ' the same as the first row.
                Dim drFromtdData As DataRow = dt.AsEnumerable.Where(Function(row) row(0).Contains(String.Format("{0}", x))).FirstOrDefault
                If drFromtdData IsNot Nothing Then
                    FilterIndex1 = dt.Rows.IndexOf(drFromtdData)
                End If
                Dim drFromtdData1 As DataRow = dt.AsEnumerable.Where(Function(row) row(0).Contains(String.Format("{0}", y))).FirstOrDefault
                If drFromtdData1 IsNot Nothing Then
                    FilterIndex2 = dt.Rows.IndexOf(drFromtdData1)
                End If

                Dim recent1 As RecentInfo = RecentCollection.GetRecent(Name1)
                Dim recent2 As RecentInfo = RecentCollection.GetRecent(Name2)

                Dim objargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Name1)
                Dim objargs1 As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Name2)
                ' A pinned (istop) entry sorts ahead of an unpinned one, and a missing recent
                ' entry counts as unpinned. Two pinned entries fall through to the ordering below.
                If recent1 IsNot Nothing AndAlso recent1.istop AndAlso Not (recent2 IsNot Nothing AndAlso recent2.istop) Then
                    Return -1
                End If
                If recent2 IsNot Nothing AndAlso recent2.istop AndAlso Not (recent1 IsNot Nothing AndAlso recent1.istop) Then
                    Return 1
                End If


                ' Chat times decide only when both entries have chat args. The later time comes
                ' first, so 10:05 against 10:00 returns -1. Equal times return 0, because the >=
                ' test is reached only after > has failed.
                If objargs IsNot Nothing AndAlso objargs1 IsNot Nothing Then
                    If objargs.ChatTime > objargs1.ChatTime Then
                        Return -1
                    ElseIf objargs.ChatTime >= objargs1.ChatTime Then
                        Return 0
                    Else
                        Return 1
                    End If

                Else
                    ' With chat args missing on either side, the lower table index sorts first.
                    If FilterIndex1 > FilterIndex2 Then
                        Return 1
                    ElseIf FilterIndex1 < FilterIndex2 Then
                        Return -1
                    Else
                        Return 0
                    End If
                End If


            Catch ex As Exception
                LogData(ex)
            End Try


        End Function

    End Class

    ''' <summary>
    ''' Uses the same string parsing, containment lookup and pin rule as the opened-chat comparer,
    ''' including returning 0 after a logged exception.
    ''' </summary>
    Public Class CDataGridViewRecentComparer
        Inherits Comparer(Of String)

        Private dt As DataTable
        Private TXTSEPARATOR As String = "|^|"

        Public Sub New()
        End Sub

        Public Sub New(ByVal dtt As DataTable)
            dt = dtt
        End Sub

        Public Overrides Function Compare(x As String, y As String) As Integer

            Dim username1() As String = Strings.Split(x, TXTSEPARATOR)
            Dim username2() As String = Strings.Split(y, TXTSEPARATOR)
            Dim Fullname1 As String = username1(1)
            Dim Fullname2 As String = username2(1)
            Dim Favorite1 As String = username1(0)
            Dim Favorite2 As String = username2(0)
            Dim Name1 As String = ""
            Dim Name2 As String = ""
            Dim FilterIndex1 As Integer = 0
            Dim FilterIndex2 As Integer = 0
            Try

                Name1 = username1(3)
                Name2 = username2(3)

                Dim drFromtdData As DataRow = dt.AsEnumerable.Where(Function(row) row(0).Contains(String.Format("{0}", x))).FirstOrDefault
                If drFromtdData IsNot Nothing Then
                    FilterIndex1 = dt.Rows.IndexOf(drFromtdData)
                End If
                Dim drFromtdData1 As DataRow = dt.AsEnumerable.Where(Function(row) row(0).Contains(String.Format("{0}", y))).FirstOrDefault
                If drFromtdData1 IsNot Nothing Then
                    FilterIndex2 = dt.Rows.IndexOf(drFromtdData1)
                End If

                Dim recent1 As RecentInfo = RecentCollection.GetRecent(Name1)
                Dim recent2 As RecentInfo = RecentCollection.GetRecent(Name2)


                ' Unlike the opened-chat comparer, chat times are never consulted. Only pin state
                ' and table order decide.
                If recent1 IsNot Nothing AndAlso recent1.istop AndAlso Not (recent2 IsNot Nothing AndAlso recent2.istop) Then
                    Return -1
                End If
                If recent2 IsNot Nothing AndAlso recent2.istop AndAlso Not (recent1 IsNot Nothing AndAlso recent1.istop) Then
                    Return 1
                End If


                ' Ties among pinned or unpinned entries follow table order: x at row 2 against y
                ' at row 5 returns -1, and two unmatched strings both sit at index 0 and compare
                ' equal.
                If FilterIndex1 > FilterIndex2 Then
                    Return 1
                ElseIf FilterIndex1 < FilterIndex2 Then
                    Return -1
                Else
                    Return 0
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

        End Function
    End Class

    Partial Public Class CDataGridViewFilterComparer
        Implements IComparer

        ''' <summary>
        ''' Set only through the two-argument constructor. The parameterless constructor leaves the
        ''' column at 0 and filter at False.
        ''' </summary>
        Private m_Col As Integer
        Private filter As Boolean = False
        Public Sub New()
        End Sub

        Public Sub New(ByVal column As Integer, filtter As Boolean)
            m_Col = column
            filter = filtter
        End Sub

    End Class

End Class
