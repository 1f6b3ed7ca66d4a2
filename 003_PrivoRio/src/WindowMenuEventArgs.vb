''' <summary>
''' This follows the standard sender and event-args shape, so it can back an event declaration.
''' </summary>
Public Delegate Sub WindowMenuEventHandler(ByVal sender As System.Object, ByVal ev As WindowMenuEventArgs)
