Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports Nexus

Public Class UpdaterTests
    Private Shared Function RunUpdater(record As String, ParamArray args As String()) As Integer
        ' Nexus.Updater.exe must sit beside the test assembly; it is run under mono.
        Dim updater = Path.Combine(Path.GetDirectoryName(GetType(UpdaterTests).Assembly.Location), "Nexus.Updater.exe")
        Dim start As New ProcessStartInfo("mono", """" & updater & """ " & String.Join(" ", args)) With {.UseShellExecute = False}
        ' NEXUS_INSTALLER_RECORD names the file that later receives the installer command line.
        start.EnvironmentVariables("NEXUS_INSTALLER_RECORD") = record
        Using p = Process.Start(start)
            ' A run longer than 60 s fails the test.
            Assert.True(p.WaitForExit(60000))
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub UpdaterDownloadsChecksAndStartsTheInstaller()
        Dim record = Path.GetTempFileName()
        ' Only the unique name is kept, so File.Exists later shows whether an installer was
        ' started.
        File.Delete(record)
        ' SHA-256 of the served installer as uppercase hex without dashes.
        Dim hash = BitConverter.ToString(SHA256.Create().ComputeHash(File.ReadAllBytes(Server.InstallerPath))).Replace("-", "")
        ' Without --nexus-path, the exit code is 1.
        Assert.Equal(1, RunUpdater(record, "--installer", Server.InstallerUrl, "--hash", hash))
        ' A hash of all zeros doesn't match, giving 2, and no record file is written.
        Assert.Equal(2, RunUpdater(record, "--installer", Server.InstallerUrl, "--hash", New String("0"c, 64), "--nexus-path", "/opt/nexus/Nexus.exe"))
        Assert.False(File.Exists(record))
        ' Option names match regardless of case. With every argument valid, the exit code is 0.
        Assert.Equal(0, RunUpdater(record, "--INSTALLER", Server.InstallerUrl, "--hash", hash, "--nexus-path", "/opt/nexus/Nexus.exe"))
        ' The record may appear after the updater exits, so it is polled for.
        Pump(Function() File.Exists(record), 20)
        Assert.Contains("NexusSetup /SILENT /NORESTART", File.ReadAllText(record))
    End Sub

    <Fact>
    Public Sub TheTimerCheckOffersTheNewestNewerRelease()
        Using client = StartClient()
            Dim field = Function(name As String) GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim tick = GetType(Form1).GetMethod("tmr_CheckForUpdates_Tick", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' Calls the tick handler directly instead of waiting for the timer interval.
            tick.Invoke(client, {Nothing, EventArgs.Empty})
            Pump(Function() client.UpdateList IsNot Nothing)
            Assert.True(CBool(field("UpdateIsAvailable").GetValue(client)))
            Assert.False(CBool(field("ThisUpdateIsCritical").GetValue(client)))

            ' Among these releases, 9.0 is the newest.
            client.UpdateList = New List(Of Form1.UpdateData) From {
                New Form1.UpdateData With {.Version = New Version(0, 9), .IsCritical = True},
                New Form1.UpdateData With {.Version = New Version(8, 0), .IsCritical = True},
                New Form1.UpdateData With {.Version = New Version(9, 0), .IsCritical = False}}
            Messages.Clear()
            field("UpdateIsAvailable").SetValue(client, True)
            ' No defers the update, which brings the 30-minute reminder message.
            Answers.Enqueue(DialogResult.No)
            GetType(Form1).GetMethod("CheckForUpdates", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(client, Nothing)
            Pump(Function() Messages.Count = 2)
            Assert.Equal({"Update Available: An update is available." & Environment.NewLine & "Would you like to install it now?",
                          "Update Deferred: You will be reminded about this update in 30 minutes."}, Messages)
        End Using
    End Sub
End Class
