Namespace Packet.protocol.client

    ''' <summary>A presence stanza: type, show (status) and status text (personal message).</summary>
    Public Class Presence
        Inherits XElement

        Public Sub New()
            MyBase.New("presence")
        End Sub

        Public Sub New(show As ShowType, status As String)
            Me.New()
            Me.Show = show
            Me.Status = status
        End Sub

        Public Property Type As PresenceType
            Get
                Return PacketEnum.Parse(GetAttribute("type"), PresenceType.available)
            End Get
            Set(value As PresenceType)
                If value = PresenceType.available Then RemoveAttribute("type") Else SetAttribute("type", value.ToString())
            End Set
        End Property

        Public Property Show As ShowType
            Get
                Return PacketEnum.Parse(GetTag("show"), ShowType.NONE)
            End Get
            Set(value As ShowType)
                If value = ShowType.NONE Then RemoveTag("show") Else SetTag("show", value.ToString())
            End Set
        End Property

        Public Property Status As String
            Get
                Return GetTag("status")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveTag("status") Else SetTag("status", value)
            End Set
        End Property

        Public Property Priority As Integer
            Get
                Dim i As Integer
                Integer.TryParse(GetTag("priority"), i)
                Return i
            End Get
            Set(value As Integer)
                SetTag("priority", value.ToString())
            End Set
        End Property

    End Class

End Namespace
