''' <summary>The kind of a message as its "mt" attribute gives it; 0 when it has none.</summary>
Public Enum MESSAGE_TYPE
    None = 0
    ''' <summary>A plug-in or command request (its "cmd" attribute says which).</summary>
    Command = 5
    ''' <summary>Message history: earlier messages, room messages after an ID, starred messages.</summary>
    History = 15
End Enum
