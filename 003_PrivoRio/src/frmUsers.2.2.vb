' Part of the users form: it sets up double buffering on both user grids and on every control,
' applies fonts, and brackets bulk loading of user rows. BeginBulkLoad and EndBulkLoad work as a
' pair. The first sets _isBulkLoading and suspends dgvUsers layout. The second commits both user
' tables, sorts and recounts, and then restores the flag and layout even if that work fails.
#Region "Options"
Option Explicit On
Option Infer Off
#End Region

#Region "Imports"
Imports System.Drawing
Imports OM.Common
Imports OM.FFmpegLib
Imports OM.FFmpegAudioConverter
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports OM.ChatCommands
Imports System.Web.HttpUtility
Imports System.Web
Imports OM.DragDrop
Imports OM.Packet
Imports OM.BubbleConverter
Imports OM.Client
Imports OM.File
Imports OM.User
Imports OM.Snip
Imports OM.Plugin
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Security.Cryptography
Imports OM.UserControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Media
Imports System.Windows.Forms.ListViewItem
Imports NHunspell
Imports System.Timers
Imports OM.RD
Imports OM.OMDB
Imports OM.OMDB.DAL
Imports System.Web.Script.Serialization
Imports System.Data.Entity
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Http.Headers
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Text.Encoding
Imports System.Windows
Imports OM.OMDB.DTO

#End Region

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Controls"
#End Region

#Region "Declaration"

    ''' <summary>
    ''' These are Shared, so the selection values are common to every frmUsers instance and are not
    ''' reset by a new form.
    ''' </summary>
    Public Shared SelIndex As Integer = -1
    Public Shared Selrowkey As String = ""
    Public Shared SeloldIndex As Integer = -1


#Region "Bubble Arrow Style Changes"
    Private Shared _bubbledash As Boolean = False
#End Region

    Private Shared monthCnt As Integer = 0

    Private prevuserLogLst As List(Of DTO.UserViewLog) = New List(Of DTO.UserViewLog)

#End Region

    Private opacityvalue As Single = 0.7F

    Public Shared changegrid As Boolean = True

    Public Sub New()
        InitializeComponent()

        ' Double buffering both grids cuts flicker when many rows repaint.
        DoubleBufferedDatagrid(dgvUsers, True)
        DoubleBufferedDatagrid(dgvFilterUsers, True)
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)

        ApplyFontToControls()
    End Sub

#Region "Handling Bulkload"
    Public Sub BeginBulkLoad()
        Try
            _isBulkLoading = True
            ' Layout stays suspended until EndBulkLoad, so each call here needs a matching
            ' EndBulkLoad.
            dgvUsers.SuspendLayout()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub EndBulkLoad()
        Try
            ' AcceptChanges marks the loaded rows as unchanged, so they no longer count as pending
            ' additions or edits.
            userstable.AcceptChanges()
            Hideuserstable.AcceptChanges()

            SortGrid()
            SetGridRowCount()
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' Because this is in Finally, a failed commit or sort still clears the flag and
            ' resumes layout, which keeps the grid from staying frozen.
            _isBulkLoading = False
            dgvUsers.ResumeLayout()
            ' Invalidate forces a repaint once layout resumes.
            dgvUsers.Invalidate()
        End Try
    End Sub
#End Region



End Class
