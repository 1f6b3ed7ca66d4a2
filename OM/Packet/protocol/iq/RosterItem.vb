Namespace Packet.protocol.iq

    ''' <summary>A user in the roster: jid, name, subscription, group, and the pk/pmsg/pinmsg/rank/title/hd attributes.</summary>
    Public Class RosterItem
        Inherits Element

        Public Sub New()
            MyBase.New("item")
        End Sub

        Public Property Jid As Jid
            Get
                Dim v = GetAttribute("jid")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property

        Public Property Subscription As SubscriptionType
            Get
                Return PacketEnum.Parse(GetAttribute("subscription"), SubscriptionType.none)
            End Get
            Set(value As SubscriptionType)
                SetAttribute("subscription", value.ToString())
            End Set
        End Property

        Public Function GetGroups() As List(Of Group)
            Return SelectElements(Of Group)()
        End Function

        Public Sub AddGroup(name As String)
            AddChild(New Group(name))
        End Sub

    End Class

End Namespace
