Namespace Packet.protocol.advanced

    ''' <summary>Marks a message as the edit of an earlier one (urn:xmpp:message-correct:0); Id is the edited message's id.</summary>
    Public Class MessageReplace
        Inherits Element

        Public Const Uri As String = "urn:xmpp:message-correct:0"

        Public Sub New()
            MyBase.New("replace", Uri)
        End Sub

        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                SetAttribute("id", value)
            End Set
        End Property

    End Class

End Namespace
