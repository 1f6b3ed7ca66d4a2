' Stands in for mshtml.IHTMLTxtRange (Windows' text range interface); members the parts call.
Namespace mshtml
    Public Interface IHTMLTxtRange
        Property text As String
        ReadOnly Property htmlText As String
        Sub collapse(Optional Start As Boolean = True)
        Function expand(Unit As String) As Boolean
        Function findText(String1 As String, Optional count As Integer = 1073741823, Optional Flags As Integer = 0) As Boolean
        Sub moveToElementText(element As IHTMLElement)
        Sub moveToPoint(x As Integer, y As Integer)
        Sub scrollIntoView(Optional fStart As Boolean = True)
        Sub [select]()
    End Interface
End Namespace
