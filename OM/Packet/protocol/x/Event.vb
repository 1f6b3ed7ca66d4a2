Namespace Packet.protocol.x

    ''' <summary>Message event (jabber:x:event): the id of the message it reports on and flags such as delivered, displayed, acknowledged, voted, reacted.</summary>
    Public Class [Event]
        Inherits Element

        Public Const Uri As String = "jabber:x:event"

        Public Sub New()
            MyBase.New("x", Uri)
        End Sub

        Public Property Id As String
            Get
                Return GetTag("id")
            End Get
            Set(value As String)
                SetTag("id", value)
            End Set
        End Property

        Private Function GetFlag(tag As String) As Boolean
            Return HasTag(tag)
        End Function

        Private Sub SetFlag(tag As String, value As Boolean)
            If value Then SetTag(tag) Else RemoveTag(tag)
        End Sub

        Public Property Offline As Boolean
            Get
                Return GetFlag("offline")
            End Get
            Set(value As Boolean)
                SetFlag("offline", value)
            End Set
        End Property

        Public Property Delivered As Boolean
            Get
                Return GetFlag("delivered")
            End Get
            Set(value As Boolean)
                SetFlag("delivered", value)
            End Set
        End Property

        Public Property ServerDelivered As Boolean
            Get
                Return GetFlag("serverdelivered")
            End Get
            Set(value As Boolean)
                SetFlag("serverdelivered", value)
            End Set
        End Property

        Public Property Displayed As Boolean
            Get
                Return GetFlag("displayed")
            End Get
            Set(value As Boolean)
                SetFlag("displayed", value)
            End Set
        End Property

        Public Property Composing As Boolean
            Get
                Return GetFlag("composing")
            End Get
            Set(value As Boolean)
                SetFlag("composing", value)
            End Set
        End Property

        ''' <summary>The sender asks the receiver to acknowledge.</summary>
        Public Property Acknowledge As Boolean
            Get
                Return GetFlag("acknowledge")
            End Get
            Set(value As Boolean)
                SetFlag("acknowledge", value)
            End Set
        End Property

        Public Property Acknowledged As Boolean
            Get
                Return GetFlag("acknowledged")
            End Get
            Set(value As Boolean)
                SetFlag("acknowledged", value)
            End Set
        End Property

        Public Property Voted As Boolean
            Get
                Return GetFlag("voted")
            End Get
            Set(value As Boolean)
                SetFlag("voted", value)
            End Set
        End Property

        Public Property Reacted As Boolean
            Get
                Return GetFlag("reacted")
            End Get
            Set(value As Boolean)
                SetFlag("reacted", value)
            End Set
        End Property

    End Class

End Namespace
