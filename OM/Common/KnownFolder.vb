Namespace Common

    Public Enum KnownFolder
        MyDocuments
        RoamingAppData
        LocalAppData
        Pictures
    End Enum

End Namespace
