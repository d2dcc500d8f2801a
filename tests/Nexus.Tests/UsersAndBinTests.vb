Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports Nexus
Imports Newtonsoft.Json.Linq

Public Class UsersAndBinTests
    ''' <summary>Clicks the named item of the context menu on screen (Mono keeps every ToolStrip in ToolStripManager.toolstrips).</summary>
    Private Shared Sub ClickMenu(item As String)
        ' Static is needed because toolstrips is a shared field.
        Dim strips = CType(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
        ' Takes the last visible menu that holds the item, so other menus still on screen are
        ' skipped.
        Dim menu = strips.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Last(Function(m) m IsNot Nothing AndAlso m.Visible AndAlso m.Items.Cast(Of ToolStripItem).Any(Function(i) i.Text = item))
        ' Closed before the click, so the item's action runs with no popup open.
        menu.Close()
        menu.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = item).PerformClick()
    End Sub

    ''' <summary>Opens a main-menu item as a user does and returns the tab it shows.</summary>
    Private Shared Function OpenTab(client As Form1, item As String) As TabPage
        ' OnClick on the main-menu picture box opens the menu that ClickMenu then searches.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(client.pb_MainMenu, {EventArgs.Empty})
        ClickMenu(item)
        ' Tab titles carry padding, hence Trim.
        Dim tab = Function() client.Tabs_Container.TabPages.Cast(Of TabPage).FirstOrDefault(Function(t) t.Text.Trim() = item)
        Pump(Function() tab() IsNot Nothing)
        Return tab()
    End Function

    Private Shared Function Rows(lv As ListView) As List(Of String)
        Return lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList()
    End Function

    Private Shared Sub UserTab(client As Form1, ByRef lv As ListView, ByRef buttons As Dictionary(Of String, Button))
        ' The tab's first control holds one ListView and one Panel of buttons. Single throws if
        ' either is missing or repeated, and ToDictionary throws on two buttons with the same
        ' text.
        Dim panel = OpenTab(client, "User Management").Controls(0)
        lv = panel.Controls.OfType(Of ListView).Single()
        buttons = panel.Controls.OfType(Of Panel).Single().Controls.OfType(Of Button).ToDictionary(Function(b) b.Text)
    End Sub

    ''' <summary>The stand-in's API with the client's token: files are put in the bin through it.</summary>
    Private Shared Function Api(client As Form1, method As String, path As String, Optional content As HttpContent = Nothing) As String
        Using http As New HttpClient()
            http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", client.SavedToken)
            ' The URL is built as SiteURL + ApiPath + "/" + path. The body is returned whatever
            ' the status.
            Dim response = http.SendAsync(New HttpRequestMessage(New HttpMethod(method), $"{client.SiteURL}{client.ApiPath}/{path}") With {.Content = content}).Result
            Return response.Content.ReadAsStringAsync().Result
        End Using
    End Function

    Private Shared Sub BinFile(client As Form1, name As String)
        ' Three bytes of content are enough for the upload.
        Dim form As New MultipartFormDataContent From {{New ByteArrayContent({1, 2, 3}), "file", name}}
        Dim fileId = CStr(JObject.Parse(Api(client, "POST", "projects/2/sections/Files/files", form))("fileId"))
        ' Deleting right after the upload leaves the file in the recycle bin.
        Api(client, "DELETE", $"projects/2/files/{fileId}")
    End Sub

    <Fact>
    Public Sub AdminAddsEditsAndDeletesUser()
        Using client = StartClient()
            LogIn(client, "admin", "Admin#2026")
            Dim lv As ListView = Nothing, buttons As Dictionary(Of String, Button) = Nothing
            UserTab(client, lv, buttons)
            ' The admin sees every seeded account, listed by name.
            Assert.Equal({"admin", "manager", "newhire", "retired", "suspended", "user"}, Rows(lv))
            OnDialog = Sub(f)
                           Dim uf = CType(f, UsersForm)
                           ' The admin can give any of the three roles.
                           Assert.Equal({"Admin", "Manager", "User"}, uf.cmb_Role.Items.Cast(Of String))
                           uf.txt_Username.Text = "temp" : uf.txt_DisplayName.Text = "Tim Temp" : uf.txt_Shortcode.Text = "TT"
                           uf.txt_Password.Text = "Temp#2026" : uf.txt_ConfirmPassword.Text = "Temp#2026"
                           uf.cmb_Role.SelectedItem = "Manager" : uf.cmb_Status.SelectedItem = "Active"
                           uf.btn_Create.PerformClick()
                       End Sub
            buttons("Add User").PerformClick()
            ' Waits on the server's user list rather than on the ListView.
            Pump(Function() Api(client, "GET", "users").Contains("""temp"""))
            Assert.Contains("Tim Temp", Api(client, "GET", "users"))

            ' The tab is removed and reopened so the list is read fresh and includes temp.
            client.Tabs_Container.TabPages.Remove(client.Tabs_Container.SelectedTab)
            UserTab(client, lv, buttons)
            lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "temp").Selected = True
            OnDialog = Sub(f)
                           Dim uf = CType(f, UsersForm)
                           ' The username cannot be changed when editing.
                           Assert.True(uf.txt_Username.ReadOnly)
                           uf.txt_DisplayName.Text = "Tom Temp"
                           uf.btn_Create.PerformClick()
                       End Sub
            buttons("Edit User").PerformClick()
            Pump(Function() lv.Items.Cast(Of ListViewItem).Any(Function(i) i.SubItems(1).Text = "Tom Temp"))
            Assert.Equal({"admin", "manager", "newhire", "retired", "suspended", "temp", "user"}, Rows(lv))

            lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "temp").Selected = True
            Answers.Enqueue(DialogResult.Yes)
            buttons("Delete User").PerformClick()
            Dim oldList = lv
            ' Deleting shows a new ListView, so the wait is for a filled list other than the old
            ' one.
            Pump(Function() client.Tabs_Container.SelectedTab?.Controls(0).Controls.OfType(Of ListView).Any(Function(l) l IsNot oldList AndAlso l.Items.Count > 0))
            Assert.Equal({"admin", "manager", "newhire", "retired", "suspended", "user"}, Rows(client.Tabs_Container.SelectedTab.Controls(0).Controls.OfType(Of ListView).Single()))
            Assert.DoesNotContain("""temp""", Api(client, "GET", "users"))
        End Using
    End Sub

    <Fact>
    Public Sub ManagerSeesOnlyUsers()
        Using client = StartClient()
            LogIn(client, "manager", "Manager#2026")
            Dim lv As ListView = Nothing, buttons As Dictionary(Of String, Button) = Nothing
            UserTab(client, lv, buttons)
            ' A manager sees only User-role accounts, has no Delete User button, and can create
            ' only Users.
            Assert.Equal({"newhire", "retired", "suspended", "user"}, Rows(lv))
            Assert.Equal({"Add User", "Edit User"}, buttons.Keys)
            Dim roles As String() = Nothing
            OnDialog = Sub(f)
                           roles = CType(f, UsersForm).cmb_Role.Items.Cast(Of String).ToArray()
                           CType(f, UsersForm).btn_Close.PerformClick()
                       End Sub
            buttons("Add User").PerformClick()
            Assert.Equal({"User"}, roles)
        End Using
    End Sub

    <Fact>
    Public Sub RecycleBinRefreshesRestoresAndPurges()
        Using client = StartClient()
            LogIn(client, "admin", "Admin#2026")
            Dim tab = OpenTab(client, "Recycle Bin")
            Dim lv = tab.Controls.OfType(Of ListView).Single()
            BinFile(client, "kept.txt")
            BinFile(client, "gone.txt")
            ' The tab's right-click Refresh re-reads the bin.
            Dim rect = client.Tabs_Container.GetTabRect(client.Tabs_Container.SelectedIndex)
            ' A right-click at a point inside the selected tab's header opens the tab menu that
            ' holds Refresh.
            GetType(TabControl).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(client.Tabs_Container, {New MouseEventArgs(MouseButtons.Right, 1, rect.X + 5, rect.Y + 5, 0)})
            ClickMenu("Refresh")
            Pump(Function() Rows(lv).Contains("kept.txt") AndAlso Rows(lv).Contains("gone.txt"))
            ' A click on a column header sorts by it.
            GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lv, {New ColumnClickEventArgs(0)})
            ' Column 0 is sorted ascending, ignoring case under the current culture.
            Assert.Equal(Rows(lv).OrderBy(Function(r) r, StringComparer.CurrentCultureIgnoreCase), Rows(lv))

            lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "kept.txt").Selected = True
            lv.ContextMenuStrip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "Restore").PerformClick()
            Pump(Function() Not Rows(lv).Contains("kept.txt"))
            Assert.Contains("kept.txt", Api(client, "GET", "projects/2/files"))
            ' The balloon confirms the restore by file name.
            Assert.Equal("kept.txt was restored.", client.ntf_Main.BalloonTipText)

            lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "gone.txt").Selected = True
            Answers.Enqueue(DialogResult.Yes)
            lv.ContextMenuStrip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "Permanently Delete").PerformClick()
            Pump(Function() Not Rows(lv).Contains("gone.txt"))
            ' The purged file must be in neither the bin nor the project.
            Assert.DoesNotContain("gone.txt", Api(client, "GET", "recycleBinContents") & Api(client, "GET", "projects/2/files"))
            ' The second notification waits until the first balloon has had its time.
            Assert.Equal("kept.txt was restored.", client.ntf_Main.BalloonTipText)
            Pump(Function() client.ntf_Main.BalloonTipText = "gone.txt was permanently deleted.")
        End Using
    End Sub
End Class
