Namespace OMLSDB.DTO

    ''' <summary>A user whose offline state is hidden from the others (only a field type in ServerManager).</summary>
    Public Class HideOfflineUsers
    End Class

End Namespace
