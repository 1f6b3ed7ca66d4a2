Imports System.IO
Imports System.Xml

Namespace Packet.protocol

    ''' <summary>Reads an XML stream (stream:stream header, then one element after another) and hands each part to the callbacks.</summary>
    Public Class StreamParser

        Public Event OnStreamStart(sender As Object, e As Node)
        Public Event OnStreamElement(sender As Object, e As Node)
        Public Event OnStreamEnd(sender As Object, e As Node)

        ''' <summary>Blocks until the stream ends or the source fails; the failure is thrown to the caller.</summary>
        Public Sub Parse(source As System.IO.Stream)
            Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment, .CheckCharacters = False, .IgnoreWhitespace = False, .DtdProcessing = DtdProcessing.Prohibit}
            Dim nt As New NameTable()
            Dim nsm As New XmlNamespaceManager(nt)
            nsm.AddNamespace("stream", "http://etherx.jabber.org/streams")
            Dim ctx As New XmlParserContext(nt, nsm, Nothing, XmlSpace.None)
            Using r = XmlReader.Create(source, settings, ctx)
                Dim header As Element = Nothing
                While r.Read()
                    If r.NodeType = XmlNodeType.Element Then
                        If r.LocalName = "stream" AndAlso header Is Nothing AndAlso r.Depth = 0 Then
                            header = New Element("stream") With {.Prefix = "stream"}
                            ReadAttributes(r, header)
                            RaiseEvent OnStreamStart(Me, header)
                            If r.IsEmptyElement Then
                                RaiseEvent OnStreamEnd(Me, header)
                                Return
                            End If
                        Else
                            Dim el = ReadElement(r, Nothing)
                            RaiseEvent OnStreamElement(Me, el)
                        End If
                    ElseIf r.NodeType = XmlNodeType.EndElement AndAlso r.LocalName = "stream" Then
                        RaiseEvent OnStreamEnd(Me, header)
                        Return
                    End If
                End While
            End Using
        End Sub

        Private Shared Sub ReadAttributes(r As XmlReader, el As Element)
            If r.MoveToFirstAttribute() Then
                Do
                    el.SetAttribute(r.Name, r.Value)
                Loop While r.MoveToNextAttribute()
                r.MoveToElement()
            End If
        End Sub

        ''' <summary>Reads the element the reader stands on, with its subtree.</summary>
        Private Shared Function ReadElement(r As XmlReader, parent As Element) As Element
            Dim el = ElementFactory.Create(r.LocalName, r.NamespaceURI, parent)
            el.TagName = r.LocalName
            If Not String.IsNullOrEmpty(r.Prefix) Then el.Prefix = r.Prefix
            el.ReadNamespace = r.NamespaceURI
            ReadAttributes(r, el)
            If r.IsEmptyElement Then Return el
            Dim text As New Text.StringBuilder()
            While r.Read()
                Select Case r.NodeType
                    Case XmlNodeType.Element
                        el.AddChild(ReadElement(r, el))
                    Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.SignificantWhitespace, XmlNodeType.Whitespace
                        text.Append(r.Value)
                    Case XmlNodeType.EndElement
                        Exit While
                End Select
            End While
            If el.ChildNodes.Count = 0 OrElse text.ToString().Trim().Length > 0 Then el.Value = text.ToString()
            Return el
        End Function

        ''' <summary>Parses one element from its XML text.</summary>
        Public Shared Function ParseElement(xml As String) As Element
            Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment, .CheckCharacters = False}
            Using r = XmlReader.Create(New StringReader(xml), settings)
                While r.Read()
                    If r.NodeType = XmlNodeType.Element Then Return ReadElement(r, Nothing)
                End While
            End Using
            Return Nothing
        End Function

    End Class

End Namespace
