' Gives five labels in the chat window a hover highlight by swapping their images between two
' resources from the project's resource file. Each label has a pair of handlers: MouseHover sets
' the highlighted image and MouseLeave puts back the default, so the two resource names in a pair
' must stay matched. MouseHover fires only after the pointer rests on the label briefly, so the
' highlight appears with a short delay, while MouseLeave restores the default at once.
Partial Class ChatMaster
    Inherits OM.Plugin.Details

    Private Sub lblCloseSearch_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCloseSearch.MouseHover
        Me.lblCloseSearch.Image = My.Resources.Resources.closegc1
    End Sub
    Private Sub lblSearchUp_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearchUp.MouseHover
        Me.lblSearchUp.Image = My.Resources.Resources.uparrow2_blue
    End Sub
    Private Sub lblSearchDown_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearchDown.MouseHover
        Me.lblSearchDown.Image = My.Resources.Resources.downarrow2_blue
    End Sub
    Private Sub lblStarredMsg_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStarredMsg.MouseHover
        Me.lblStarredMsg.Image = My.Resources.Resources.star1_blue
    End Sub
    ''' <summary>
    ''' Restores the image that the hover handler above replaced, so the close label does not stay
    ''' highlighted after the pointer moves away.
    ''' </summary>
    Private Sub lblCloseSearch_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCloseSearch.MouseLeave
        Me.lblCloseSearch.Image = My.Resources.Resources.closegc
    End Sub
    Private Sub lblStarredMsg_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStarredMsg.MouseLeave
        Me.lblStarredMsg.Image = My.Resources.Resources.star1
    End Sub
    Private Sub lblSearchUp_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearchUp.MouseLeave
        Me.lblSearchUp.Image = My.Resources.Resources.uparrow2
    End Sub

    Private Sub lblSearchDown_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearchDown.MouseLeave
        Me.lblSearchDown.Image = My.Resources.Resources.downarrow2
    End Sub
    Private Sub lblViewLog_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblViewLog.MouseLeave
        Me.lblViewLog.Image = My.Resources.Resources.searcharrow3
    End Sub
    Private Sub lblViewLog_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblViewLog.MouseHover
        Me.lblViewLog.Image = My.Resources.Resources.viewlog_blue
    End Sub
End Class
