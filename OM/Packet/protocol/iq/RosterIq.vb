Namespace Packet.protocol.iq

    ''' <summary>An iq carrying a roster query.</summary>
    Public Class RosterIq
        Inherits client.IQ

        Public Sub New()
            MyBase.New()
            Query = New Roster()
        End Sub

        Public Sub New(type As client.IqType)
            Me.New()
            Me.Type = type
        End Sub

        Public ReadOnly Property Roster As Roster
            Get
                Return TryCast(Query, Roster)
            End Get
        End Property

    End Class

End Namespace
