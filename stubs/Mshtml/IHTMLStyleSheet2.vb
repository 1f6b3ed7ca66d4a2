' Stands in for mshtml.IHTMLStyleSheet2 (Windows' style sheet interface).
Namespace mshtml
    Public Interface IHTMLStyleSheet2
        Property cssText As String
    End Interface
End Namespace
