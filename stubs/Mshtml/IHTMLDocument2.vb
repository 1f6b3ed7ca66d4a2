' Stands in for mshtml.IHTMLDocument2 (Windows' HTML document interface); members the parts call.
Namespace mshtml
    Public Interface IHTMLDocument2
        Inherits IHTMLDocument
        ReadOnly Property body As IHTMLElement
        ReadOnly Property selection As IHTMLSelectionObject
        ReadOnly Property readyState As String
        Property title As String
        Function getElementById(v As String) As IHTMLElement
        Function createElement(eTag As String) As IHTMLElement
        Function getElementsByTagName(v As String) As IHTMLElementCollection
    End Interface
End Namespace
