Namespace Packet.protocol

    ''' <summary>Base of message, presence and iq (a stanza): the to, from and id attributes.</summary>
    Public Class XElement
        Inherits Element

        Public Sub New()
        End Sub

        Public Sub New(tagName As String)
            MyBase.New(tagName)
        End Sub

        Public Property [To] As Jid
            Get
                Dim v = GetAttribute("to")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("to", value)
            End Set
        End Property

        Public Property From As Jid
            Get
                Dim v = GetAttribute("from")
                Return If(v Is Nothing, Nothing, New Jid(v))
            End Get
            Set(value As Jid)
                SetAttribute("from", value)
            End Set
        End Property

        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                If value Is Nothing Then RemoveAttribute("id") Else SetAttribute("id", value)
            End Set
        End Property

        ''' <summary>Exchanges to and from (for a reply).</summary>
        Public Sub Swap()
            Dim t = GetAttribute("to")
            Dim f = GetAttribute("from")
            RemoveAttribute("to")
            RemoveAttribute("from")
            If f IsNot Nothing Then SetAttribute("to", f)
            If t IsNot Nothing Then SetAttribute("from", t)
        End Sub

        Public Property [Error] As client.Error
            Get
                Return SelectSingleElement(Of client.Error)()
            End Get
            Set(value As client.Error)
                ReplaceChild(GetType(client.Error), value)
            End Set
        End Property

    End Class

End Namespace
