''' <summary>
''' Payload types for a list of drive files and its items.
''' </summary>
Public Class DriveFile
    Public Property Name As String
    Public Property Key As String
    Public Property IconHtml As String
End Class

Public Class DriveFilesResponse
    Public DriveFiles As List(Of DriveFile)
End Class
