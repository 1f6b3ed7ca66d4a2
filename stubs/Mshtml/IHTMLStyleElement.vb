' Stands in for mshtml.IHTMLStyleElement (Windows' style element interface).
Namespace mshtml
    Public Interface IHTMLStyleElement
        Property type As String
        ReadOnly Property styleSheet As IHTMLStyleSheet
    End Interface
End Namespace
