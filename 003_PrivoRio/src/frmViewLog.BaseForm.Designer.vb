Partial Class frmViewLog
    Inherits OM.Plugin.frmBorder

End Class
