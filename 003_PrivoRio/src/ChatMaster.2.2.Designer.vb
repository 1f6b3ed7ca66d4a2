Partial Class ChatMaster
    Inherits OM.Plugin.Details

End Class
