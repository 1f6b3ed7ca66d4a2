Namespace Packet.protocol.x

    ''' <summary>A field of a data form: var attribute and value children.</summary>
    Public Class Field
        Inherits Element

        Public Sub New()
            MyBase.New("field")
        End Sub

        Public Property Var As String
            Get
                Return GetAttribute("var")
            End Get
            Set(value As String)
                SetAttribute("var", value)
            End Set
        End Property

        Public Sub AddValue(text As String)
            AddChild(New Value(text))
        End Sub

        ''' <summary>The first value.</summary>
        Public Property FieldValue As String
            Get
                Return GetTag("value")
            End Get
            Set(value As String)
                SetTag("value", value)
            End Set
        End Property

    End Class

End Namespace
