Namespace File

    ''' <summary>
    ''' One file sent or received over the chat connection. Raises FileCompleted when the whole file
    ''' is on disk.
    ''' </summary>
    Public Class FileTransfer

        Public Event FileCompleted(fTransfer As FileTransfer)

        ''' <summary>The folder the file is saved in.</summary>
        Public Property Folder As String = String.Empty
        Public Property FileName As String = String.Empty
        Public Property CreatedTime As Date = Now

        ''' <summary>
        ''' The file's path. A received file is kept under a folder per month of its date
        ''' (yyyyMM) when a date is given; #1/1/1900# means the folder itself.
        ''' </summary>
        Public Function GetFullPath(Optional ByVal dt As Date = #1/1/1900#) As String
            If dt = #1/1/1900# Then Return IO.Path.Combine(Folder, FileName)
            Return IO.Path.Combine(Folder, dt.ToString("yyyyMM"), FileName)
        End Function

        Protected Sub OnFileCompleted()
            RaiseEvent FileCompleted(Me)
        End Sub

    End Class

End Namespace
