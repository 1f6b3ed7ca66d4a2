' Stands in for mshtml.IHTMLStyleSheetsCollection (Windows' style sheet list interface).
Namespace mshtml
    Public Interface IHTMLStyleSheetsCollection
        ReadOnly Property length As Integer
    End Interface
End Namespace
