' Stands in for mshtml.IHTMLScriptElement2 (Windows' script element interface).
Namespace mshtml
    Public Interface IHTMLScriptElement2
        Property text As String
    End Interface
End Namespace
