''' <summary>The message kinds the view log filters by (frmViewLog.MsgType): received, sent, files.</summary>
Public Enum enuViewLogMessageType
    R
    S
    file
End Enum
