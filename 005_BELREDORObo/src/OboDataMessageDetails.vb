''' <summary>
'''     The reply of a suggest, alternate or email-improve request: key of the message it
'''     answers (k), reply text (r), error flag (e) and the plug-in that asked (p).
''' </summary>
Public Class OboDataMessageDetails
    Public Property k As String
    Public Property r As String
    Public Property e As String
    Public Property p As String
End Class
