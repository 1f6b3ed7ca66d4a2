Imports OM.Common.Func

''' <summary>
''' Shows a notice when the database layer modifies the machine configuration
''' </summary>
NotInheritable Class MachineConfigFix

    ''' <summary>
    ''' Subscribes to the database layer's machine-config event.
    ''' </summary>
    Public Shared Sub Init()
        AddHandler OMDB.OnModifyMachineConfig, AddressOf OnConfigFix
    End Sub

    Private Shared Sub OnConfigFix()
        Try
            ' Unsubscribes before showing anything, so a repeated event opens no second notice.
            RemoveHandler OMDB.OnModifyMachineConfig, AddressOf OnConfigFix
            Dim frm As Control = New MachingConfigFixMessage
            frm.Show()
            frm.BringToFront()
            Application.DoEvents()
        Catch ex As Exception
            LogData("OnConfigFix: ", ex)
        End Try
    End Sub

End Class
