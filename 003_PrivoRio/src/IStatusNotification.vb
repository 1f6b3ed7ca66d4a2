''' <summary>
''' Declares Init, a Dispose not tied to IDisposable, and an IsValid check keyed by a Long user ID.
''' </summary>
Public Interface IStatusNotification

    Sub Init()

    Sub Dispose()

    Function IsValid(ByVal userID As Long) As Boolean

End Interface
