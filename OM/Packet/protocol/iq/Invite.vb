Namespace Packet.protocol.iq

    Public Class Invite
        Inherits Invitation

        Public Sub New()
            MyBase.New("invite")
        End Sub

    End Class

End Namespace
