Partial Class frmUsers
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblFavouriteUser As System.Windows.Forms.Label
    Friend WithEvents lblRecent As System.Windows.Forms.Label
    Friend WithEvents lblAllUser As System.Windows.Forms.Label

End Class
