' Stands in for mshtml.IHTMLEventObj (Windows' DOM event interface); members the parts call.
Namespace mshtml
    Public Interface IHTMLEventObj
        ReadOnly Property srcElement As IHTMLElement
        ReadOnly Property button As Integer
        ReadOnly Property keyCode As Integer
        ReadOnly Property clientX As Integer
        ReadOnly Property clientY As Integer
        ReadOnly Property x As Integer
        ReadOnly Property y As Integer
    End Interface
End Namespace
