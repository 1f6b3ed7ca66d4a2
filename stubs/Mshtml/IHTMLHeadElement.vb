' Stands in for mshtml.IHTMLHeadElement (Windows' head element interface).
Namespace mshtml
    Public Interface IHTMLHeadElement
        Function appendChild(newChild As Object) As Object
    End Interface
End Namespace
