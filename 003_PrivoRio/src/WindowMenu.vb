''' <summary>
''' The system menu of a borderless window (frmResize): shown on a right-click of the taskbar
''' button, its choices come back as SystemEvent with the SC_ command to run.
''' </summary>
Public Class WindowMenu
    Inherits NativeWindow

    Private Const WM_SYSMENU As Integer = &H313
    Private Const SC_RESTORE As Integer = &HF120
    Private Const SC_MINIMIZE As Integer = &HF020
    Private Const SC_MAXIMIZE As Integer = &HF030
    Private Const SC_CLOSE As Integer = &HF060

    Private ReadOnly _form As Form
    Private ReadOnly _menu As New ContextMenuStrip()

    Public Event SystemEvent As WindowMenuEventHandler

    Public Sub New(form As Form)
        _form = form
        AddItem("Restore", SC_RESTORE)
        AddItem("Minimize", SC_MINIMIZE)
        AddItem("Maximize", SC_MAXIMIZE)
        _menu.Items.Add(New ToolStripSeparator())
        AddItem("Close", SC_CLOSE)
        AddHandler form.HandleCreated, Sub() AssignHandle(form.Handle)
        AddHandler form.HandleDestroyed, Sub() ReleaseHandle()
    End Sub

    Private Sub AddItem(text As String, command As Integer)
        Dim item = _menu.Items.Add(text)
        AddHandler item.Click, Sub() RaiseEvent SystemEvent(Me, New WindowMenuEventArgs(command))
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_SYSMENU Then
            _menu.Items(0).Enabled = _form.WindowState <> FormWindowState.Normal
            _menu.Items(2).Enabled = _form.WindowState <> FormWindowState.Maximized
            _menu.Show(Cursor.Position)
            Return
        End If
        MyBase.WndProc(m)
    End Sub

End Class
