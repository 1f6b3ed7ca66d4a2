' Declares the main window's controls and the private state its handlers share. Controls live in
' WithEvents fields, so any method marked Handles on one of them is attached when a control is
' assigned to that field and detached when the field is replaced. Context menus exist for users,
' groups, link servers, cluster link servers, services and plugins, next to settings inputs for
' logging, directory lookup, certificates and registration. The variables region holds refresh
' timer settings, list sorting, user paging, window geometry and trial and expiry flags. Each of
' these starts at its .NET default (0, False or Nothing) until code assigns it.
Imports System.Threading 'Used for Threading
Imports System.Runtime.InteropServices 'Used for Icon Extraction
Imports System.Security.Cryptography.X509Certificates 'Used for Certificate Instalation and Verification
Imports System.ServiceProcess
Imports System.Data.SqlClient 'Used for SQL Server Management
Imports System.IO 'Used for File Management
Imports System.DirectoryServices 'Used for ActiveDirectory Services

Imports Microsoft.Win32
Imports System.Xml 'Used for XML File Management
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports OM.PluginService
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports OM

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The container docks the tool strips around a central content panel. Toolbar and menu fields
    ''' must be assigned before the form is shown, or their Handles methods never fire.
    ''' </summary>
    Friend WithEvents ToolStripContainer As System.Windows.Forms.ToolStripContainer
    Friend WithEvents tStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IndexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Friend WithEvents SplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' If assigned to a ListView, the large list serves the LargeIcon view and the small list
    ''' serves the other views. Items pick images by index, so both lists need the same images in
    ''' the same order to look alike when the view changes.
    ''' </summary>
    Friend WithEvents ListViewLargeImageList As System.Windows.Forms.ImageList
    Friend WithEvents ListViewSmallImageList As System.Windows.Forms.ImageList
    ''' <summary>
    ''' Unlike the other designer fields it is Private and not WithEvents, so no Handles clause can
    ''' bind to it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Friend WithEvents cmsUser As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuUserNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUserEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuUserDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsLS As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLSNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLsEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuLsDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmsGroup As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuGroupNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGroupEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGroupDelete As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' These toolbar buttons act on whatever the current view has selected. Their Click handlers
    ''' bind through WithEvents like the menu items.
    ''' </summary>
    Friend WithEvents tsbRun As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbRefresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmsServices As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuServiceStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuServiceProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuServiceStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlLS As System.Windows.Forms.Panel
    Friend WithEvents ToolStripLSStatus As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripCSStatus As System.Windows.Forms.ToolStripLabel
    Friend WithEvents NewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileNewGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileNewUser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmsPlugin As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuPluginDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlExtension As System.Windows.Forms.Panel
    Friend WithEvents pnlPluginlist As System.Windows.Forms.Panel
    Friend WithEvents mnuPluginOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UserImportExportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearPasswordToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ServicesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UsersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PluginsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LinkServerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLSProStatus As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cmsClusterLinkserver As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuClusterLinkserverNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClusterLinkserverEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuClusterLinkserverDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label17 As Label
    Friend WithEvents Label1 As Label
    ''' <summary>
    ''' A LinkLabel raises LinkClicked when its link text is clicked, so handlers for it listen to
    ''' that event rather than to a button-style Click.
    ''' </summary>
    Friend WithEvents btnSSLConfigure As LinkLabel
    Friend WithEvents lblSSLStatus As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents lnkADMIN As LinkLabel
    Friend WithEvents lnkOMBRO As LinkLabel
    Friend WithEvents chkLog As CheckBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents txtCompanyName As TextBox
    ''' <summary>
    ''' Radio buttons that share a parent container clear each other automatically, so only one of
    ''' the server or peer-to-peer choices is checked at a time.
    ''' </summary>
    Friend WithEvents rdoFileServer As RadioButton
    Friend WithEvents Label28 As Label
    Friend WithEvents rdoFileP2P As RadioButton
    Friend WithEvents txtLSRegID As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label3 As Label
    ''' <summary>
    ''' The browse controls here are Labels, not Buttons. They only respond through their Click
    ''' event, and they get no default-button or Enter-key handling.
    ''' </summary>
    Friend WithEvents btnFileLogBrowse As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents txtFileLogPath As TextBox
    Friend WithEvents lnkSwitchDatabase As LinkLabel
    Friend WithEvents lblRegistrationInfo As Label
    Friend WithEvents lblDatabase As Label
    Friend WithEvents txtLogPath As TextBox
    Friend WithEvents txtLDAPHostName As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents btnClientSettings As Label
    Friend WithEvents chkADAuthentication As CheckBox
    Friend WithEvents Label5 As Label
    Friend WithEvents btnLogBrowse As Label
    Friend WithEvents lblUpdatePurchase As LinkLabel

#Region " VARIABLES "

    ''' <summary>
    ''' Holds the column the list was last sorted by, and is Nothing until a sort has happened.
    ''' Comparing against it lets a second click on the same column tell a new sort from a direction
    ''' toggle.
    ''' </summary>
    Private m_SortingColumn As System.Windows.Forms.ColumnHeader

    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread unless SynchronizingObject is
    ''' set. Any control update from its handler must go through Invoke or BeginInvoke.
    ''' </summary>
    Private _refreshTimer As System.Timers.Timer
    Private _refreshInterval As Integer
    ''' <summary>
    ''' As a Short it tops out at 32767. With VB's default overflow checking, adding 1 at that value
    ''' throws OverflowException, so the counter must be reset before it gets there.
    ''' </summary>
    Private _refreshStatusCnt As Short

    'Array that will hold the services we wish to manage
    Private m_services(,) As String


    ''' <summary>
    ''' Width, height and position are kept as text, so they must be parsed before use. For example,
    ''' "800" must be converted before it can become a Size width, and an empty or non-numeric value
    ''' makes the conversion fail.
    ''' </summary>
    Public MAIN_WIDTH As String
    Public MAIN_HEIGHT As String
    Public MAIN_LOCATIONX As String
    Public MAIN_LOCATIONY As String

    'Global mutex variable for file synchronization features used on the event that more than 1 instance of ServerManager is running. Eg. Linkserver Setup
    Dim mutexFile As Mutex

    Private _clientUpdatesPath As String

    ''' <summary>
    ''' Booleans start False, so code reading this flag sees False until load logic sets it.
    ''' </summary>
    Private _meLoad As Boolean
    Private _customCertificatePassword As String
    ''' <summary>
    ''' Both flags start False, so the window behaves as neither trial nor expired until they are
    ''' assigned.
    ''' </summary>
    Private _isTrial As Boolean
    Private _isExpired As Boolean

    'Users Variable
    Private _UsersPageIndex As Integer
    Private _UsersTotalPages As Integer
    ''' <summary>
    ''' Sort name and order start as Nothing, so any query built from them needs a fallback until a
    ''' column has been chosen.
    ''' </summary>
    Private _UserSortName As String
    Private _UserSortOrder As String

#End Region

End Class
