''' <summary>
''' Represents common chat commands 
''' </summary>
''' <remarks></remarks>
Public Class ChatCommandConstants

    ''' <summary>
    ''' Represents Double quote (")
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DOUBLE_QUOTES As String = """"

    ''' <summary>
    ''' Represents Space ( )
    ''' </summary>
    ''' <remarks></remarks>
    Public Const SPACE As String = " "

    ''' <summary>
    ''' Represents At (@)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const AT As String = "@"

End Class
