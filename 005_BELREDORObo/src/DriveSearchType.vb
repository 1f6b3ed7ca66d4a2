''' <summary>
'''     This is drive search types.
''' </summary>
Public Class DriveSearchType
    ''' <summary>
    ''' SuggestionSearch passes this value as the drive search type.
    ''' </summary>
    Public Const All As String = "A"
End Class
