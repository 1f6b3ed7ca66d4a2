' Hosts the workflow screens inside this form, using two stacked panels. The workflow list is
' embedded in pnlMain when the form loads. The AddWorkflow editor is embedded in pnlChild when the
' shared AddWorkflow event fires. When the CloseWorkflow event fires, the editor is disposed and
' pnlMain is brought back to the front. Theme and workflow event handlers are attached on Load and
' detached on FormClosed.
Imports OM.Common.Template
Imports OM.Common
Imports OM.Packet.DataControl.WorkflowManagement

Public Class WorkflowMain

    Public Sub New()
        InitializeComponent()
        ' Double buffering on the form and every child control reduces flicker when the embedded
        ' forms repaint or swap panels.
        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        ' Colors are applied once here, before the form is first shown; OnThemeChange reapplies
        ' them later.
        SetBGColor()
    End Sub


    Private Sub WorkflowMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            SetName()
            LoadListWorkFlow()
            ' The shared events hold delegates to this instance, so RemoveHandlers must run on
            ' FormClosed to release them.
            AddHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Handlers"

    Private Sub AddHandlers()
        Try
            AddHandler Common.Template.OnThemeChange, AddressOf OnThemeChange
            AddHandler WorkflowEventHandlers.AddWorkflow, AddressOf OnAddWorkflow
            AddHandler WorkflowEventHandlers.CloseWorkflow, AddressOf OnCloseWorkflow
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler Common.Template.OnThemeChange, AddressOf OnThemeChange
            RemoveHandler WorkflowEventHandlers.AddWorkflow, AddressOf OnAddWorkflow
            RemoveHandler WorkflowEventHandlers.CloseWorkflow, AddressOf OnCloseWorkflow
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnThemeChange()
        Try
            SetBGColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised through WorkflowEventHandlers with the workflow id and user name that the new
    ''' AddWorkflow form is built with.
    ''' </summary>
    Private Sub OnAddWorkflow(ByVal id As Long, ByVal userName As String)
        Try
            LoadAddWorkFlow(id, userName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnCloseWorkflow()
        Try
            ' Closing the editor leaves pnlChild without an AddWorkflow, so the next add event can
            ' open one again.
            DisposeChildForms(pnlChild)
            pnlMain.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Sub"

    Private Sub SetName()
        Try
            Me.Text = String.Format("{0} - {1}", ChangeLanguageForText("Workflow"), PRODUCT_NAME)
            lblTitle.Text = Me.Text
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Overloads Sub SetBGColor()
        Try
            ' The base form's SetBGColor receives the theme flag, border colour, inactive
            ' background and converted active colour; both panels then take the shared background.
            MyBase.SetBGColor(IS_DARK_THEME, ACTIVE_BORDER_COLOR, POPUP_INACTIVE_BG_COLOR, OM.Common.Modcommon.FromColor(ACTIVE_BG_COLOR2))
            Me.pnlMain.BackColor = BACKGROUND_COLOR
            Me.pnlChild.BackColor = BACKGROUND_COLOR
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function CheckFormExists(ByVal fType As Type) As Boolean
        Try
            ' Matches on the exact runtime type, so a subclass of fType does not count as
            ' existing.
            For Each cx As Control In pnlChild.Controls
                If cx.[GetType]() Is fType Then
                    Return True
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try

        Return False
    End Function

    Private Sub LoadListWorkFlow()
        Try
            If CheckFormExists(GetType(WorkflowList)) Then
                Return
            End If

            Dim frmWorkflowList As New WorkflowList()
            LoadSubForm(frmWorkflowList, pnlMain)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadAddWorkFlow(ByVal id As Long, ByVal userName As String)
        Try
            ' A second add event while an editor is already open is ignored, so at most one
            ' AddWorkflow sits in pnlChild.
            If CheckFormExists(GetType(AddWorkflow)) Then
                Return
            End If

            pnlChild.BringToFront()
            Dim frmAddWorkflow As New AddWorkflow(id, userName)
            ' Init runs before the form is embedded and shown.
            frmAddWorkflow.Init()
            LoadSubForm(frmAddWorkflow, pnlChild)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub LoadSubForm(ByVal childForm As Form, ByVal pnl As Panel)
        Try
            DisposeChildForms(pnl)

            ' A Form must stop being top-level before WinForms lets it be added to another
            ' control's Controls collection.
            childForm.TopLevel = False
            childForm.Dock = DockStyle.Fill
            pnl.Controls.Add(childForm)
            childForm.Show()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub DisposeChildForms(ByVal pnl As Panel)
        Try
            If pnl.Controls.Count > 0 Then
                For Each cx As Control In pnl.Controls
                    ' Only AddWorkflow forms are closed and disposed; any other control in the
                    ' panel is left in place.
                    If cx.GetType() Is GetType(AddWorkflow) Then
                        CType(cx, Form).Close()
                        cx.Dispose()
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CloseMe()
        Try
            ' Close raises FormClosed, which detaches the shared event handlers before the form is
            ' disposed.
            Me.Close()
            Me.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    Private Sub WorkflowMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
