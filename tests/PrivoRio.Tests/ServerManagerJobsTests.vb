Imports System.IO
Imports OM.Client
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports Xunit

''' <summary>A user's photo set in ServerManager, as a client asks for it after the roster push (Actions.RequestVCardPhotoOnly).</summary>
Public Class ServerManagerPhotoTests

    <Fact>
    Public Sub ThePhotoRequestGetsThePhotoServerManagerSaved()
        Using sv As New StandIn()
            Dim ann = sv.Repo.GetUserByLoginName("ann")
            ' frmUser's OK: <PHOTO_PATH>\<key>.jpg, PHOTO_PATH being Client\Profile\Photos\<company id>
            sv.Repo.AddPhoto(New OM.OMLSDB.DTO.Photo With {.UserID = ann.UserID, .PhotoFormat = ".jpg"})
            Dim key = sv.Repo.GetPhotoKey(ann.UserID)
            Dim folder = Path.Combine(sv.Dir, "Client", "Profile", "Photos", ann.CompanyID.ToString())
            Directory.CreateDirectory(folder)
            Using bmp As New Drawing.Bitmap(120, 120)
                bmp.Save(Path.Combine(folder, key & ".jpg"), Drawing.Imaging.ImageFormat.Jpeg)
            End Using
            Dim bob = sv.SignIn("bob")
            Dim answer As VcardIq = Nothing
            AddHandler bob.OnIq, Sub(s, iq)
                                     If iq.Type = IqType.result AndAlso iq.SelectSingleElement(Of Vcard)() IsNot Nothing Then answer = New VcardIq(iq)
                                 End Sub
            Dim before = ExClient.Client()
            Try
                ExClient.Init(bob)
                PrivoRio.Actions.RequestVCardPhotoOnly(sv.Server.KeyOf(ann))
                Assert.True(WaitFor(Function() answer IsNot Nothing))
                Assert.Equal(key, answer.Vcard.GetTag("PHOTOKEY"))
                Assert.Equal(120, answer.Vcard.Photo.Image.Width)
            Finally
                ExClient.Init(before)
            End Try
        End Using
    End Sub

End Class
