Namespace Packet.protocol.iq

    ''' <summary>A group child of a roster item (the user's department).</summary>
    Public Class Group
        Inherits Element

        Public Sub New()
            MyBase.New("group")
        End Sub

        Public Sub New(name As String)
            Me.New()
            Me.Name = name
        End Sub

        Public Property Name As String
            Get
                Return Value
            End Get
            Set(v As String)
                Value = v
            End Set
        End Property

    End Class

End Namespace
