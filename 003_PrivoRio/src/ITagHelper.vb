''' <summary>
''' Pairs a two-string Matched test with read-write BDate, EMsg, AMsg and IsEx properties.
''' </summary>
Public Interface ITagHelper

    Function Matched(ByVal arg1 As String, ByVal arg2 As String) As Boolean

    Property BDate() As Date

    Property EMsg() As String

    Property AMsg() As String

    Property IsEx() As Boolean

End Interface
