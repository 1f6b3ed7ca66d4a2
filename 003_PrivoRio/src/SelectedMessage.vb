''' <summary>
''' Holds one message's sender display name, date and text, all as plain strings; the date is kept
''' as text and never parsed.
''' </summary>
Public Class SelectedMessage
    Private _Displayname As String
    Private _Date As String
    Private _Message As String
    ''' <summary>
    ''' Every field starts as String.Empty, so reading a property before it is set returns an empty
    ''' string, never Nothing.
    ''' </summary>
    Public Sub New()
        Displayname = String.Empty
        [Date] = String.Empty
        Message = String.Empty
    End Sub
    Public Property Displayname() As String
        Set(ByVal value As String)
            _Displayname = value
        End Set
        Get
            Return _Displayname
        End Get
    End Property
    Public Property [Date]() As String
        Set(ByVal value As String)
            _Date = value
        End Set
        Get
            Return _Date
        End Get
    End Property
    Public Property Message() As String
        Set(ByVal value As String)
            _Message = value
        End Set
        Get
            Return _Message
        End Get
    End Property


End Class
