Partial Class frmMain
    Inherits PrivoRio.frmResize

End Class
