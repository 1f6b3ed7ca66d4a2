''' <summary>
''' Carries a status code, body and error text; Failed returns one with only ErrorText set, Status
''' left at zero.
''' </summary>
Public Class WallApiResult
    Public Status As Integer
    Public Body As String = String.Empty
    Public ErrorText As String = String.Empty

    Public Shared Function Failed(errorText As String) As WallApiResult
        Dim res As New WallApiResult()
        res.ErrorText = errorText
        Return res
    End Function
End Class
