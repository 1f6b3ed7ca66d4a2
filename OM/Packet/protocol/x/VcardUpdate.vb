Namespace Packet.protocol.x

    ''' <summary>Avatar hash in a presence (vcard-temp:x:update): Photo is the photo key.</summary>
    Public Class VcardUpdate
        Inherits Element

        Public Const Uri As String = "vcard-temp:x:update"

        Public Sub New()
            MyBase.New("x", Uri)
        End Sub

        Public Property Photo As String
            Get
                Return GetTag("photo")
            End Get
            Set(value As String)
                SetTag("photo", value)
            End Set
        End Property

    End Class

End Namespace
