Namespace Packet.protocol.client

    ''' <summary>An iq stanza (request/response, matched by id); Query is its query child.</summary>
    Public Class IQ
        Inherits XElement

        Public Sub New()
            MyBase.New("iq")
            Id = Packet.Id.GetNextId()
        End Sub

        Public Sub New(type As IqType)
            Me.New()
            Me.Type = type
        End Sub

        Public Sub New(type As IqType, from As Jid, [to] As Jid)
            Me.New(type)
            Me.From = from
            Me.To = [to]
        End Sub

        Public Property Type As IqType
            Get
                Return PacketEnum.Parse(GetAttribute("type"), IqType.get)
            End Get
            Set(value As IqType)
                SetAttribute("type", value.ToString())
            End Set
        End Property

        Public Property Query As Element
            Get
                Return SelectSingleElement("query")
            End Get
            Set(value As Element)
                RemoveTag("query")
                If value IsNot Nothing Then AddChild(value)
            End Set
        End Property

    End Class

End Namespace
