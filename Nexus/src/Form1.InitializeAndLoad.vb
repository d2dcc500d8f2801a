Imports System.IO
Imports System.Media
Imports Microsoft.Win32

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are disposed only when disposing is True, meaning the call came from Dispose
        ' rather than from finalization.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs even if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Status_Main = New System.Windows.Forms.StatusStrip()
        Me.pnl_Sidebar = New System.Windows.Forms.Panel()
        Me.flp_SidePanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.pb_MainMenu = New System.Windows.Forms.PictureBox()
        Me.lbl_LoginStatus = New System.Windows.Forms.Label()
        Me.txt_Username = New System.Windows.Forms.TextBox()
        Me.txt_Password = New System.Windows.Forms.TextBox()
        Me.btn_LogInOut = New System.Windows.Forms.Button()
        Me.pnl_Main = New System.Windows.Forms.Panel()
        Me.Tabs_Container = New Nexus.ClosableTabControl()
        Me.YesNoMaybe = New System.Windows.Forms.ImageList(Me.components)
        Me.smallicons = New System.Windows.Forms.ImageList(Me.components)
        Me.tmr_refresh = New System.Windows.Forms.Timer(Me.components)
        Me.tmr_CheckForUpdates = New System.Windows.Forms.Timer(Me.components)
        Me.ntf_Main = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.pnl_Sidebar.SuspendLayout()
        Me.flp_SidePanel.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.pb_MainMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnl_Main.SuspendLayout()
        Me.SuspendLayout()
        '
        'Status_Main
        '
        Me.Status_Main.Location = New System.Drawing.Point(0, 479)
        Me.Status_Main.Name = "Status_Main"
        Me.Status_Main.Size = New System.Drawing.Size(1008, 22)
        Me.Status_Main.TabIndex = 0
        Me.Status_Main.Text = "StatusStrip1"
        '
        'pnl_Sidebar
        '
        Me.pnl_Sidebar.BackColor = System.Drawing.SystemColors.ControlDark
        Me.pnl_Sidebar.Controls.Add(Me.flp_SidePanel)
        Me.pnl_Sidebar.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnl_Sidebar.Location = New System.Drawing.Point(0, 0)
        Me.pnl_Sidebar.MinimumSize = New System.Drawing.Size(200, 0)
        Me.pnl_Sidebar.Name = "pnl_Sidebar"
        Me.pnl_Sidebar.Size = New System.Drawing.Size(200, 479)
        Me.pnl_Sidebar.TabIndex = 1
        '
        'flp_SidePanel
        '
        Me.flp_SidePanel.Controls.Add(Me.FlowLayoutPanel1)
        Me.flp_SidePanel.Controls.Add(Me.txt_Username)
        Me.flp_SidePanel.Controls.Add(Me.txt_Password)
        Me.flp_SidePanel.Controls.Add(Me.btn_LogInOut)
        Me.flp_SidePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flp_SidePanel.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flp_SidePanel.Location = New System.Drawing.Point(0, 0)
        Me.flp_SidePanel.Name = "flp_SidePanel"
        Me.flp_SidePanel.Size = New System.Drawing.Size(200, 479)
        Me.flp_SidePanel.TabIndex = 0
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.pb_MainMenu)
        Me.FlowLayoutPanel1.Controls.Add(Me.lbl_LoginStatus)
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(3, 3)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(194, 48)
        Me.FlowLayoutPanel1.TabIndex = 7
        '
        'pb_MainMenu
        '
        Me.pb_MainMenu.BackColor = System.Drawing.Color.Transparent
        Me.pb_MainMenu.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pb_MainMenu.Image = My.Resources.HamburgerMenu42px
        Me.pb_MainMenu.Location = New System.Drawing.Point(3, 3)
        Me.pb_MainMenu.Name = "pb_MainMenu"
        Me.pb_MainMenu.Size = New System.Drawing.Size(42, 42)
        Me.pb_MainMenu.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pb_MainMenu.TabIndex = 8
        Me.pb_MainMenu.TabStop = False
        '
        'lbl_LoginStatus
        '
        Me.lbl_LoginStatus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbl_LoginStatus.Location = New System.Drawing.Point(51, 0)
        Me.lbl_LoginStatus.Name = "lbl_LoginStatus"
        Me.lbl_LoginStatus.Size = New System.Drawing.Size(125, 45)
        Me.lbl_LoginStatus.TabIndex = 4
        Me.lbl_LoginStatus.Text = "You are not logged in."
        Me.lbl_LoginStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txt_Username
        '
        Me.txt_Username.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txt_Username.Location = New System.Drawing.Point(3, 57)
        Me.txt_Username.Name = "txt_Username"
        Me.txt_Username.Size = New System.Drawing.Size(196, 22)
        Me.txt_Username.TabIndex = 1
        '
        'txt_Password
        '
        Me.txt_Password.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txt_Password.Location = New System.Drawing.Point(3, 85)
        Me.txt_Password.Name = "txt_Password"
        Me.txt_Password.Size = New System.Drawing.Size(196, 22)
        Me.txt_Password.TabIndex = 2
        Me.txt_Password.UseSystemPasswordChar = True
        '
        'btn_LogInOut
        '
        Me.btn_LogInOut.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_LogInOut.Location = New System.Drawing.Point(3, 113)
        Me.btn_LogInOut.Name = "btn_LogInOut"
        Me.btn_LogInOut.Size = New System.Drawing.Size(196, 28)
        Me.btn_LogInOut.TabIndex = 3
        Me.btn_LogInOut.Text = "Login"
        Me.btn_LogInOut.UseVisualStyleBackColor = True
        '
        'pnl_Main
        '
        Me.pnl_Main.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.pnl_Main.Controls.Add(Me.Tabs_Container)
        Me.pnl_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl_Main.Location = New System.Drawing.Point(200, 0)
        Me.pnl_Main.Name = "pnl_Main"
        Me.pnl_Main.Size = New System.Drawing.Size(808, 479)
        Me.pnl_Main.TabIndex = 2
        '
        'Tabs_Container
        '
        Me.Tabs_Container.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tabs_Container.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.Tabs_Container.ItemSize = New System.Drawing.Size(100, 20)
        Me.Tabs_Container.Location = New System.Drawing.Point(0, 0)
        Me.Tabs_Container.Name = "Tabs_Container"
        Me.Tabs_Container.SelectedIndex = 0
        Me.Tabs_Container.Size = New System.Drawing.Size(808, 479)
        Me.Tabs_Container.TabIndex = 5
        '
        'YesNoMaybe
        '
        Me.YesNoMaybe.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.YesNoMaybe.Images.AddRange({My.Resources.icons8_blue_question_16, My.Resources.icons8_check_16, My.Resources.icons8_no_16})
        Me.YesNoMaybe.TransparentColor = System.Drawing.Color.Transparent
        Me.YesNoMaybe.Images.SetKeyName(0, "icons8-blue-question-16.png")
        Me.YesNoMaybe.Images.SetKeyName(1, "icons8-check-16.png")
        Me.YesNoMaybe.Images.SetKeyName(2, "icons8-no-16.png")
        '
        'smallicons
        '
        Me.smallicons.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.smallicons.Images.AddRange({My.Resources.icons8_file_16, My.Resources.icons8_word_16, My.Resources.icons8_pdf_16, My.Resources.icons8_txt_16, My.Resources.icons8_mp3_16, My.Resources.icons8_ogg_16, My.Resources.icons8_wav_16, My.Resources.icons8_wma_16, My.Resources.icons8_video_file_16, My.Resources.icons8_excel_16, My.Resources.icons8_powerpoint_16})
        Me.smallicons.TransparentColor = System.Drawing.Color.Transparent
        Me.smallicons.Images.SetKeyName(0, "icons8-file-16.png")
        Me.smallicons.Images.SetKeyName(1, "icons8-word-16.png")
        Me.smallicons.Images.SetKeyName(2, "icons8-pdf-16.png")
        Me.smallicons.Images.SetKeyName(3, "icons8-txt-16.png")
        Me.smallicons.Images.SetKeyName(4, "icons8-mp3-16.png")
        Me.smallicons.Images.SetKeyName(5, "icons8-ogg-16.png")
        Me.smallicons.Images.SetKeyName(6, "icons8-wav-16.png")
        Me.smallicons.Images.SetKeyName(7, "icons8-wma-16.png")
        Me.smallicons.Images.SetKeyName(8, "icons8-video-file-16.png")
        Me.smallicons.Images.SetKeyName(9, "icons8-excel-16.png")
        Me.smallicons.Images.SetKeyName(10, "icons8-powerpoint-16.png")
        '
        'tmr_refresh
        '
        Me.tmr_refresh.Interval = 5000
        '
        'tmr_CheckForUpdates
        '
        Me.tmr_CheckForUpdates.Enabled = True
        Me.tmr_CheckForUpdates.Interval = 30000
        '
        'ntf_Main
        '
        Me.ntf_Main.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ntf_Main.Visible = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 501)
        Me.Controls.Add(Me.pnl_Main)
        Me.Controls.Add(Me.pnl_Sidebar)
        Me.Controls.Add(Me.Status_Main)
        Me.Font = New System.Drawing.Font("Roboto", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(720, 480)
        Me.Name = "Form1"
        Me.Text = "StenoNexus"
        Me.pnl_Sidebar.ResumeLayout(False)
        Me.flp_SidePanel.ResumeLayout(False)
        Me.flp_SidePanel.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        CType(Me.pb_MainMenu, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnl_Main.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ' Notification Queue
    Private WithEvents QTimer As New Timer

    Private Function IsValidPrompts(bundle As SystemPromptsBundle) As Boolean
        ' Rejects a null bundle, a blank version, or any missing phase prompt.
        If bundle Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(bundle.Version) Then Return False
        If bundle.Prompts Is Nothing Then Return False

        With bundle.Prompts
            If .PhaseI_Proofing Is Nothing Then Return False
            If .PhaseII_Auditing Is Nothing Then Return False
            If .PhaseIII_Markup Is Nothing Then Return False
            ' This check must stay before the placeholder test below, which calls Contains on
            ' PhaseIV_RtfFormatting and would throw on Nothing. Prompts are tested only for
            ' Nothing here, so an empty string still passes.
            If .PhaseIV_RtfFormatting Is Nothing Then Return False
        End With

        ' VERY IMPORTANT: ensure placeholder for dynamic speaker rules exists
        If Not bundle.Prompts.PhaseIV_RtfFormatting.Contains("{{SPEAKER_FORMATTING_RULES}}") Then Return False

        Return True
    End Function

    ''' <summary>
    ''' AddNotification and QTimer_Tick share notificationQueue and QTimer. A note is either shown
    ''' at once or left in the queue for the timer to show later.
    ''' </summary>
    Friend Sub AddNotification(ByVal note As QNote)
        ' Taken before the enqueue so the note that makes the queue non-empty is the one shown at
        ' once.
        Dim wasEmpty As Boolean = (notificationQueue.Count = 0)

        ' Past five queued notes, a non-critical note drops the whole backlog and shows one
        ' summary balloon instead. Critical notes skip this cap and are always queued.
        If notificationQueue.Count >= 5 AndAlso Not note.IsCritical Then
            ntf_Main.BalloonTipTitle = "Too many notifications"
            ntf_Main.BalloonTipText = "Multiple notifications occurred. Please check the application for more details."
            ' Clearing drops every waiting note, including critical ones already queued, and the
            ' incoming note is not queued either.
            notificationQueue.Clear()
            ntf_Main.ShowBalloonTip(5000)
            Return
        End If

        notificationQueue.Enqueue(note)

        ' Example: the first note is shown and the timer starts, so the queue is empty but
        ' QTimer.Enabled is True. A second note arriving within that time takes the Else branch,
        ' is queued, and is shown on the next tick.
        If wasEmpty AndAlso Not QTimer.Enabled Then
            ' Show the first notification immediately
            ShowBalloonTip(note.TipIcon, note.TipTitle, note.TipText, note.TipDuration)
            ' The shown note is removed right away, so the queue only ever holds notes still
            ' waiting.
            notificationQueue.Dequeue()
            ' The interval is the shown note's duration, so the next balloon waits until this one
            ' has had its display time.
            QTimer.Interval = note.TipDuration
            QTimer.Start()
        Else
            ' Start the timer if not already running
            If Not QTimer.Enabled Then QTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Every balloon property is set before each show, so a note never keeps the title or text of
    ''' an earlier balloon, such as the summary balloon.
    ''' </summary>
    Private Sub ShowBalloonTip(icon As ToolTipIcon, title As String, text As String, duration As Integer)
        ntf_Main.Icon = My.Resources.Nexus_2
        ntf_Main.BalloonTipIcon = icon
        ntf_Main.BalloonTipTitle = title
        ntf_Main.BalloonTipText = text
        ntf_Main.ShowBalloonTip(duration)
    End Sub

    Private Sub QTimer_Tick(sender As Object, e As EventArgs) Handles QTimer.Tick
        TimedMessage(Status_Main, "QTimer.Tick", 5000)
        If notificationQueue.Any Then
            ' Dequeue shows the waiting notes in arrival order.
            Dim message As QNote = notificationQueue.Dequeue
            ShowBalloonTip(message.TipIcon, message.TipTitle, message.TipText, message.TipDuration)

            ' If there's another message, set the next interval and restart the timer
            If notificationQueue.Any Then
                ' Each gap matches the next note's TipDuration, e.g. a 3000 ms note waits 3 s
                ' after the previous balloon.
                QTimer.Interval = notificationQueue.Peek.TipDuration
            Else
                ' Once the timer is stopped, the next AddNotification finds an empty queue and a
                ' stopped timer, so that note is shown at once.
                QTimer.Stop()
            End If
        Else
            ' The queue can be empty at a tick if AddNotification cleared it while the timer was
            ' running.
            QTimer.Stop()
        End If
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ntf_Main.Icon = My.Resources.Nexus_2
        pb_MainMenu.Image = My.Resources.HamburgerMenu42px
        AppTheme.CurrentTheme = AppTheme.ThemeMode.Dark
        InitializeIconsAndMappings()
        LoadSettings()
        WasIUpdated()
        AppLogin()

        AddHandler AppRenewRetryTimer.Tick, AddressOf AppRenewRetryTimer_Tick

        ' Screen position of the client area's top-left corner, so both overlays line up with the
        ' form.
        Dim Location As Point = PointToScreen(New Point(0, 0))
        ClickGuard.Location = Location
        WaitingSpinner.Location = Location

        yesNoMaybe_old.ColorDepth = ColorDepth.Depth32Bit

        ' The designer sets this interval but never enables tmr_refresh, so Start is what makes it
        ' run.
        tmr_refresh.Interval = 5000
        tmr_refresh.Start()
    End Sub

    ''' <summary>
    ''' Compares the version stored under the current user's registry key with ApplicationVersion.
    ''' An update message appears when the key is missing or the stored version is older. An empty
    ''' value is filled in without a message.
    ''' </summary>
    Private Sub WasIUpdated()
        Try
            Const Pather As String = "Software\PelraFen\Nexus\Version"
            ' The key is opened writable because SetValue is called on it below.
            Dim VerKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Pather, True)
            If VerKey IsNot Nothing Then
                ' The "" default makes a missing value read as empty text rather than Nothing.
                Dim OldVersion As String = VerKey.GetValue("ApplicationVersion", "").ToString
                If OldVersion <> "" Then
                    ' A malformed stored string throws here; the catch shows a Registry Error and
                    ' leaves the stored value unchanged.
                    Dim StoredVersion As New Version(OldVersion)
                    ' The value is rewritten only when IsNewerThan reports true, so an equal or
                    ' older run leaves it as is.
                    If ApplicationVersion.IsNewerThan(StoredVersion) Then
                        MsgBox(String.Format("You've been updated to v{0}", ApplicationVersion), MsgBoxStyle.Information, "Update Notification")
                        VerKey.SetValue("ApplicationVersion", ApplicationVersion.ToString)
                    End If
                Else
                    ' An empty stored value is filled in silently, with no update message.
                    VerKey.SetValue("ApplicationVersion", ApplicationVersion.ToString)
                End If
                ' Only the opened key is closed here. A newly created key is closed in its own
                ' branch.
                VerKey.Close()
            Else
                ' No key at all counts as an update: the key is created and the message shown.
                Dim NewKey As RegistryKey = Registry.CurrentUser.CreateSubKey(Pather)
                NewKey.SetValue("ApplicationVersion", ApplicationVersion.ToString)
                NewKey.Close()
                MsgBox(String.Format("You've been updated to v{0}", ApplicationVersion), MsgBoxStyle.Information, "Update Notification")
            End If
        Catch ex As Exception
            ' Any failure, such as a malformed stored version or denied registry access, is
            ' reported here and not rethrown, so Form1_Load goes on to AppLogin.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Registry Error")
        End Try
    End Sub

End Class
End Namespace
