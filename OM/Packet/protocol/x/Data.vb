Namespace Packet.protocol.x

    ''' <summary>A data form (jabber:x:data) of fields.</summary>
    Public Class Data
        Inherits Element

        Public Const Uri As String = "jabber:x:data"

        Public Sub New()
            MyBase.New("x", Uri)
        End Sub

        Public Property Type As XDataFormType
            Get
                Return PacketEnum.Parse(GetAttribute("type"), XDataFormType.form)
            End Get
            Set(value As XDataFormType)
                SetAttribute("type", value.ToString())
            End Set
        End Property

        Public Function AddField(f As Field) As Field
            AddChild(f)
            Return f
        End Function

        Public Function GetField(var As String) As Field
            For Each f In SelectElements(Of Field)()
                If f.Var = var Then Return f
            Next
            Return Nothing
        End Function

    End Class

End Namespace
