Namespace Packet.protocol.client

    ''' <summary>The error child of a stanza: a code attribute and the message text.</summary>
    Public Class [Error]
        Inherits Element

        Public Sub New()
            MyBase.New("error")
        End Sub

        Public Sub New(code As Integer, message As String)
            MyBase.New("error")
            Me.Code = code
            Me.Message = message
        End Sub

        Public Property Code As Integer
            Get
                Return GetAttributeInt("code")
            End Get
            Set(value As Integer)
                SetAttribute("code", value)
            End Set
        End Property

        Public Property Message As String
            Get
                Return GetTag("text")
            End Get
            Set(value As String)
                SetTag("text", value)
            End Set
        End Property

    End Class

End Namespace
