Namespace Packet.protocol.advanced

    ''' <summary>The file child of a stream initiation: name, size, hash.</summary>
    Public Class SiFile
        Inherits Element

        Public Const Uri As String = "http://jabber.org/protocol/si/profile/file-transfer"

        Public Sub New()
            MyBase.New("file", Uri)
        End Sub

        Public Property Name As String
            Get
                Return GetAttribute("name")
            End Get
            Set(value As String)
                SetAttribute("name", value)
            End Set
        End Property

        Public Property Size As Long
            Get
                Dim l As Long
                Long.TryParse(GetAttribute("size"), l)
                Return l
            End Get
            Set(value As Long)
                SetAttribute("size", value)
            End Set
        End Property

    End Class

End Namespace
