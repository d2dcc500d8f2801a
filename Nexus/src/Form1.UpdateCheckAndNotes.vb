' Covers update checking, periodic tab refresh, RTF-to-HTML conversion and ListView scroll
' handling for the main form. CheckForUpdates works from UpdateList, which FetchUpdates fills. It
' picks the highest version above ApplicationVersion, asks the user, then starts a separate
' updater process and exits. The refresh timer reads the selected tab's TagData to choose what to
' reload, guarded by the shared RefreshInProgress flag. The scroll helpers pair a Win32
' scroll-info read with a scroll message, so SetListViewScrollPosition depends on
' GetListViewScrollPosition for its starting point.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' One entry of UpdateList. CheckForUpdates compares Version against ApplicationVersion, passes
    ''' InstallerUrl and Sha256Hash to the updater, and uses IsCritical to decide whether the user
    ''' may decline.
    ''' </summary>
    Public Class UpdateData
        Public Property Version As Version
        Public Property InstallerUrl As String
        Public Property Sha256Hash As String
        Public Property IsCritical As Boolean
        Public Property ReleaseNotes As String
        Public Property ReleasedUtc As DateTime
    End Class

    Friend Structure QNote
        Public TipIcon As ToolTipIcon
        Public TipTitle As String
        Public TipText As String
        Public TipDuration As Integer
        Public IsCritical As Boolean

        ' Constructor for easy initialization
        Public Sub New(icon As ToolTipIcon, title As String, text As String, duration As Integer, Critical As Boolean)
            TipIcon = icon
            TipTitle = title
            TipText = text
            TipDuration = duration
            IsCritical = Critical
        End Sub
    End Structure

    ' ============================================================================
    ' QuaraNo Transcription Payload Classes
    ' ============================================================================
    Private Class QuaraNoTranscriptionChunk
        Public Property Index As Integer
        Public Property StartSeconds As Double
        Public Property DurationSeconds As Double
        Public Property Path As String
        Public Property Transcript As String
    End Class

    Public Function GetProjectNameById(projectId As Integer) As String
        ' The two-argument If turns a missing match, or a Nothing name, into an empty string. When
        ' several projects share the id, the first in list order wins.
        Return If(MasterProjectList.Where(Function(p) p.projectId = projectId).Select(Function(p) p.projectName).FirstOrDefault(), String.Empty)
    End Function

    Private Async Sub CheckForUpdates()
        If Not UpdateIsAvailable Then
            ' Fetching happens only when no update is already flagged; otherwise the UpdateList
            ' already held is reused as is.
            Await FetchUpdates()
        End If

        If UpdateList Is Nothing OrElse UpdateList.Count = 0 Then
            MessageBox.Show("Your version of Nexus is up-to-date.", "No Updates Found",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Every path where nothing is installed pushes NextCheckForUpdates 30 minutes ahead,
            ' except the missing-updater path further down.
            NextCheckForUpdates = DateTime.Now.AddMinutes(30)
            Return
        End If

        ' Get newest version
        Dim newer = UpdateList.
        Where(Function(u) u.Version > ApplicationVersion).
        OrderBy(Function(u) u.Version).
        ToList()

        If newer.Count = 0 Then
            MessageBox.Show("Your version of Nexus is up-to-date.", "No Updates Found",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            NextCheckForUpdates = DateTime.Now.AddMinutes(30)
            Return
        End If

        Dim latest As UpdateData = newer.Last()
        ' Only the newest entry's flag counts, so a critical 2.2 followed by a non-critical 2.3 is
        ' offered as optional.
        Dim isCritical As Boolean = latest.IsCritical

        ' Ask user if they want to update now
        Dim updateMsg As String =
        If(isCritical,
           "A critical update is available and must be installed now." & Environment.NewLine &
           "Nexus will close and restart automatically.",
           "An update is available." & Environment.NewLine &
           "Would you like to install it now?")

        ' A critical update shows only OK, so the user cannot decline. The check below therefore
        ' lets critical updates through whatever result comes back.
        Dim buttons As MessageBoxButtons =
        If(isCritical, MessageBoxButtons.OK, MessageBoxButtons.YesNo)

        Dim result = MessageBox.Show(updateMsg, "Update Available",
                                     buttons, MessageBoxIcon.Information)

        If Not isCritical AndAlso result <> DialogResult.Yes Then
            MessageBox.Show("You will be reminded about this update in 30 minutes.",
                            "Update Deferred", MessageBoxButtons.OK, MessageBoxIcon.Information)
            NextCheckForUpdates = DateTime.Now.AddMinutes(30)
            Return
        End If

        ' At this point: either critical, or user chose YES
        MessageBox.Show("Nexus is about to install an update and will restart automatically.",
                        "Updating Nexus", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Launch updater
        Dim updaterPath = IO.Path.Combine(Application.StartupPath, "Updater", "Nexus.Updater.exe")

        ' This return leaves NextCheckForUpdates unchanged, unlike the deferral paths.
        If Not IO.File.Exists(updaterPath) Then
            MessageBox.Show("The update helper could not be found. Please reinstall Nexus.",
                            "Update Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Each value is wrapped in quotes so URLs or paths containing spaces reach the updater as
        ' single arguments.
        Dim args As String =
        $"--installer ""{latest.InstallerUrl}"" " & $"--hash ""{latest.Sha256Hash}"" " & $"--nexus-path ""{Application.ExecutablePath}"""

        Process.Start(New ProcessStartInfo() With {
            .FileName = updaterPath,
            .Arguments = args,
            .UseShellExecute = False
        })

        ' Exit runs right after the launch; the updater keeps running as its own process while
        ' Nexus closes.
        Application.Exit()
    End Sub

    Private Sub NotifyUser(message As String)
        ' The tray icon is made visible first because a balloon tip is shown only from a visible
        ' notify icon. The tip then lasts 10000 ms.
        ntf_Main.Visible = True
        ntf_Main.BalloonTipTitle = "Update Notification"
        ntf_Main.BalloonTipText = message
        ntf_Main.BalloonTipIcon = ToolTipIcon.Info
        ntf_Main.ShowBalloonTip(10000)
    End Sub

    Private Async Sub tmr_refresh_Tick(sender As Object, e As EventArgs) Handles tmr_refresh.Tick
        ' Skips ticks that arrive while an earlier tick is still awaiting a fetch, so refreshes
        ' never overlap.
        If RefreshInProgress = True Then Return

        ' Specific refresh logic for ClosableTabPages ===============================================================================
        If Tabs_Container.TabPages.Count > 0 Then
            Dim tab As ClosableTabPage = Tabs_Container.SelectedTab
            If tab.Tag IsNot Nothing Then
                Dim td As TagData = tab.Tag
                ' Id 0 is the projects list, reloaded asynchronously. Positive ids refresh the
                ' tab's TableLayoutPanel synchronously. Any other id only pumps messages. Each
                ' refresh moves NextRefresh RefreshInterval milliseconds past the current time.
                Select Case td.projectId
                    Case 0  ' Projects List
                        If Now > td.NextRefresh Then
                            RefreshInProgress = True
                            tab = Await FetchAndPopulateProjects(tab)
                            tab.Tag = EditTagData(tab.Tag, NameOf(td.NextRefresh), Now.AddMilliseconds(RefreshInterval))
                            RefreshInProgress = False
                        End If
                    Case Is > 0 ' Phases for Project
                        If Now > td.NextRefresh Then
                            Dim container As TableLayoutPanel = td.tlp
                            RefreshInProgress = True
                            RefreshControl(container)
                            tab.Tag = EditTagData(tab.Tag, NameOf(td.NextRefresh), Now.AddMilliseconds(RefreshInterval))
                            RefreshInProgress = False
                        End If
                    Case Else
                        Application.DoEvents()
                End Select
            End If
        End If

    End Sub
    ''' <summary>
    ''' Each character is selected and wrapped on its own, with tags closed in reverse order so they
    ''' nest. Bold "ab" becomes "&lt;b&gt;a&lt;/b&gt;&lt;b&gt;b&lt;/b&gt;". Only bold, italic and
    ''' underline survive; other formatting is dropped.
    ''' </summary>
    Private Function ConvertToHtml(ByVal inputRtf As String) As String
        Using rtb As New RichTextBox()
            Dim html As New StringBuilder()

            rtb.Rtf = inputRtf

            For i As Integer = 0 To rtb.TextLength - 1
                rtb.Select(i, 1)

                If rtb.SelectionFont.Bold Then html.Append("<b>")
                If rtb.SelectionFont.Italic Then html.Append("<i>")
                If rtb.SelectionFont.Underline Then html.Append("<u>")

                html.Append(rtb.SelectedText)

                If rtb.SelectionFont.Underline Then html.Append("</u>")
                If rtb.SelectionFont.Italic Then html.Append("</i>")
                If rtb.SelectionFont.Bold Then html.Append("</b>")
            Next

            Return html.ToString()
        End Using
    End Function

    ' ============================================================================
    ' Methods
    ' ============================================================================
    Public Function GetListViewScrollPosition(listView As ListView) As Integer
        Dim si As New NativeMethods.SCROLLINFO
        si.cbSize = CUInt(Marshal.SizeOf(si))
        ' Scroll-info read with a mask asking for the position, which is the only field used from
        ' the result.
        si.fMask = CUInt(&H4)

        ' Bar 1 is the vertical scroll bar. A failed call reports 0, the same as the top of the
        ' list.
        If NativeMethods.GetScrollInfo(listView.Handle, 1, si) Then
            Return si.nPos
        Else
            ' Handle error if GetScrollInfo fails
            Return 0
        End If
    End Function

    Public Sub SetListViewScrollPosition(listView As ListView, pos As Integer)
        ' The scroll is relative, so the target is turned into a delta from the current position.
        ' For example, current 3 and target 10 give 7.
        Dim delta As Integer = pos - GetListViewScrollPosition(listView)
        If delta <> 0 AndAlso listView.Items.Count > 0 Then
            ' The vertical amount is delta rows times the first item's height: a delta of 7 with
            ' 17-pixel rows scrolls 119 pixels. An empty list is skipped because the height comes
            ' from item 0.
            NativeMethods.SendMessage(listView.Handle, &H1014UI, IntPtr.Zero, New IntPtr(delta * listView.Items(0).Bounds.Height))
        End If
    End Sub
End Class
End Namespace
