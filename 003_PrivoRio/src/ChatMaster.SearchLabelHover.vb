' Swaps the image on five search and log labels as the pointer moves over and off them: each gets
' a blue or alternate image on hover and its plain image back on leave. Each handler sets one
' fixed resource and shares no state with the others.
Partial Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Only MouseHover is handled here, so the highlight waits for the hover delay.
    ''' </summary>
    Private Sub lblCloseSearch_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub

    Private Sub lblSearchUp_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblSearchUp.MouseHover
        lblSearchUp.Image = My.Resources.uparrow2_blue
    End Sub

    Private Sub lblSearchDown_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblSearchDown.MouseHover
        lblSearchDown.Image = My.Resources.downarrow2_blue
    End Sub

    ''' <summary>
    ''' Also handling MouseEnter shows the highlight at once; the later MouseHover sets the same
    ''' image again.
    ''' </summary>
    Private Sub lblStarredMsg_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblStarredMsg.MouseHover, lblStarredMsg.MouseEnter
        lblStarredMsg.Image = My.Resources.star1_blue
    End Sub

    ''' <summary>
    ''' Each leave handler undoes one hover handler by restoring the plain image.
    ''' </summary>
    Private Sub lblCloseSearch_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblCloseSearch.MouseLeave
        lblCloseSearch.Image = My.Resources.closegc
    End Sub

    Private Sub lblStarredMsg_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblStarredMsg.MouseLeave
        lblStarredMsg.Image = My.Resources.star1
    End Sub

    Private Sub lblSearchUp_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblSearchUp.MouseLeave
        lblSearchUp.Image = My.Resources.uparrow2
    End Sub

    Private Sub lblSearchDown_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblSearchDown.MouseLeave
        lblSearchDown.Image = My.Resources.downarrow2
    End Sub

    Private Sub lblViewLog_MouseLeave(sender As System.Object, e As System.EventArgs) Handles lblViewLog.MouseLeave
        lblViewLog.Image = My.Resources.searcharrow3
    End Sub

    Private Sub lblViewLog_MouseHover(sender As System.Object, e As System.EventArgs) Handles lblViewLog.MouseHover, lblViewLog.MouseEnter
        lblViewLog.Image = My.Resources.viewlog_blue
    End Sub

End Class
