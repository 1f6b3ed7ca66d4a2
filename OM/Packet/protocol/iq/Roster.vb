Namespace Packet.protocol.iq

    ''' <summary>The roster query (jabber:iq:roster).</summary>
    Public Class Roster
        Inherits Element

        Public Const Uri As String = "jabber:iq:roster"

        Public Sub New()
            MyBase.New("query", Uri)
        End Sub

        Public ReadOnly Property Items As List(Of RosterItem)
            Get
                Return SelectElements(Of RosterItem)()
            End Get
        End Property

        Public Function GetRoster() As List(Of RosterItem)
            Return Items
        End Function

        Public Sub AddRosterItem(item As RosterItem)
            AddChild(item)
        End Sub

    End Class

End Namespace
