' Stands in for mshtml.IHTMLSelectionObject (Windows' selection interface).
Namespace mshtml
    Public Interface IHTMLSelectionObject
        Function createRange() As Object
    End Interface
End Namespace
