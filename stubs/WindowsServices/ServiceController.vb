' Stands in for System.ServiceProcess.ServiceController, whose service manager Mono lacks: a
' service runs while the process Service.InstallService started for it runs, and is stopped
' otherwise.
Namespace Global.System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Implements IDisposable

        Private ReadOnly _serviceName As String

        Public Sub New(name As String)
            _serviceName = name
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Global.WindowsServices.Service.GetProcess(_serviceName) Is Nothing Then Return ServiceControllerStatus.Stopped
                Return ServiceControllerStatus.Running
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
