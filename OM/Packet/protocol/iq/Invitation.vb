Namespace Packet.protocol.iq

    ''' <summary>An invitation to a group chat room (muc#user): from/to and a reason.</summary>
    Public Class Invitation
        Inherits Element

        Public Sub New(tagName As String)
            MyBase.New(tagName)
        End Sub

        Public Property From As Jid
            Get
                Dim v = GetAttribute("from")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("from", value)
            End Set
        End Property

        Public Property [To] As Jid
            Get
                Dim v = GetAttribute("to")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("to", value)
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
