' Declares shared fields and native Windows entry points for the ChatMaster partial class, which
' derives from OM.Plugin.Details; the other parts of the class reach these members by name.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters
Imports System.Threading
Imports Microsoft.VisualBasic.PowerPacks
Imports mshtml
Imports NAudio.Wave
Imports OM
Imports OM.Client
Imports OM.Common
Imports OM.Common.CommonFunctions
Imports OM.File
Imports OM.OMDB
Imports OM.Packet
Imports OM.RD
Imports OM.Snip.ImageEditor
Imports OM.User
Imports NHunspellExtender
Imports OM.Snip
Imports OM.ChatCommands
Imports System.Media
Imports System.Web
Imports System.Timers
Imports ICSharpCode.SharpZipLib.GZip
Imports System.IO.Compression

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    'Required by the Windows Form Designer

#Region "Declarations"

    ''' <summary>
    ''' Being Shared, one editor instance serves every ChatMaster in the process rather than one per
    ''' window.
    ''' </summary>
    Private Shared _snipEditor As ImageEditor
    ''' <summary>
    ''' Pairs with the shared editor to record which ChatMaster instance currently holds it; being
    ''' Shared, it keeps that instance referenced until reassigned.
    ''' </summary>
    Private Shared _snipEditorOwner As ChatMaster
    ''' <summary>
    ''' A factor of 1.0 leaves any volume it multiplies unchanged, for example 0.5 stays 0.5.
    ''' </summary>
    Private Const VolumeMultiplier As Single = 1.0F

    Public Declare Sub mouse_event Lib "user32.dll" (ByVal dwFlags As UInteger, ByVal dx As UInteger, ByVal dy As UInteger, ByVal cButtons As UInteger, ByVal dwExtraInfo As UInteger)

    ''' <summary>
    ''' Sends a text command string to the Windows multimedia control interface, which returns zero
    ''' on success.
    ''' </summary>
    <DllImport("winmm.dll", EntryPoint:="mciSendString")>
    Private Shared Function mciSendString(ByVal command As String, ByVal buffer As String, ByVal bufferSize As Integer, ByVal hwndCallback As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Passing IntPtr.Zero as hBitmap gives a solid caret of the given width and height.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="CreateCaret")>
    Private Shared Function CreateCaret(ByVal hWnd As IntPtr, ByVal hBitmap As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The window must already own a caret made by CreateCaret, otherwise this returns False.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ShowCaret")>
    Private Shared Function ShowCaret(ByVal hWnd As IntPtr) As Boolean
    End Function

#End Region
End Class
