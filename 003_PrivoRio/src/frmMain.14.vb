Imports System.ComponentModel
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.File.FileTransfer
Imports OM.OMDB
Imports OM.Packet
Imports OM.Snip
Imports OM.User
Imports OM.RD
Imports OM.RD.RDM
Imports OM.RD.RDO
Imports OM.Plugin
Imports Process = System.Diagnostics.Process

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost

    'Required by the Windows Form Designer

#Region "Public Variables"


    'used to split panel and repaint.


#Region "Chat Variables Declarations"

#End Region

#End Region

#Region "Private Variable"

#End Region


#Region "Private Variable"

#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class still releases the window handle even if disposing
        ' a component throws.
        Try
            ' disposing is False when this runs from the finalizer, and managed components may
            ' already be finalized then, so they are only touched on an explicit Dispose.
            ' components stays Nothing when no component was registered with the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base call must always run, so it also runs on the finalizer path.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
