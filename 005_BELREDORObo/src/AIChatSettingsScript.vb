Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports Newtonsoft.Json

''' <summary>
''' Page script can only reach COM-visible objects, so this attribute is what lets the web view call
''' these public methods.
''' </summary>
<ComVisible(True)>
<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
Public Class AIChatSettingsScript
    ''' <summary>
    ''' Every handler forwards to this form. It is set only in the constructor and never checked, so
    ''' if it is Nothing, each call throws into its catch block.
    ''' </summary>
    Private ReadOnly _form As AIChatSettings

    Public Sub New(form As AIChatSettings)
        _form = form
    End Sub

    ''' <summary>
    ''' Called when user clicks Save button.
    ''' </summary>
    Public Sub OnSave()
        ' Catching here keeps the exception from surfacing in the page's script. It is logged
        ' instead.
        Try
            _form.InvokeSave()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when URL text changes.
    ''' </summary>
    Public Sub OnUrlChanged(url As String)
        Try
            _form.OnUrlChanged(url)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called when user clicks Refresh Models button.
    ''' </summary>
    Public Sub OnLoadModels()
        Try
            _form.InvokeLoadModels()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when user clicks Test Connection button.
    ''' </summary>
    Public Sub OnTestConnection()
        Try
            _form.InvokeTestConnection()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when user clicks Cancel button.
    ''' </summary>
    Public Sub OnCancel()
        Try
            _form.InvokeCancel()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when advanced settings section is toggled.
    ''' </summary>
    Public Sub OnAdvancedToggle(isOpen As Boolean)
        Try
            _form.OnAdvancedToggle(isOpen)
        Catch ex As Exception
        End Try
    End Sub

End Class
