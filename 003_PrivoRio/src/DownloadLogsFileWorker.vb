' Drives one log download from the server through an OM.File.FileTransfer. The constructor hooks
' the transfer's events, accepts the file, records the start in DownloadLogsHelper and registers
' itself there. Progress and completion update the helper's state first. They reach the
' DownloadLogs form only while the helper reports that form as showing, and are marshalled onto
' the form's thread with Invoke when raised elsewhere. On completion with the form showing, the
' handlers are removed so the transfer stops calling into this object.
Imports System.IO
Imports System.Windows.Forms
Imports OM.Common
Imports OM.File

Public Class DownloadLogsFileWorker
    ''' <summary>
    ''' This starting instance is replaced by the transfer passed to the constructor.
    ''' </summary>
    Private _fTransfer As New OM.File.FileTransfer

    Sub New(fTransfer As OM.File.FileTransfer)
        Try
            _fTransfer = fTransfer
            ' Handlers go on before Acceptfile so that no event raised once the file is accepted
            ' is missed.
            SetFileHandler()
            ' The logs come from the server: taken at once, as drive files are.
            _fTransfer.Acceptfile()
            DownloadLogsHelper.SetDownloadLogStatusEnum(DownloadLogStatusEnum.StartLogDownload)
            If IsValidForm() Then
                DownloadLogForm().ChangeProgressTitle(DownloadLogStatusEnum.StartLogDownload)
            End If
            ' The worker is registered last, after the transfer is running, which lets the helper
            ' reach it for CancelFile.
            DownloadLogsHelper.SetDownloadLogsFileWorker(Me)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetFileHandler()
        Try
            AddHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            AddHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
            AddHandler _fTransfer.FileStatus, AddressOf OnFileStatusChange
            AddHandler _fTransfer.FileSize, AddressOf OnFileSize
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub CancelFile()
        Try
            _fTransfer.CancelReceivingFile()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#Region "Properties"

    Private Function IsValidForm() As Boolean
        Return DownloadLogsHelper.IsShowingDownloadLogsForm
    End Function

    Private Function DownloadLogForm() As DownloadLogs
        Return DownloadLogsHelper.GetDownloadLogForm
    End Function

#End Region

    Private Sub RemoveFileHandler()
        Try
            If _fTransfer Is Nothing Then Return
            ' RemoveHandler must name the same methods that were given to AddHandler in order to
            ' detach them.
            RemoveHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            RemoveHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
            RemoveHandler _fTransfer.FileStatus, AddressOf OnFileStatusChange
            RemoveHandler _fTransfer.FileSize, AddressOf OnFileSize
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


#Region "File Transfer Event Handlers"

    Private Sub OnFileProgress(ByVal val As Short)
        Try
            DownloadLogsHelper.SetProgressValue(val)
            If Not IsValidForm() Then Return
            ' When raised off the UI thread, the method re-enters itself through Invoke with the
            ' same value. For example, 42 goes to SetProgressValue twice and then to
            ' UpdateProgressBar on the form's thread.
            If DownloadLogForm().InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                DownloadLogForm().Invoke(d, New Object() {val})
            Else
                DownloadLogForm().UpdateProgressBar(val)
            End If
        Catch ex As Exception
            ' A disposed form can no longer be updated, so the handlers are detached to stop later
            ' progress events from reaching it.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandler()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Status text and size are subscribed but ignored.
    ''' </summary>
    Private Sub OnFileStatusChange(ByVal status As String)
    End Sub

    Private Sub OnFileSize(ByVal [size] As Long)
    End Sub

    Private Sub OnFileCompleted()
        Try
            DownloadLogsHelper.SetDownloadLogStatusEnum(DownloadLogStatusEnum.FinishedLogDownload)
            If Not IsValidForm() Then Return
            If DownloadLogForm().InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                DownloadLogForm().Invoke(d)
            Else
                ' Handlers come off before the form is told, so no later event from the transfer
                ' reaches the finished download.
                RemoveFileHandler()
                DownloadLogForm().DownloadFileCompleted()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The signatures match OnFileProgress and OnFileCompleted, so each delegate can wrap its
    ''' handler for Control.Invoke.
    ''' </summary>
    Public Delegate Sub InvokeProgressCallback(ByVal val As Short)
    Public Delegate Sub InvokeCompletedCallback()
    Public Delegate Sub InvokeStatusChangeCallback(ByVal status As String)
    Public Delegate Sub InvokeFizeSizeChangeCallback(ByVal size As Long)
End Class
