''' <summary>
''' User tags requested after the rank update (Actions.UpdateRank).
''' </summary>
''' <remarks>
''' Known gap: nothing in this code base sends, answers or shows tags (no message type, no
''' handler, no view), so the request has nothing to ask for yet and does nothing.
''' </remarks>
Friend NotInheritable Class TagFunc
    Private Sub New()
    End Sub

    ''' <summary>Asks the server for the user tags. Does nothing yet (see remarks).</summary>
    Public Shared Sub RequestTag()
    End Sub
End Class
