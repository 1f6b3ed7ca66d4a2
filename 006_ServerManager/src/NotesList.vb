Namespace Forms

    ''' <summary>
    ''' The notes screen, hosted in the main window's extension panel: the note files kept under
    ''' &lt;log path&gt;\&lt;company&gt;\Notes (OFFLINE_PATH while no chat-log path LP is set, as
    ''' MoveNotesRevisionHistory moves them), and the text of the one selected.
    ''' </summary>
    Public Class NotesList
        Inherits Form

        Private ReadOnly lvwNotes As New ListView With {.Dock = DockStyle.Top, .Height = 220, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        Private ReadOnly txtNote As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .BackColor = Color.White}

        Public Sub New()
            Text = "Notes"
            FormBorderStyle = FormBorderStyle.None
            lvwNotes.Columns.Add("Note", 360)
            lvwNotes.Columns.Add("Modified", 140)
            lvwNotes.Columns.Add("Size", 80, HorizontalAlignment.Right)
            AddHandler lvwNotes.SelectedIndexChanged, AddressOf lvwNotes_SelectedIndexChanged
            Controls.Add(txtNote)
            Controls.Add(lvwNotes)
        End Sub

        Private Sub NotesList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Try
                Dim logpath = gLS.GetSettings(COMPANY_ID, "LP")
                Dim root = If(logpath Is Nothing OrElse String.IsNullOrEmpty(logpath.Value), OFFLINE_PATH, logpath.Value)
                Dim notes = IO.Path.Combine(root, CStr(COMPANY_ID), "Notes")
                If Not IO.Directory.Exists(notes) Then Return
                For Each f In IO.Directory.GetFiles(notes, "*", IO.SearchOption.AllDirectories).Select(Function(n) New IO.FileInfo(n)).OrderByDescending(Function(fi) fi.LastWriteTime)
                    Dim item = lvwNotes.Items.Add(f.FullName.Substring(notes.Length).TrimStart(IO.Path.DirectorySeparatorChar, "\"c))
                    item.SubItems.Add(f.LastWriteTime.ToString("yyyy-MM-dd HH:mm"))
                    item.SubItems.Add(f.Length.ToString())
                    item.Tag = f.FullName
                Next
            Catch ex As Exception
                AppendFile("NotesList_Load", ex)
            End Try
        End Sub

        Private Sub lvwNotes_SelectedIndexChanged(sender As Object, e As EventArgs)
            Try
                If lvwNotes.SelectedItems.Count = 0 Then Return
                txtNote.Text = IO.File.ReadAllText(CStr(lvwNotes.SelectedItems(0).Tag))
            Catch ex As Exception
                AppendFile("lvwNotes_SelectedIndexChanged", ex)
            End Try
        End Sub

    End Class

End Namespace
