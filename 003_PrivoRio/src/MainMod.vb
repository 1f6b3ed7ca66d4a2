' Starts the desktop application by registering handlers that log exceptions, then uses a
' machine-wide named mutex so only one instance runs unless configuration allows multiple clients.
' A second instance activates the running one and kills itself. Startup errors are logged, and the
' mutex handle is closed on exit.
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.Common.Func
Imports OM.User
Imports System.Security.Permissions
Imports System.Threading

Module MainMod

    <STAThread()> _
    Public Sub Main()

        ' Process unhandled exception Handling here
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        AddHandler Application.ThreadException, AddressOf Application_ThreadException

        ' Not initially owned, so the WaitOne below is what claims it for this process.
        Dim log As Mutex = New Mutex(False, "PrivoRioMutex")
        Try

            If Not IsCustomClient() Then
                Application.EnableVisualStyles()
            End If

            Dim cfg = ConfigHelper.ReadAll()
            Dim allowMultipleClients As Boolean
            ' Missing configuration or an empty setting leaves the flag False, which keeps
            ' single-instance mode.
            If cfg IsNot Nothing AndAlso Not String.IsNullOrEmpty(cfg.MultipleClient) Then
                allowMultipleClients = CBoolean(cfg.MultipleClient)
            End If

            ' A zero timeout returns at once, with False when another process holds the mutex;
            ' OrElse skips the mutex when multiple clients are allowed.
            If allowMultipleClients OrElse log.WaitOne(0, False) Then
                Dim tmp = System.Data.Entity.SqlServer.SqlProviderServices.Instance 'Load Assembly for ADO Entity Framework
                Application.Run(frmMain)
            Else
                SingleApplication.RunPrevApplication()
                Process.GetCurrentProcess.Kill()
            End If
        Catch ex As Exception
            LogData("Main", ex)
        Finally
            If log IsNot Nothing Then
                log.Close()
                log = Nothing
            End If
        End Try

    End Sub

    Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        Dim e As Exception = DirectCast(args.ExceptionObject, Exception)
        LogData("UnhandledException MyHandler caught: ", e)
        LogData(String.Format("UnhandledException Runtime terminating: {0}", args.IsTerminating))
    End Sub

    ''' <summary>
    ''' Only logs exceptions from the Windows Forms UI thread, so the application keeps running.
    ''' </summary>
    Sub Application_ThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        LogData("Application_ThreadException: ", e.Exception)
    End Sub


End Module
