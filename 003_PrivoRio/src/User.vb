''' <summary>
''' Empty subclasses that expose the library's LUser and GroupInfo types under local names.
''' </summary>
Public Class User
    Inherits OM.User.LUser
End Class

Public NotInheritable Class UserGroup
    Inherits OM.User.GroupInfo
End Class
