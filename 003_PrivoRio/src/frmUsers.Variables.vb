' Holds the users form's state: two DataTables, selection and key-tracking fields, and display
' settings. The constructor builds the designer controls, enables double buffering on both grids,
' the form and its child controls, then applies fonts. BeginBulkLoad and EndBulkLoad bracket a
' batch of row changes. The first sets _isBulkLoading and suspends the grid's layout, and the
' second commits both tables, sorts, updates the row count, then clears the flag and resumes
' drawing, so callers should pair them.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Drawing

Imports OM
Imports OM.BL
Imports OM.DL
Imports OM.BL.ClsSettings
Imports OM.Common.Func
Imports OM.Common.ThemeClass
Imports PrivoRio.Output_Classes
Imports System.Web
Imports OM.Common
Imports OM.DragDrop.Class_InRich
Imports System.Collections.Concurrent
Imports OM.DatabaseHelper
Imports OM.OMDB.DTO
#End Region

Partial Public Class frmUsers
    Inherits Form

#Region "Controls"

#End Region

#Region "Events"

#Region "Form Events"
#End Region

#End Region

#Region "Variables"
    ReadOnly Hideuserstable As New DataTable
    Friend userstable As New DataTable
    Private userInitiatedSelection As Boolean = False
    Private SelIndex As Integer = -1
    Private Selrowkey As String = ""
    Private SeloldIndex As Integer = -1
    Private ReadOnly TXTSEPARATOR As String = "|^|"
    Private ActiveChat As String = String.Empty
    Private Reload As Boolean = False
    Private isfiledrop As Boolean = True
    Private LoadPrevMsg As Boolean = False
    Private _bubbledash As Boolean = False
    Private SearchLastMessageId As String = ""
    Private monthCnt As Integer = 0

    Private prevuserLogLst As New List(Of UserViewLog)
    Private _selrow As Boolean = False
    Private _Tabclickcount As Integer = 0
    Private _cmove As Integer = -1
    Private opacityvalue As Single = 0.7
    Private _ctrlkeyheld As Boolean = False
    Private _rightbutton As Boolean = False
    Private _recenttopkey As String = ""
    Private _hideofflineusers As Boolean = False
    Private _ctrlSelectedUsers As New Hashtable
    Friend changegrid As Boolean = True
    ReadOnly tip As New ToolTip
    Private _cellFontSizeKey As Integer = -1
    Private _scrollbarToggleValue As Integer = -1
    Private rindex As Integer = 0
    Private _isBulkLoading As Boolean = False
#End Region

#Region "Constructor"
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        DoubleBufferedDatagrid(dgvUsers, True)
        DoubleBufferedDatagrid(dgvFilterUsers, True)
        DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        ApplyFontToControls()
    End Sub
#End Region

#Region "BulkLoadBalancing"
    Public Sub BeginBulkLoad()
        Try
            _isBulkLoading = True
            ' Layout stays paused until EndBulkLoad calls ResumeLayout, so an unpaired call leaves
            ' the grid frozen.
            dgvUsers.SuspendLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub EndBulkLoad()
        Try

            ' AcceptChanges commits added and modified rows and drops deleted ones before sorting
            ' and counting.
            userstable.AcceptChanges()
            Hideuserstable.AcceptChanges()

            SortGrid()

            SetGridRowCount()
        Catch ex As Exception
            LogData(ex)
        Finally
            ' Because this is in Finally, the flag clears and the grid resumes even if sorting or
            ' counting throws.
            _isBulkLoading = False

            dgvUsers.ResumeLayout()
            dgvUsers.Invalidate()
        End Try
    End Sub

#End Region

End Class
