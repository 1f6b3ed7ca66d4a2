' Groups nested constant classes, two delegate signatures and two integer enums as shared type
' declarations of the Main form.
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' View kinds are plain uppercase strings, so callers compare them as text rather than as enum
    ''' values.
    ''' </summary>
    Private Class ViewType
        Public Const Service As String = "SERVICE"
        Public Const Group As String = "GROUP"
        Public Const User As String = "USER"
        Public Const LS As String = "LS"
        Public Const ChatRoom As String = "CHATROOM"
        Public Const API As String = "API"
    End Class

    Private Class CertificateType
        Public Const [Default] As String = "D"
        Public Const Custom As String = "C"
    End Class

    Private Delegate Sub SetColorDelegate(ctl As Control, clr As Color)
    Private Delegate Sub SetTextDelegate(ctl As Control, text As String)

#Region "Enums"
    Private Enum APITabEnum As Integer
        Plugins = 0
        API = 1
    End Enum

    ''' <summary>
    ''' Values run from zero upward in order.
    ''' </summary>
    Private Enum UsersEnum As Integer
        DisplayName = 0
        LoginName = 1
        Group = 2
        Phone = 3
    End Enum
#End Region
End Class
