Namespace Packet.protocol.iq

    ''' <summary>An iq carrying a vCard.</summary>
    Public Class VcardIq
        Inherits client.IQ

        Public Sub New()
            MyBase.New()
            AddChild(New Vcard())
        End Sub

        Public Sub New(type As client.IqType)
            Me.New()
            Me.Type = type
        End Sub

        ''' <summary>A view of a received iq: same attributes and children.</summary>
        Public Sub New(iq As client.IQ)
            MyBase.New()
            RemoveAttribute("id")
            CopyFrom(iq)
            If Vcard Is Nothing Then AddChild(New Vcard())
        End Sub

        Public ReadOnly Property Vcard As Vcard
            Get
                Return SelectSingleElement(Of Vcard)()
            End Get
        End Property

    End Class

End Namespace
