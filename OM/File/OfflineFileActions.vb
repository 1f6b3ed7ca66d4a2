Namespace File

    ''' <summary>
    ''' Files received while the user was offline (Util.OfflineFileCollections: message hash to the
    ''' paths of its files) until their chat shows them.
    ''' </summary>
    Public NotInheritable Class OfflineFileActions

        Public Shared Function CheckOfflineFileExists(hash As String) As Boolean
            Return hash IsNot Nothing AndAlso Util.OfflineFileCollections.ContainsKey(hash)
        End Function

        ''' <summary>The first file of the message, or an empty string.</summary>
        Public Shared Function GetOfflineFirstFilePath(hash As String) As String
            If Not CheckOfflineFileExists(hash) Then Return String.Empty
            Dim files = TryCast(Util.OfflineFileCollections(hash), List(Of String))
            Return If(files IsNot Nothing AndAlso files.Count > 0, files(0), String.Empty)
        End Function

        Public Shared Sub RemoveOfflineFile(hash As String)
            If hash IsNot Nothing Then Util.OfflineFileCollections.Remove(hash)
        End Sub

        Public Shared Sub RemoveOfflineFiles(hashes As String())
            For Each h In hashes
                RemoveOfflineFile(h)
            Next
        End Sub

        Public Shared Sub ClearAllOfflineFile()
            Util.OfflineFileCollections.Clear()
        End Sub

    End Class

End Namespace
