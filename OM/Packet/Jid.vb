Namespace Packet

    ''' <summary>An address user@server/resource; the user part is the numeric user id, a room key holds "conference.".</summary>
    Public Class Jid
        Implements IComparable

        Public Property User As String
        Public Property Server As String
        Public Property Resource As String
        Public Property IsOwner As Boolean
        Public Property DisplayName As String

        Public Sub New(jid As String)
            Parse(jid)
        End Sub

        Private Sub Parse(jid As String)
            If jid Is Nothing Then jid = ""
            Dim rest As String = jid
            Dim slash As Integer = rest.IndexOf("/"c)
            If slash >= 0 Then
                Resource = rest.Substring(slash + 1)
                rest = rest.Substring(0, slash)
            End If
            Dim at As Integer = rest.IndexOf("@"c)
            If at >= 0 Then
                User = rest.Substring(0, at)
                Server = rest.Substring(at + 1)
            Else
                Server = rest
            End If
        End Sub

        ''' <summary>user@server without the resource.</summary>
        Public ReadOnly Property Bare As String
            Get
                If String.IsNullOrEmpty(User) Then Return Server
                Return User & "@" & Server
            End Get
        End Property

        Public ReadOnly Property BareJid As Jid
            Get
                Return New Jid(Bare)
            End Get
        End Property

        Public ReadOnly Property HasResource As Boolean
            Get
                Return Not String.IsNullOrEmpty(Resource)
            End Get
        End Property

        Public Overrides Function ToString() As String
            If HasResource Then Return Bare & "/" & Resource
            Return Bare
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            Return String.Equals(ToString(), obj.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().ToLowerInvariant().GetHashCode()
        End Function

        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Return String.Compare(ToString(), If(obj Is Nothing, "", obj.ToString()), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Operator =(a As Jid, b As Jid) As Boolean
            If a Is Nothing Then Return b Is Nothing
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As Jid, b As Jid) As Boolean
            Return Not a = b
        End Operator

        Public Shared Widening Operator CType(s As String) As Jid
            If s Is Nothing Then Return Nothing
            Return New Jid(s)
        End Operator

    End Class

End Namespace
