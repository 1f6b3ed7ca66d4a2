''' <summary>
''' Numbered message-type codes: unassigned members count on from the previous value, so SEARCHMSG
''' is 3 and DEBUG, STATUS and CONTINUE_STATUS are 52 to 54.
''' </summary>
Public Enum OboCAD
    AUTHENTICATE = 1
    AUTH_FAILED = 2
    SEARCHMSG '3
    MORESEARCH '4
    CHATLOG '5
    MORECHATLOG '6
    SUGGESTREPLY '7
    ALTERNATEREPLY '8
    MODEL_DETAILS '9
    STOP_SEARCH '10
    SEARCH_IN '11
    AGENT_LIST '12
    SAMPLES '13
    EMAILIMPROVE '14
    PING = 51
    DEBUG
    STATUS
    CONTINUE_STATUS
End Enum

Public Module OboConstants
    Public Const MSG_SEP As String = ";EOL;"
End Module
