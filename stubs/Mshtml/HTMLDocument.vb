' Stands in for mshtml.HTMLDocument (the document coclass interface of Windows' mshtml).
Namespace mshtml
    Public Interface HTMLDocument
        Inherits IHTMLDocument2
    End Interface
End Namespace
