' Stands in for mshtml.IHTMLScriptElement (Windows' script element interface).
Namespace mshtml
    Public Interface IHTMLScriptElement
        Property text As String
    End Interface
End Namespace
