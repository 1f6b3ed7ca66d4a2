Namespace Packet.protocol.iq

    ''' <summary>A room member item (muc#admin / muc#user): nick, role, affiliation, jid, reason.</summary>
    Public Class AdminItem
        Inherits Element

        Public Sub New()
            MyBase.New("item")
        End Sub

        Public Property Nickname As String
            Get
                Return GetAttribute("nick")
            End Get
            Set(value As String)
                SetAttribute("nick", value)
            End Set
        End Property

        Public Property Role As RoomRole
            Get
                Return PacketEnum.Parse(GetAttribute("role"), RoomRole.none)
            End Get
            Set(value As RoomRole)
                SetAttribute("role", value.ToString())
            End Set
        End Property

        Public Property Affiliation As RoomAffiliation
            Get
                Return PacketEnum.Parse(GetAttribute("affiliation"), RoomAffiliation.none)
            End Get
            Set(value As RoomAffiliation)
                SetAttribute("affiliation", value.ToString())
            End Set
        End Property

        Public Property Jid As Jid
            Get
                Dim v = GetAttribute("jid")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("jid", value)
            End Set
        End Property

        Public Property Reason As String
            Get
                Return GetTag("reason")
            End Get
            Set(value As String)
                SetTag("reason", value)
            End Set
        End Property

    End Class

End Namespace
