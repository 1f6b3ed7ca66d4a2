Partial Class frmUsers
    Inherits System.Windows.Forms.Form

End Class
