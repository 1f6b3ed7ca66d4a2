Namespace Packet.protocol.advanced

    ''' <summary>Stream initiation for a file transfer (http://jabber.org/protocol/si).</summary>
    Public Class SI
        Inherits Element

        Public Const Uri As String = "http://jabber.org/protocol/si"

        Public Sub New()
            MyBase.New("si", Uri)
        End Sub

        Public Property Id As String
            Get
                Return GetAttribute("id")
            End Get
            Set(value As String)
                SetAttribute("id", value)
            End Set
        End Property

        Public Property File As SiFile
            Get
                Return SelectSingleElement(Of SiFile)()
            End Get
            Set(value As SiFile)
                ReplaceChild(GetType(SiFile), value)
            End Set
        End Property

    End Class

End Namespace
