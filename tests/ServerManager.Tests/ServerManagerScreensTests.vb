''' <summary>A server database of company Acme in a folder of its own, as Main_Load sets the globals; the forms get a display (an Xvfb of the tests' own when none is set).</summary>
Friend NotInheritable Class ScreensData
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "smscreens-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        TestDisplay.Ensure()
        Directory.CreateDirectory(Dir)
        ' the forms' calls to the chat server's web API go nowhere
        ConfigOpt.SetOption("WebAPIPort", "9")
        gLS = New OM.OMLSDB.DAL.LSRepository("D", Path.Combine(Dir, "OMLS.db3"))
        COMPANY_ID = gLS.AddCompany(New OM.OMLSDB.DTO.Company With {.CompanyName = "Acme"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        gLS.Close()
        gLS = Nothing
        Directory.Delete(Dir, True)
    End Sub

End Class

''' <summary>The licence check (Main.CheckVersionLicense) with a registration ID typed on the Configuration page.</summary>
Public Class LicenceKeyTests

    <Fact>
    Public Sub ATypedKeyIsInvalid_AndAllowsNoStart()
        Using New ScreensData()
            Dim m As New Main()
            CType(m.Controls.Find("txtCompanyName", True)(0), TextBox).Text = "Acme"
            CType(m.Controls.Find("txtLSRegID", True)(0), TextBox).Text = "ABCD-1234-EFGH-5678"

            Dim allowed = GetType(Main).GetMethod("CheckVersionLicense", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m, Nothing)

            Assert.False(CBool(allowed))
            Assert.Equal("Invalid license key.", CType(m.Controls.Find("tStrip", True)(0), ToolStrip).Items("ToolStripLSProStatus").Text)
        End Using
    End Sub

End Class

''' <summary>The Plugins page: PluginList shows the plug-in found in Plugins, and its PluginBox's Enable and Disable change the list the chat server sends the clients.</summary>
Public Class PluginListTests

    Private Shared Sub Click(box As PluginBox, name As String)
        CType(box.Controls.Find(name, True)(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub EnablePutsOutputWallInTheServersList_DisableTakesItOut()
        Using data As New ScreensData()
            PLUGIN_PATH = Path.Combine(data.Dir, "Plugins")
            Directory.CreateDirectory(PLUGIN_PATH)
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OutputWall.dll"), Path.Combine(PLUGIN_PATH, "OutputWall.dll"))

            Dim list As New PluginList()
            list.Show()
            Dim box = list.Controls.OfType(Of PluginBox)().Single()
            Assert.Equal("Output Wall", box.PluginInfo.Title)
            Click(box, "btnEnable")
            Assert.Equal({"Output Wall"}, gLS.GetPlugins().Select(Function(p) p.Title).ToArray())

            ' shown again, the list knows it enabled
            Dim again As New PluginList()
            again.Show()
            Assert.Equal(gLS.GetPlugins()(0).PluginID, again.Controls.OfType(Of PluginBox)().Single().PluginID)
            again.Close()

            Click(box, "btnDisable")
            Assert.Empty(gLS.GetPlugins())
            list.Close()
        End Using
    End Sub

End Class

''' <summary>User Import Export: the company's users to a CSV file, and users from one.</summary>
Public Class UserImportExportTests

    <Fact>
    Public Sub ExportedUsersComeBackRefused_NewRowsAreAdded()
        Using data As New ScreensData()
            Dim sales = gLS.AddGroup(New OM.OMLSDB.DTO.Group With {.CompanyID = COMPANY_ID, .GroupName = "Sales"})
            gLS.AddUser(New OM.OMLSDB.DTO.User With {.CompanyID = COMPANY_ID, .DisplayName = "Ann Lee", .LoginName = "ann", .GroupId = sales, .GroupName = "Sales", .Active = True, .Role = "U"})
            Dim csv = Path.Combine(data.Dir, "users.csv")
            Dim dlg As New frmUserImportExport()

            Assert.Equal(1, dlg.ExportUsers(csv))
            Assert.Equal("""Ann Lee"",""ann"","""","""",""Sales"","""",""True"",""U""", File.ReadAllLines(csv)(1))

            File.AppendAllLines(csv, {"""Dana White"",""dana"",""danapw"",""dana@acme.test"",""sales"","""","""",""M""", """No Login"","""",""pw"","""","""","""","""",""U"""})
            Dim messages = dlg.ImportUsers(csv)

            Assert.Equal({"Row 2: refused, the login name 'ann' already exists.", "Row 4: refused, the login name is empty.", "1 users imported, 2 rows refused."}, messages.ToArray())
            Dim dana = gLS.GetUserByLoginName("dana")
            Assert.Equal(gLS.SaltMd5AddSecret("danapw"), dana.Password)
            Assert.Equal(sales, dana.GroupId)
            Assert.True(dana.Active)
            Assert.Equal("M", dana.Role)
        End Using
    End Sub

End Class

''' <summary>Online Users' Information (UserLog): the signed-in users' vCards as the admin channel passes them on.</summary>
Public Class UserLogTests

    <Fact>
    Public Sub AVCardOnTheAdminChannelShowsAsTheUsersRow()
        Using New ScreensData()
            CSConnection.Client = New CSClient()
            Dim frm As New UserLog()
            frm.Show()
            Dim rows = frm.Controls.OfType(Of ListView)().Single().Items
            For Each ram In {"8 GB", "16 GB"}
                Dim iq As New OM.Packet.protocol.iq.VcardIq(OM.Packet.protocol.client.IqType.set)
                For Each tag In {({"NICKNAME", "Ann Lee"}), ({"USERNAME", "ann"}), ({"HOSTNAME", "pc-ann"}), ({"HOSTIP", "10.0.0.5"}), ({"OS", "Windows 10"}), ({"RAM", ram})}
                    iq.Vcard.SetTag(tag(0), tag(1))
                Next
                CSConnection.Client.ProcessStreamElement(iq)
                ' the vCard comes on a pool thread and reaches the window through its message loop
                Dim until = Date.UtcNow.AddSeconds(5)
                While Not (rows.Count = 1 AndAlso rows(0).SubItems(7).Text = ram) AndAlso Date.UtcNow < until
                    Application.DoEvents()
                End While
            Next

            ' the second vCard of the same user takes the place of the first
            Dim row = rows.Cast(Of ListViewItem)().Single()
            Assert.Equal({"Ann Lee", "ann", "U", "pc-ann", "10.0.0.5", "Windows 10", "", "16 GB"}, row.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(8).Select(Function(s) s.Text).ToArray())
            frm.Close()
            CSConnection.Client = Nothing
        End Using
    End Sub

End Class

''' <summary>Notes (NotesList): the notes kept under &lt;log path&gt;\&lt;company&gt;\Notes.</summary>
Public Class NotesListTests

    <Fact>
    Public Sub TheCompanysNotesAreListed_AndTheSelectedNoteShown()
        Using data As New ScreensData()
            Dim logDir = Path.Combine(data.Dir, "logs")
            gLS.SaveSettings(New OM.OMLSDB.DTO.Settings With {.CompanyID = COMPANY_ID, .Type = "LP", .Value = logDir})
            Dim annNotes = Path.Combine(logDir, CStr(COMPANY_ID), "Notes", "ann")
            Directory.CreateDirectory(annNotes)
            File.WriteAllText(Path.Combine(annNotes, "plan.txt"), "call the Sales leads")

            Dim frm As New ServerManager.Forms.NotesList()
            frm.Show()
            Dim lv = frm.Controls.OfType(Of ListView)().Single()
            Assert.Equal(Path.Combine("ann", "plan.txt"), lv.Items.Cast(Of ListViewItem)().Single().Text)
            lv.Items(0).Selected = True
            Assert.Equal("call the Sales leads", frm.Controls.OfType(Of TextBox)().Single().Text)
            frm.Close()
        End Using
    End Sub

End Class
