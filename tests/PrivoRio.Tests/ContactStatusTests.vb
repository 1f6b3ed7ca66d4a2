Imports OM.Common
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>A status picked from the status menu (frmMain.SetMyStatus) as another client's list shows it.</summary>
Public Class ContactStatusTests

    <Fact>
    Public Sub LunchMeetingAndSteppedOutShowAsThemselvesNotIdle()
        For Each pair In {Tuple.Create(ShowType.Lunch, "Lunch"), Tuple.Create(ShowType.Meeting, "Meeting"), Tuple.Create(ShowType.xa, "Stepped Out")}
            Dim received = DirectCast(StreamParser.ParseElement(New Presence With {.Show = pair.Item1}.ToString()), Presence)
            ' Actions.ProcessPresence keeps the show value by its name; LUser turns it into the list status.
            Dim u As New OM.User.LUser With {.Status = received.Show.ToString()}
            Assert.Equal(pair.Item2, Modcommon.GetUserListStatus(u, True))
        Next
    End Sub

End Class
