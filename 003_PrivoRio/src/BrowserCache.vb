''' <summary>
''' Time stamps of the photo files the chat page shows. The page asks for "path?stamp", so a photo
''' that changed on disk gets a new address and is not taken from the browser's cache.
''' </summary>
Public Module BrowserCache

    Public CacheImageTimeStamp As New Dictionary(Of String, Double)

    Public Function SetCacheImageDetails(path As String) As Double
        Return SetCacheImageDetails(New IO.FileInfo(path))
    End Function

    ''' <summary>The file's last write time as the stamp (0 for a missing file), kept by path.</summary>
    Public Function SetCacheImageDetails(fi As IO.FileInfo) As Double
        Try
            Dim stamp As Double = If(fi.Exists, fi.LastWriteTimeUtc.ToOADate(), 0)
            CacheImageTimeStamp(fi.FullName) = stamp
            Return stamp
        Catch ex As Exception
            LogData(ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Path of a user's photo file: the user's own photo when he has one, else fileName in the
    ''' profile folder (big or small). fi is set only when the file exists.
    ''' </summary>
    Public Function GetUserDisplayImagePath(fileName As String, userID As Integer, isBig As Boolean, ByRef fi As IO.FileInfo, isSmall As Boolean) As String
        Dim folder As String = If(isBig, PROFILE_BIG_PATH, If(isSmall, PROFILE_SMALL_PATH, PROFILE_PATH))
        Dim path As String = IO.Path.Combine(folder, fileName)
        Try
            Dim u As LUser = UserCollection.GetUser(userID)
            If u IsNot Nothing AndAlso Not String.IsNullOrEmpty(u.PhotoKey) AndAlso IO.File.Exists(IO.Path.Combine(folder, u.PhotoKey)) Then path = IO.Path.Combine(folder, u.PhotoKey)
            fi = If(IO.File.Exists(path), New IO.FileInfo(path), Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return path
    End Function

End Module
