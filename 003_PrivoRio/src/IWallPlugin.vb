''' <summary>
''' Wall plugin contract: LoadWall, whose isClearCache defaults True and argument is optional, plus
''' RaiseMessage and RaiseOnActive.
''' </summary>
Public Interface IWallPlugin
    Sub LoadWall(Optional ByVal isClearCache As Boolean = True, Optional ByVal argument As String = "")
    Sub RaiseMessage(ByVal message As String)
    Sub RaiseOnActive()
End Interface
