Namespace Packet.protocol.x

    ''' <summary>A value child of a data-form field.</summary>
    Public Class Value
        Inherits Element

        Public Sub New()
            MyBase.New("value")
        End Sub

        Public Sub New(text As String)
            MyBase.New("value")
            Me.Value = text
        End Sub

    End Class

End Namespace
