' Stands in for the COM class Msxml2.DOMDocument (MSXML), made by CreateObject("Msxml2.DOMDocument");
' backed by System.Xml. Only the members the client calls.
Imports System.Runtime.InteropServices
Imports System.Xml

<ComVisible(True), ProgId("Msxml2.DOMDocument")>
Public Class DOMDocument

    Private ReadOnly _doc As New XmlDocument()

    ''' <summary>Loads the file; like MSXML, returns False instead of throwing when it can't be read.</summary>
    Public Function Load(path As String) As Boolean
        Try
            _doc.Load(path)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Save(path As String)
        _doc.Save(path)
    End Sub

    ''' <summary>XPath from the document; Nothing when nothing matches.</summary>
    Public Function selectSingleNode(xpath As String) As IXMLDOMNode
        Return IXMLDOMNode.Wrap(_doc.SelectSingleNode(xpath))
    End Function

End Class
