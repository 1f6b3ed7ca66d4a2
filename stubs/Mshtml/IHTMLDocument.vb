' Stands in for mshtml.IHTMLDocument (Windows' HTML document interface); members the parts call.
Namespace mshtml
    Public Interface IHTMLDocument
        ReadOnly Property styleSheets As IHTMLStyleSheetsCollection
        Function createStyleSheet(Optional bstrHref As String = "", Optional lIndex As Integer = -1) As IHTMLStyleSheet
    End Interface
End Namespace
