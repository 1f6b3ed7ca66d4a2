' Stands in for MSXML's IXMLDOMNode, the node the Msxml2.DOMDocument stand-in returns.
Imports System.Xml

Public Class IXMLDOMNode

    Friend ReadOnly Node As XmlNode

    Private Sub New(node As XmlNode)
        Me.Node = node
    End Sub

    Friend Shared Function Wrap(node As XmlNode) As IXMLDOMNode
        If node Is Nothing Then Return Nothing
        Return New IXMLDOMNode(node)
    End Function

    ''' <summary>The node's text content (MSXML "text").</summary>
    Public Property Text As String
        Get
            Return Node.InnerText
        End Get
        Set(value As String)
            Node.InnerText = value
        End Set
    End Property

    Public Function selectSingleNode(xpath As String) As IXMLDOMNode
        Return Wrap(Node.SelectSingleNode(xpath))
    End Function

    Public Function removeChild(child As IXMLDOMNode) As IXMLDOMNode
        Return Wrap(Node.RemoveChild(child.Node))
    End Function

End Class
