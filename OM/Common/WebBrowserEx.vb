Namespace Common
    ''' <summary>
    ''' A web browser that reports files dragged onto its page as events, so the owner can take
    ''' them (for example as attachments) instead of the page opening them.
    ''' </summary>
    Public Class WebBrowserEx
        Inherits WebBrowser

        ''' <summary>Files are being dragged in; a handler clears accept to refuse them.</summary>
        Public Event FileDragEnter(data As IDataObject, ByRef accept As Boolean)
        Public Event FileDrop(data As IDataObject)

        ''' <summary>True when the dragged data carries a file list.</summary>
        Public Shared Function HasFiles(data As IDataObject) As Boolean
            Return data IsNot Nothing AndAlso data.GetDataPresent(DataFormats.FileDrop)
        End Function

        Public Sub RaiseFileDragEnter(data As IDataObject, ByRef accept As Boolean)
            RaiseEvent FileDragEnter(data, accept)
        End Sub

        Public Sub RaiseFileDrop(data As IDataObject)
            RaiseEvent FileDrop(data)
        End Sub
    End Class
End Namespace
