Imports System.Drawing
Imports System.IO
Imports OM.Client
Imports OM.Common
Imports OM.OMDB
Imports OM.Packet.protocol.client
Imports Xunit

''' <summary>A status picked on the status menu as another client's contact list draws it under the name.</summary>
Public Class ContactRowStatusTests

    <Fact>
    Public Sub SteppedOutIsDrawnUnderTheContactsName()
        Using sv As New StandIn()
            Dim ann = sv.Client("ann"), bob = sv.Client("bob")
            Dim received As Presence = Nothing
            AddHandler bob.OnPresence, Sub(s, p) If p.Show = ShowType.xa Then received = p
            ann.Connect() : bob.Connect()
            Assert.True(WaitFor(Function() ann.Authenticated AndAlso bob.Authenticated))
            ' frmMain.SetMyStatus on ann's Stepped Out
            ExClient.Init(ann)
            ann.UserStatus = ShowType.xa
            PrivoRio.Actions.SendPresence()
            Assert.True(WaitFor(Function() received IsNot Nothing))

            ' bob's All tab, photos shown, ann online in her department before her presence comes
            ExClient.Init(bob)
            bob.IsRosterEnd = True
            bob.ReceivedPresense = True
            Modcommon.OMDB = New OMRepository(Path.Combine(sv.Dir, "bob.db3"))
            Modcommon.HIDE_PHOTO = False
            Modcommon.SORT_VIEW = Modcommon.SortType.Groups
            OM.User.GroupCollection.Add("Sales", New OM.User.GroupInfo With {.Groupname = "Sales"})
            OM.User.UserCollection.Add(ann.UserId, New OM.User.LUser With {.UserId = ann.UserId, .Name = "ANN", .Groupname = "Sales", .Key = received.From.Bare, .JKey = received.From, .UserStatus = OM.User.UserStatus.Online})
            Dim list = PrivoRio.My.MyProject.Forms.frmUsers
            list.Show()
            list.ShowAllUsers()
            PrivoRio.Actions.ProcessPresence(bob, received)

            ' ann's row has the status in the list's orange (#f89406) under her name
            Using bmp As New Bitmap(list.dgvUsers.Width, list.dgvUsers.Height)
                ' drawn twice: the first drawing gives the rows their heights (dgvusers_CellValueNeeded)
                list.dgvUsers.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                list.dgvUsers.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                Dim row = Enumerable.Range(0, list.dgvUsers.RowCount).First(Function(i) CType(list.dgvUsers(0, i), TextAndImageCell).UserId = ann.UserId)
                Dim r = list.dgvUsers.GetRowDisplayRectangle(row, True)
                Dim orange = 0
                For x = r.Left To r.Right - 1
                    For y = r.Top To r.Bottom - 1
                        Dim c = bmp.GetPixel(x, y)
                        If c.R > 200 AndAlso c.G > 110 AndAlso c.G < 180 AndAlso c.B < 80 Then orange += 1
                    Next
                Next
                Assert.True(orange > 10)
            End Using
        End Using
    End Sub

End Class
