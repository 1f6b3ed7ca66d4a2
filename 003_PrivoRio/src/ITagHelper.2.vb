''' <summary>
''' Compares two strings through Matched and exposes a DateTime, two Strings and a Boolean.
''' </summary>
Public Interface ITagHelper
    Function Matched(ByVal arg1 As String, ByVal arg2 As String) As Boolean
    Property BDate() As DateTime
    Property EMsg() As String
    Property AMsg() As String
    Property IsEx() As Boolean
End Interface
