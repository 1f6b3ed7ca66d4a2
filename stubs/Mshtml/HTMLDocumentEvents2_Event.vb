' Stands in for mshtml.HTMLDocumentEvents2_Event (the document events of Windows' mshtml).
Namespace mshtml
    Public Delegate Sub HTMLDocumentEvents2_onmousedownEventHandler(pEvtObj As IHTMLEventObj)
    ' Windows declares the click and key handlers returning Boolean; a VB event takes no return type.
    Public Delegate Sub HTMLDocumentEvents2_onclickEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_ondblclickEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_onkeypressEventHandler(pEvtObj As IHTMLEventObj)
    Public Delegate Sub HTMLDocumentEvents2_onselectionchangeEventHandler(pEvtObj As IHTMLEventObj)

    Public Interface HTMLDocumentEvents2_Event
        Event onmousedown As HTMLDocumentEvents2_onmousedownEventHandler
        Event onclick As HTMLDocumentEvents2_onclickEventHandler
        Event ondblclick As HTMLDocumentEvents2_ondblclickEventHandler
        Event onkeypress As HTMLDocumentEvents2_onkeypressEventHandler
        Event onselectionchange As HTMLDocumentEvents2_onselectionchangeEventHandler
    End Interface
End Namespace
