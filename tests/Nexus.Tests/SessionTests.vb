Imports Microsoft.Win32
Imports Nexus

Public Class SessionTests
    ''' <summary>
    ''' Searches all descendants; Single throws on no match or on several matches.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub EachRoleGetsItsJobListAndLogOutClearsIt()
        Using client = StartClient()
            ' The client holds an app token before any user signs in.
            Assert.False(String.IsNullOrEmpty(client.AppToken))
            LogIn(client, "Admin", "Admin#2026")
            Pump(Function() client.Tabs_Container.TabPages.Count > 0)
            Assert.Equal(Form1.Roles.Admin, client.MyRole)
            Dim jobs = client.Tabs_Container.TabPages(0)
            Assert.Equal("All Jobs", jobs.Text.Trim())
            ' Waits for both tlpMain panels; the next assertion fails if they never appear.
            Pump(Function() jobs.Controls.Find("tlpMain", True).Length = 2)
            Assert.Equal(2, jobs.Controls.Find("tlpMain", True).Length)

            ' Logging out resets the role, removes every tab and resets the status text.
            client.btn_LogInOut.PerformClick()
            Pump(Function() client.btn_LogInOut.Text = "Login")
            Assert.Equal(Form1.Roles.LoggedOut, client.MyRole)
            Assert.Equal(0, client.Tabs_Container.TabPages.Count)
            Assert.Equal("You are not logged in.", client.lbl_LoginStatus.Text)

            LogIn(client, "user", "User#2026")
            Pump(Function() client.Tabs_Container.TabPages.Count > 0)
            ' The same client, signed in as an ordinary user, gets My Jobs instead of All Jobs.
            Assert.Equal("My Jobs", client.Tabs_Container.TabPages(0).Text.Trim())
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLogInsShowTheClientsMessages()
        Using client = StartClient()
            LogIn(client, "admin", "wrong password")
            LogIn(client, "nobody", "whatever")
            LogIn(client, "suspended", "Suspended#2026")
            ' An unknown user and a wrong password give the same message.
            Assert.Equal({"Invalid Credentials: Incorrect Username or Password", "Invalid Credentials: Incorrect Username or Password",
                          "Account Suspended: Your account has been suspended. Please contact the system administrator."}, Messages)
            Assert.Equal("Login", client.btn_LogInOut.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ForcedPasswordChangeSavesTheNewPassword()
        Using client = StartClient()
            ' Fills the PassChange dialog that the newhire sign-in opens, with the current
            ' password and a new one typed twice.
            OnDialog = Sub(f)
                           Dim change = CType(f, PassChange)
                           change.txt_CurrentPassword.Text = "Welcome#2026"
                           change.txt_NewPassword.Text = "Changed#2027"
                           change.txt_ConfirmPassword.Text = "Changed#2027"
                           change.btn_OK.PerformClick()
                       End Sub
            LogIn(client, "newhire", "Welcome#2026")
            ' Two messages appear, the success one last.
            Pump(Function() Messages.Count = 2)
            Assert.Equal("Success!: Your password was changed successfully.", Messages.Last)
            Assert.Contains("User newhire updated successfully!", client.Status_Main.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            client.btn_LogInOut.PerformClick()
            Pump(Function() client.btn_LogInOut.Text = "Login")
            LogIn(client, "newhire", "Changed#2027")
            Assert.Equal("Logout", client.btn_LogInOut.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SessionIsRenewedBeforeTheTokenExpires()
        ' A short token lifetime makes renewal happen within the wait of 10. Finally sets it back
        ' to 3600 for later tests.
        Server.Tokens.LifetimeSeconds = 62
        Try
            Using client = StartClient()
                LogIn(client, "manager", "Manager#2026")
                Dim first = client.SavedToken
                ' The wait ends as soon as SavedToken holds a different value.
                Pump(Function() client.SavedToken <> first, 10)
                Assert.NotEqual(first, client.SavedToken)
                Assert.Equal(Form1.Roles.Manager, client.MyRole)
            End Using
        Finally
            Server.Tokens.LifetimeSeconds = 3600
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAreSavedWhereTheClientReadsThem()
        Try
            Using client = StartClient()
                LogIn(client, "admin", "Admin#2026")
                client.OpenSettingsMenu()
                Dim page = client.Tabs_Container.SelectedTab
                ' The value 3 reads back as 180000 after restart: 3 × 60 000 ms.
                Find(Of NumericUpDown)(page, "nud_RefreshInterval").Value = 3
                ' Index 2 in each box gives the Compact style sorted by DueDate, and the Save
                ' double-click action.
                Find(Of ComboBox)(page, "cmb_JobListStyle").SelectedIndex = 2
                Find(Of ComboBox)(page, "cmb_DoubleClickAction").SelectedIndex = 2
                ' The font is chosen through the button's text, which the restarted client reads
                ' back.
                Find(Of Button)(page, "btn_DefaultFont").Text = FontFamily.GenericSerif.Name
                Find(Of Button)(page, "btn_SaveSettings").PerformClick()
                Assert.Equal(Form1.JobListStyles.Compact, client.JobListStyle)
                Assert.Equal(CompactView.GroupByCriteria.DueDate, client.JobListSortBy)
            End Using
            ' A second client must read back what the first one saved.
            Using restarted = StartClient()
                Assert.Equal(180000, restarted.RefreshInterval)
                Assert.Equal("Save", restarted.DoubleClickAction)
                Assert.Equal(FontFamily.GenericSerif.Name, restarted.DefaultListViewFont.Name)
                LogIn(restarted, "admin", "Admin#2026")
                Pump(Function() FindControls(Of GroupContainerControl)(restarted.Tabs_Container).Count > 0)
                Assert.NotEmpty(FindControls(Of GroupContainerControl)(restarted.Tabs_Container))
            End Using
        Finally
            ' Removes the saved settings so they don't carry into other tests; False means no
            ' error if the key is missing.
            Registry.CurrentUser.DeleteSubKeyTree("Software\PelraFen\Nexus\Settings", False)
        End Try
    End Sub


    <Fact>
    Public Sub AboutShowsTheVersionAndTheChangeLog()
        Using client = StartClient()
            Dim shown As New List(Of String)
            OnDialog = Sub(f)
                           If TypeOf f Is About Then
                               shown.Add(CType(f, About).lbl_Version.Text)
                               ' Deferred with BeginInvoke, so the About form's loop is running
                               ' when the changelog dialog opens on top of it.
                               f.BeginInvoke(New Action(Sub()
                                                            CType(f, About).btn_ViewChangelog.PerformClick()
                                                            f.Close()
                                                        End Sub))
                           ElseIf TypeOf f Is ChangelogViewer Then
                               shown.Add(CType(f, ChangelogViewer).rtb_ChangeLog.Text)
                               f.Close()
                           End If
                       End Sub
            client.OpenAboutBox()
            Assert.Equal(GetType(Form1).Assembly.GetName().Version.ToString, shown(0))
            ' Two entries: the version, then the changelog text.
            Assert.Equal(2, shown.Count)
        End Using
    End Sub
End Class
