Namespace Packet.protocol.iq

    ''' <summary>The software version query (jabber:iq:version).</summary>
    Public Class Version
        Inherits Element

        Public Const Uri As String = "jabber:iq:version"

        Public Sub New()
            MyBase.New("query", Uri)
        End Sub

        Public Property Name As String
            Get
                Return GetTag("name")
            End Get
            Set(value As String)
                SetTag("name", value)
            End Set
        End Property

        Public Property Ver As String
            Get
                Return GetTag("version")
            End Get
            Set(value As String)
                SetTag("version", value)
            End Set
        End Property

        Public Property Os As String
            Get
                Return GetTag("os")
            End Get
            Set(value As String)
                SetTag("os", value)
            End Set
        End Property

    End Class

End Namespace
