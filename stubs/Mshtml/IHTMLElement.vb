' Stands in for mshtml.IHTMLElement (Windows' HTML element interface); members the parts call.
Namespace mshtml
    Public Interface IHTMLElement
        Property id As String
        Property className As String
        ReadOnly Property tagName As String
        ReadOnly Property parentElement As IHTMLElement
        Property innerText As String
        Property innerHTML As String
        Property outerHTML As String
        ReadOnly Property all As Object
        Function getAttribute(strAttributeName As String, Optional lFlags As Integer = 0) As Object
        Sub insertAdjacentHTML(where As String, html As String)
        Function appendChild(newChild As Object) As Object
    End Interface
End Namespace
