Namespace Common

    ''' <summary>The user's standard folders.</summary>
    Public NotInheritable Class KnownFolders

        Public Shared Function GetPath(folder As KnownFolder) As String
            Select Case folder
                Case KnownFolder.RoamingAppData : Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                Case KnownFolder.LocalAppData : Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                Case KnownFolder.Pictures : Return Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
                Case Else : Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End Select
        End Function

    End Class

End Namespace
