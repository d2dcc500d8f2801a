Imports Nexus

Public Class SessionTests
    <Fact>
    Public Sub LogInAsAdminShowsAllJobs()
        Using client = StartClient()
            Assert.False(String.IsNullOrEmpty(client.AppToken))
            LogIn(client, "Admin", "Admin#2026")
            Pump(Function() client.Tabs_Container.TabPages.Count > 0)
            Assert.Equal(Form1.Roles.Admin, client.MyRole)
            Assert.Equal("Logout", client.btn_LogInOut.Text)
            Console.WriteLine(String.Join("|", Messages))
            Console.WriteLine(client.lbl_LoginStatus.Text)
            Console.WriteLine(String.Join("|", client.Tabs_Container.TabPages.Cast(Of TabPage).Select(Function(t) t.Text)))
        End Using
    End Sub
End Class
