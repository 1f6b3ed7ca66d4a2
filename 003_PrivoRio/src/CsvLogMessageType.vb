''' <summary>
''' Groups the string codes that tag CSV log entries by message type; no two values match, so each
''' code maps back to exactly one constant.
''' </summary>
Class CsvLogMessageType
    Public Const Send As String = "S"
    Public Const Receive As String = "R"
    Public Const Offline As String = "O"
    Public Const Acknowledgement As String = "A"
    Public Const GroupChatAcknowledgement As String = "GA"
    ''' <summary>
    ''' Unlike the other values, this one is a full word rather than a one- or two-letter code.
    ''' </summary>
    Public Const StarredMessage As String = "StarredMessages"
    Public Const Star As String = "SR"
    Public Const ActivityLog As String = "X"
    Public Const UpdatePlugin As String = "UP"
    Public Const UpdateClient As String = "UC"
    Public Const MailRead As String = "MR"
End Class
