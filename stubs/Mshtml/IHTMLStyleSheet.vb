' Stands in for mshtml.IHTMLStyleSheet (Windows' style sheet interface).
Namespace mshtml
    Public Interface IHTMLStyleSheet
        Property cssText As String
    End Interface
End Namespace
