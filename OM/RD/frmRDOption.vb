Namespace RD

    ''' <summary>The older remote-desktop options window (ChatMaster keeps one in fdesktop).</summary>
    Public Class frmRDOption
        Inherits Form
    End Class

End Namespace
