Namespace Packet.protocol.client

    ''' <summary>A message stanza; commands ride on it as the mt/cmd attributes.</summary>
    Public Class Message
        Inherits XElement

        Public Sub New()
            MyBase.New("message")
        End Sub

        Public Sub New([to] As Jid, type As MessageType, body As String)
            Me.New()
            Me.To = [to]
            Me.Type = type
            Me.Body = body
        End Sub

        Public Property Type As MessageType
            Get
                Return PacketEnum.Parse(GetAttribute("type"), MessageType.normal)
            End Get
            Set(value As MessageType)
                If value = MessageType.normal Then RemoveAttribute("type") Else SetAttribute("type", value.ToString())
            End Set
        End Property

        Public Property Body As String
            Get
                Return GetTag("body")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveTag("body") Else SetTag("body", value)
            End Set
        End Property

        Public Property Subject As String
            Get
                Return GetTag("subject")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveTag("subject") Else SetTag("subject", value)
            End Set
        End Property

        Public Property XEvent As x.Event
            Get
                Return SelectSingleElement(Of x.Event)()
            End Get
            Set(value As x.Event)
                ReplaceChild(GetType(x.Event), value)
            End Set
        End Property

        Public Property XReplace As advanced.MessageReplace
            Get
                Return SelectSingleElement(Of advanced.MessageReplace)()
            End Get
            Set(value As advanced.MessageReplace)
                ReplaceChild(GetType(advanced.MessageReplace), value)
            End Set
        End Property

        Public Property XDelay As x.Delay
            Get
                Return SelectSingleElement(Of x.Delay)()
            End Get
            Set(value As x.Delay)
                ReplaceChild(GetType(x.Delay), value)
            End Set
        End Property

        Private Const ChatstatesUri As String = "http://jabber.org/protocol/chatstates"

        Public Property Chatstate As advanced.chatstates.Chatstate
            Get
                For Each n In ChildNodes
                    Dim el = TryCast(n, Element)
                    If el IsNot Nothing AndAlso el.Namespace = ChatstatesUri Then
                        Return PacketEnum.Parse(el.TagName, advanced.chatstates.Chatstate.None)
                    End If
                Next
                Return advanced.chatstates.Chatstate.None
            End Get
            Set(value As advanced.chatstates.Chatstate)
                ChildNodes.RemoveAll(Function(n) TypeOf n Is Element AndAlso DirectCast(n, Element).Namespace = ChatstatesUri)
                If value <> advanced.chatstates.Chatstate.None Then AddChild(New Element(value.ToString(), ChatstatesUri))
            End Set
        End Property

    End Class

End Namespace
