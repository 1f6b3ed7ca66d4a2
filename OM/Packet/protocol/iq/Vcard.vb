Namespace Packet.protocol.iq

    ''' <summary>A vCard (vcard-temp) with upper-case field children (NICKNAME, EMAIL, PHOTO, ...).</summary>
    Public Class Vcard
        Inherits Element

        Public Const Uri As String = "vcard-temp"

        Public Sub New()
            MyBase.New("vCard", Uri)
        End Sub

        Public Property Nickname As String
            Get
                Return GetTag("NICKNAME")
            End Get
            Set(value As String)
                SetTag("NICKNAME", value)
            End Set
        End Property

        Public Property Photo As Photo
            Get
                Return SelectSingleElement(Of Photo)()
            End Get
            Set(value As Photo)
                ReplaceChild(GetType(Photo), value)
            End Set
        End Property

    End Class

End Namespace
