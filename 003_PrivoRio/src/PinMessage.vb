' Defines a pinned-message record with ids, text and modification time, and a response holding a
' list of pin details.
Imports OM.OMDB.DTO

Public Class PinMessageOuter
    Public Property pin_id As Int32
    Public Property user_id As Int32
    Public Property pin_user_id As Int32
    Public Property Message As String
    Public Property modified_date As DateTime
End Class

Public Class PinMessageResponse
    Public PinMessageDetail As List(Of PinMessageDetails)
End Class
