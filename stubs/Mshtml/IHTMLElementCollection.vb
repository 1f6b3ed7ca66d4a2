' Stands in for mshtml.IHTMLElementCollection (Windows' element list interface).
Namespace mshtml
    Public Interface IHTMLElementCollection
        Default ReadOnly Property item(index As Object) As Object
    End Interface
End Namespace
