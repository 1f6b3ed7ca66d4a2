Imports System.Text

Namespace Packet.protocol

    ''' <summary>An XML element: tag, namespace, attributes, text and child elements; ToString gives its XML.</summary>
    Public Class Element
        Inherits Node

        Private ReadOnly _attributes As New Specialized.OrderedDictionary(StringComparer.Ordinal)
        Private ReadOnly _children As New NodeList()

        Public Property TagName As String = ""
        Public Property Prefix As String

        Public Sub New()
        End Sub

        Public Sub New(tagName As String)
            Me.TagName = tagName
        End Sub

        Public Sub New(tagName As String, ns As String)
            Me.TagName = tagName
            Me.Namespace = ns
        End Sub

        Public Sub New(tagName As String, text As String, ns As String)
            Me.TagName = tagName
            Me.Namespace = ns
            Me.Value = text
        End Sub

        ''' <summary>The xmlns attribute.</summary>
        Public Overrides Property [Namespace] As String
            Get
                If HasAttribute("xmlns") Then Return GetAttribute("xmlns")
                Return If(ReadNamespace, "")
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    RemoveAttribute("xmlns")
                Else
                    SetAttribute("xmlns", value)
                End If
            End Set
        End Property

        ''' <summary>The namespace the element was read in (inherited from its parent when it had no xmlns of its own).</summary>
        Friend Property ReadNamespace As String

        Friend ReadOnly Property EffectiveNamespace As String
            Get
                If HasAttribute("xmlns") Then Return GetAttribute("xmlns")
                If ReadNamespace IsNot Nothing Then Return ReadNamespace
                If Parent IsNot Nothing Then Return Parent.EffectiveNamespace
                Return ""
            End Get
        End Property

        Public ReadOnly Property ChildNodes As NodeList
            Get
                Return _children
            End Get
        End Property

        Public ReadOnly Property Attributes As Specialized.OrderedDictionary
            Get
                Return _attributes
            End Get
        End Property

        Public ReadOnly Property FirstChild As Element
            Get
                For Each n In _children
                    If TypeOf n Is Element Then Return DirectCast(n, Element)
                Next
                Return Nothing
            End Get
        End Property

#Region "Attributes"
        Public Function GetAttribute(name As String) As String
            If _attributes.Contains(name) Then Return CStr(_attributes(name))
            Return Nothing
        End Function

        Public Sub SetAttribute(name As String, value As String)
            If value Is Nothing Then value = ""
            _attributes(name) = value
        End Sub

        Public Sub SetAttribute(name As String, value As Integer)
            SetAttribute(name, value.ToString())
        End Sub

        Public Sub SetAttribute(name As String, value As Long)
            SetAttribute(name, value.ToString())
        End Sub

        Public Sub SetAttribute(name As String, value As Boolean)
            SetAttribute(name, value.ToString())
        End Sub

        ''' <summary>Any other value (a nullable, a date, a number) as its text; Nothing as empty.</summary>
        Public Sub SetAttribute(name As String, value As Object)
            SetAttribute(name, If(value Is Nothing, "", value.ToString()))
        End Sub

        Public Sub SetAttribute(name As String, value As Jid)
            If value Is Nothing Then
                RemoveAttribute(name)
            Else
                SetAttribute(name, value.ToString())
            End If
        End Sub

        Public Function HasAttribute(name As String) As Boolean
            Return _attributes.Contains(name)
        End Function

        Public Sub RemoveAttribute(name As String)
            If _attributes.Contains(name) Then _attributes.Remove(name)
        End Sub

        Public Function GetAttributeInt(name As String) As Integer
            Dim i As Integer
            Integer.TryParse(GetAttribute(name), i)
            Return i
        End Function

        Public Function GetAttributeBool(name As String) As Boolean
            Dim v As String = GetAttribute(name)
            Return v IsNot Nothing AndAlso (v = "1" OrElse v.Equals("true", StringComparison.OrdinalIgnoreCase))
        End Function
#End Region

#Region "Children"
        Public Sub AddChild(e As Node)
            If e Is Nothing Then Return
            e.Parent = Me
            _children.Add(e)
        End Sub

        Public Sub RemoveChild(e As Node)
            _children.Remove(e)
        End Sub

        Public Sub RemoveTag(tagName As String)
            Dim el = SelectSingleElement(tagName)
            If el IsNot Nothing Then _children.Remove(el)
        End Sub

        Public Sub RemoveTag(t As Type)
            Dim el = SelectSingleElement(t)
            If el IsNot Nothing Then _children.Remove(el)
        End Sub

        Public Sub RemoveTags(tagName As String)
            _children.RemoveAll(Function(n) TypeOf n Is Element AndAlso DirectCast(n, Element).TagName = tagName)
        End Sub

        Public Sub RemoveAllChildNodes()
            _children.Clear()
        End Sub

        ''' <summary>Replaces the child with this tag by a child holding the text.</summary>
        Public Sub SetTag(tagName As String, text As String)
            Dim el = SelectSingleElement(tagName)
            If el Is Nothing Then
                el = New Element(tagName)
                AddChild(el)
            End If
            el.Value = text
        End Sub

        Public Sub SetTag(tagName As String)
            If SelectSingleElement(tagName) Is Nothing Then AddChild(New Element(tagName))
        End Sub

        ''' <summary>Replaces the child of the same type by e.</summary>
        Protected Sub ReplaceChild(t As Type, e As Element)
            RemoveTag(t)
            If e IsNot Nothing Then AddChild(e)
        End Sub

        ''' <summary>The text of the child with this tag, or Nothing.</summary>
        Public Function GetTag(tagName As String) As String
            Dim el = SelectSingleElement(tagName)
            If el Is Nothing Then Return Nothing
            Return el.Value
        End Function

        Public Function HasTag(tagName As String) As Boolean
            Return SelectSingleElement(tagName) IsNot Nothing
        End Function

        Public Function HasTag(t As Type) As Boolean
            Return SelectSingleElement(t) IsNot Nothing
        End Function

        Public Function SelectSingleElement(tagName As String) As Element
            Return SelectSingleElement(tagName, False)
        End Function

        Public Function SelectSingleElement(tagName As String, traverseChildren As Boolean) As Element
            For Each n In _children
                Dim el = TryCast(n, Element)
                If el Is Nothing Then Continue For
                If el.TagName = tagName Then Return el
                If traverseChildren Then
                    Dim found = el.SelectSingleElement(tagName, True)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(tagName As String, ns As String) As Element
            For Each n In _children
                Dim el = TryCast(n, Element)
                If el IsNot Nothing AndAlso el.TagName = tagName AndAlso el.Namespace = ns Then Return el
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(t As Type) As Element
            For Each n In _children
                If t.IsInstanceOfType(n) Then Return DirectCast(n, Element)
            Next
            Return Nothing
        End Function

        Public Function SelectSingleElement(Of T As Element)() As T
            Return DirectCast(SelectSingleElement(GetType(T)), T)
        End Function

        Public Function SelectElements(tagName As String) As List(Of Element)
            Dim list As New List(Of Element)
            For Each n In _children
                Dim el = TryCast(n, Element)
                If el IsNot Nothing AndAlso el.TagName = tagName Then list.Add(el)
            Next
            Return list
        End Function

        Public Function SelectElements(Of T As Element)() As List(Of T)
            Dim list As New List(Of T)
            For Each n In _children
                If TypeOf n Is T Then list.Add(DirectCast(n, T))
            Next
            Return list
        End Function
#End Region

#Region "XML"
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            WriteTo(sb)
            Return sb.ToString()
        End Function

        Friend Sub WriteTo(sb As StringBuilder)
            Dim name As String = If(String.IsNullOrEmpty(Prefix), TagName, Prefix & ":" & TagName)
            sb.Append("<"c).Append(name)
            For Each key As String In _attributes.Keys
                sb.Append(" "c).Append(key).Append("=""").Append(Escape(CStr(_attributes(key)), True)).Append(""""c)
            Next
            If String.IsNullOrEmpty(_value) AndAlso _children.Count = 0 Then
                sb.Append("/>")
                Return
            End If
            sb.Append(">"c)
            If Not String.IsNullOrEmpty(_value) Then sb.Append(Escape(_value, False))
            For Each n In _children
                Dim el = TryCast(n, Element)
                If el IsNot Nothing Then
                    el.WriteTo(sb)
                ElseIf Not String.IsNullOrEmpty(n.Value) Then
                    sb.Append(Escape(n.Value, False))
                End If
            Next
            sb.Append("</").Append(name).Append(">"c)
        End Sub

        ''' <summary>XML escaping; control characters go as character references (the stream reader accepts them).</summary>
        Public Shared Function Escape(s As String, isAttribute As Boolean) As String
            If s Is Nothing Then Return ""
            Dim sb As New StringBuilder(s.Length + 8)
            For Each c As Char In s
                Select Case c
                    Case "&"c : sb.Append("&amp;")
                    Case "<"c : sb.Append("&lt;")
                    Case ">"c : sb.Append("&gt;")
                    Case """"c : sb.Append(If(isAttribute, "&quot;", """"))
                    Case Else
                        If AscW(c) < 32 AndAlso c <> vbTab AndAlso (isAttribute OrElse (c <> vbCr AndAlso c <> vbLf)) Then
                            sb.Append("&#x").Append(AscW(c).ToString("X")).Append(";"c)
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next
            Return sb.ToString()
        End Function

        ''' <summary>A deep copy, of the same packet class.</summary>
        Public Function Clone() As Object
            Return StreamParser.ParseElement(ToString())
        End Function

        ''' <summary>Copies tag, attributes, text and children of another element into this one.</summary>
        Protected Sub CopyFrom(source As Element)
            If source Is Nothing Then Return
            TagName = source.TagName
            For Each key As String In source._attributes.Keys
                _attributes(key) = source._attributes(key)
            Next
            _value = source._value
            For Each n In source._children
                AddChild(n)
            Next
        End Sub
#End Region

    End Class

End Namespace
