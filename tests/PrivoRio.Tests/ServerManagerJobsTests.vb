Imports System.IO
Imports OM.Client
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq
Imports Xunit

''' <summary>A user's photo set in ServerManager, as a client fetches it after the sign-in roster; one that comes in a batch of photos.</summary>
Public Class ServerManagerPhotoTests

    <Fact>
    Public Sub APhotoSetInServerManagerIsFetchedAndSavedAfterTheSignInRoster()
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
            Dim before = ExClient.Client()
            Try
                sv.UseAsProgramUser(bob)
                OM.Common.Modcommon.PROFILE_PATH = Path.Combine(sv.Dir, "bob", "Profile")
                OM.Common.Modcommon.PROFILE_BIG_PATH = Path.Combine(OM.Common.Modcommon.PROFILE_PATH, "Big")
                Directory.CreateDirectory(OM.Common.Modcommon.PROFILE_BIG_PATH)
                Dim iqs As New List(Of IQ)
                AddHandler bob.OnIq, Sub(s, iq)
                                         SyncLock iqs
                                             iqs.Add(iq)
                                         End SyncLock
                                     End Sub
                ' the sign-in roster as the main window hands it on; the answers as frmMain.OnIq hands them on
                Dim roster As IQ = Nothing
                AddHandler bob.OnRoster, Sub(s, iq) roster = iq
                bob.RequestRoster(False)
                Assert.True(WaitFor(Function() roster IsNot Nothing))
                PrivoRio.Actions.ProcessRoster(bob, roster)
                Assert.True(PumpUntil(Function()
                                          SyncLock iqs
                                              iqs.ForEach(Sub(iq) PrivoRio.Actions.ProcessIQ(bob, iq))
                                              iqs.Clear()
                                          End SyncLock
                                          Return File.Exists(OM.Common.Modcommon.GetProfileBigPath(key))
                                      End Function))
                Assert.True(File.Exists(Path.Combine(OM.Common.Modcommon.PROFILE_PATH, key)))
                Assert.Equal(key, OM.Common.Modcommon.OMDB.GetPhoto(ann.UserID).PhotoKey)
            Finally
                ExClient.Init(before)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ABatchPhotoOfAUserWithoutAPhotoKeyIsRecordedUnderTheKeyItCameWith()
        Using sv As New StandIn()
            Dim bob = sv.SignIn("bob")
            Dim before = ExClient.Client()
            Try
                sv.UseAsProgramUser(bob)
                OM.Common.Modcommon.PROFILE_PATH = Path.Combine(sv.Dir, "bob", "Profile")
                OM.Common.Modcommon.PROFILE_BIG_PATH = Path.Combine(OM.Common.Modcommon.PROFILE_PATH, "Big")
                Directory.CreateDirectory(OM.Common.Modcommon.PROFILE_BIG_PATH)
                Dim annID = sv.Repo.GetUserByLoginName("ann").UserID
                OM.User.UserCollection.Add(annID, New OM.User.LUser With {.UserId = annID, .Name = "ANN", .PhotoKey = ""})
                ' the contact list asks for ann's photo in a batch; the server's zip names it <user id>_<key>
                PrivoRio.DownloadProfileHelper.AddUser(annID)
                PrivoRio.DownloadProfileHelper.RequestDownloadUserProfile()
                Dim folder = Path.Combine(sv.Dir, "profiles")
                Directory.CreateDirectory(folder)
                Using bmp As New Drawing.Bitmap(120, 120)
                    bmp.Save(Path.Combine(folder, annID & "_k7.jpg"), Drawing.Imaging.ImageFormat.Jpeg)
                End Using
                Dim zip = Path.Combine(sv.Dir, "profiles.zip")
                Call New ICSharpCode.SharpZipLib.Zip.FastZip().CreateZip(zip, folder, False, "")
                Directory.Delete(folder, True)

                PrivoRio.DownloadProfileHelper.ProcessDownloadProfile(zip)

                Assert.True(File.Exists(OM.Common.Modcommon.GetProfileBigPath("k7")))
                Assert.Equal("k7", OM.Common.Modcommon.OMDB.GetPhoto(annID).PhotoKey)
            Finally
                ExClient.Init(before)
            End Try
        End Using
    End Sub

End Class
