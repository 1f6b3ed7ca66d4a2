Namespace OMLS
    ''' <summary>A signed-in user's details and machine as the client reports them in its vCard.</summary>
    Public Class VCardInfo
        Public Property Displayname As String
        Public Property Username As String
        Public Property UserDomainname As String
        Public Property HostIP As String
        Public Property OS As String
        Public Property OSBit As String
        Public Property RAM As String
        Public Property Processor As String
        Public Property SystemDrive As String
        Public Property NoOfRunningProcess As String
        Public Property Version As String
        Public Property Role As String
    End Class
End Namespace
