' Code-behind for a users form: it styles three labels, marks the right-clicked row before the
' user context menu opens, and lets typed letters or digits start a user search in either of two
' grids. It also defines a menu item type that carries a value and an instant-send string, and two
' comparers for "|^|"-delimited recent-entry keys. Both comparers put pinned entries from
' RecentCollection first. One then orders by newer ChatTime and the other goes straight to the row
' order of the DataTable given to the constructor. With the parameterless constructor dt stays
' Nothing, so every lookup fails, is logged, and Compare returns 0.
Imports System.ComponentModel
Imports OM.Common

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Applies 11-point regular Calibri and GDI text rendering to the three labels inside one
    ''' suspended layout pass.
    ''' </summary>
    Private Sub ApplyFontToControls()
        Try
            SuspendLayout()
            lblAllUser.Font = New Font("Calibri", 11, FontStyle.Regular)
            lblFavouriteUser.Font = New Font("Calibri", 11, FontStyle.Regular)
            lblRecent.Font = New Font("Calibri", 11, FontStyle.Regular)

            ' False makes the labels draw through TextRenderer (GDI) instead of GDI+ Graphics,
            ' which changes text measurement and spacing.
            lblAllUser.UseCompatibleTextRendering = False
            lblFavouriteUser.UseCompatibleTextRendering = False
            lblRecent.UseCompatibleTextRendering = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' ResumeLayout sits outside the Try, so layout resumes even when a font assignment throws
        ' and is only logged.
        ResumeLayout()
    End Sub
    Private Sub mnuUser_Opening(ByVal sender As Object, ByVal e As CancelEventArgs) Handles mnuUser.Opening
        Try
            Dim Grid As DataGridView = GetDataGridVisible()
            ' SelIndex is range-checked against the visible grid's rows, so a stale index or a
            ' shortened list does not address a missing row.
            If SelIndex >= 0 AndAlso SelIndex < Grid.Rows.Count Then
                If Grid.Visible Then
                    ' Flags the first cell of the selected row as right-clicked and repaints only
                    ' that cell; if the cell is not a TextAndImageCell the cast throws, is logged,
                    ' and the menu still opens.
                    CType(Grid.Item(0, SelIndex), TextAndImageCell).mouserightclickrow = True
                    Grid.UpdateCellValue(0, SelIndex)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves both user grids; sender decides which grid is searched.
    ''' </summary>
    Private Sub dgvUsers_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dgvUsers.KeyPress, dgvFilterUsers.KeyPress
        Try
            Dim dg As DataGridView = CType(sender, DataGridView)
            ' Only letters and digits start a search, lowercased so "A" and "a" search alike;
            ' every other key passes through untouched.
            If Char.IsLetterOrDigit(e.KeyChar) Then
                Dim ch As Char = Char.ToLower(e.KeyChar)
                StartToSearchUser(dg, ch)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Class DynamicToolStripMenuItem
        Inherits ToolStripMenuItem

        ''' <summary>
        ''' The value is appended in parentheses unless the text equals the translated preset label,
        ''' e.g. value "5" and text "Hello" give "Hello (5)"; Tag keeps the bare value and
        ''' instantsend the third argument.
        ''' </summary>
        Sub New(ByVal value As String, ByVal text As String, ByVal instant As String, ByVal handler As EventHandler)
            If text.Equals(ChangeLanguageForText("Preset Settings")) Then
                Me.Text = text
            Else
                Me.Text = text + " (" + value + ")"
            End If

            Me.Visible = True
            Me.Tag = value
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
            Me.instantsend = instant
            AddHandler Me.Click, handler
        End Sub

        Public instantsend As String
    End Class

    ''' <summary>
    ''' Keys need a fourth "|^|" field holding the email used for the pinned and chat-time lookups.
    ''' </summary>
    Class CDataGridViewRecentOpenedChatComparer
        Inherits Comparer(Of String)

        Private dt As DataTable
        Private TXTSEPARATOR As String = "|^|"
        Public Sub New()
        End Sub
        Public Sub New(ByVal dtt As DataTable)
            dt = dtt
        End Sub
        Public Overloads Overrides Function Compare(ByVal x As String, ByVal y As String) As Integer
            Dim xx, yy As String
            xx = x
            yy = y
            ' Fields 0 and 1 are read before the Try, so a key with no separator throws out of
            ' Compare instead of being logged.
            Dim xxx As String() = Split(xx, TXTSEPARATOR)
            Dim yyy As String() = Split(yy, TXTSEPARATOR)
            Dim xname As String = xxx(1)
            Dim yname As String = yyy(1)
            Dim xallMsg As String = xxx(0)
            Dim yallMsg As String = yyy(0)
            Dim xEmail As String = ""
            Dim yEmail As String = ""
            Dim indexX As Integer = 0
            Dim indexY As Integer = 0
            Try
                xEmail = xxx(3)
                yEmail = yyy(3)

                ' Takes the first row whose column 0 contains the whole key as a substring; with
                ' no match the index stays 0, tying with a key in row 0.
                Dim row As DataRow = dt.AsEnumerable().Where(Function(dr) dr(0).Contains(String.Format("{0}", xx))).FirstOrDefault
                If row IsNot Nothing Then
                    indexX = dt.Rows.IndexOf(row)

                End If
                Dim rowY As DataRow = dt.AsEnumerable().Where(Function(dr) dr(0).Contains(String.Format("{0}", yy))).FirstOrDefault
                If rowY IsNot Nothing Then
                    indexY = dt.Rows.IndexOf(rowY)

                End If



                Dim rInfo As RecentInfo = RecentCollection.GetRecent(xEmail)
                Dim rInfoy As RecentInfo = RecentCollection.GetRecent(yEmail)

                Dim extendsargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(xEmail)
                Dim extendsargsy As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(yEmail)
                ' A pinned entry sorts before an unpinned one. Two pinned entries fall through to
                ' the time order.
                If rInfo IsNot Nothing AndAlso rInfo.istop AndAlso Not (rInfoy IsNot Nothing AndAlso rInfoy.istop) Then
                    Return -1
                End If
                If rInfoy IsNot Nothing AndAlso rInfoy.istop AndAlso Not (rInfo IsNot Nothing AndAlso rInfo.istop) Then
                    Return 1
                End If

                ' Time decides only when both entries have chat args: x newer than y returns -1,
                ' placing x first; equal times pass the empty ElseIf and the function ends
                ' returning 0.
                If extendsargs IsNot Nothing AndAlso extendsargsy IsNot Nothing Then
                    If extendsargs.ChatTime > extendsargsy.ChatTime Then
                        Return -1
                    ElseIf extendsargs.ChatTime >= extendsargsy.ChatTime Then
                    Else
                        Return 1
                    End If
                Else
                    ' Fallback keeps the table's order: x in row 5 and y in row 2 returns 1, so x
                    ' sorts after y.
                    If indexX > indexY Then
                        Return 1
                    Else
                        If indexX < indexY Then
                            Return -1
                        Else
                            Return 0
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure, such as a key with fewer than four fields or dt being Nothing, is
                ' logged and Compare returns 0, treating the pair as equal.
                Func.LogData(ex)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Same key format and pinned-first rule as the opened-chat comparer, but with no ChatTime
    ''' step, so unpinned or both-pinned pairs follow dt's row order.
    ''' </summary>
    Class CDataGridViewRecentComparer
        Inherits Comparer(Of String)

        Private dt As DataTable
        Private TXTSEPARATOR As String = "|^|"
        Public Sub New()
        End Sub
        Public Sub New(ByVal dtt As DataTable)
            dt = dtt
        End Sub
        Public Overloads Overrides Function Compare(ByVal x As String, ByVal y As String) As Integer
            Dim xx, yy As String
            xx = x
            yy = y
            Dim xxx As String() = Split(xx, TXTSEPARATOR)
            Dim yyy As String() = Split(yy, TXTSEPARATOR)
            Dim xname As String = xxx(1)
            Dim yname As String = yyy(1)
            Dim xallMsg As String = xxx(0)
            Dim yallMsg As String = yyy(0)
            Dim xEmail As String = ""
            Dim yEmail As String = ""
            Dim indexX As Integer = 0
            Dim indexY As Integer = 0
            Try
                xEmail = xxx(3)
                yEmail = yyy(3)

                Dim row As DataRow = dt.AsEnumerable().Where(Function(dr) dr(0).Contains(String.Format("{0}", xx))).FirstOrDefault
                If row IsNot Nothing Then
                    indexX = dt.Rows.IndexOf(row)

                End If
                Dim rowY As DataRow = dt.AsEnumerable().Where(Function(dr) dr(0).Contains(String.Format("{0}", yy))).FirstOrDefault
                If rowY IsNot Nothing Then
                    indexY = dt.Rows.IndexOf(rowY)

                End If
                Dim rInfo As RecentInfo = RecentCollection.GetRecent(xEmail)
                Dim rInfoy As RecentInfo = RecentCollection.GetRecent(yEmail)
                ' A pinned entry beats an unpinned one in either direction; two pinned entries go
                ' on to the row-order step.
                If rInfo IsNot Nothing Then

                    If rInfo.istop AndAlso Not (rInfoy IsNot Nothing AndAlso rInfoy.istop) Then
                        Return -1

                    End If

                End If
                If rInfoy IsNot Nothing Then

                    If rInfoy.istop AndAlso Not (rInfo IsNot Nothing AndAlso rInfo.istop) Then

                        Return 1
                    End If
                End If


                If indexX > indexY Then
                    Return 1
                Else
                    If indexX < indexY Then
                        Return -1
                    Else
                        Return 0
                    End If
                End If

            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End Function
    End Class


    Partial Class CDataGridViewFilterComparer
        Implements System.Collections.IComparer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Stores the column index in m_Col and the flag in filter.
        ''' </summary>
        Public Sub New(ByVal column As Integer, ByVal filtter As Boolean)
            m_Col = column
            filter = filtter
        End Sub

    End Class

End Class
