' Builds the Settings tab, checks password strength, builds the right-click menu for file list
' views, and shows audited transcripts. The Settings tab is found again by a TagData marker, so
' repeated calls reselect one page instead of adding another. Its input controls are handed to a
' SettingsScope object, whose handlers receive the save, font, folder and resize events. The
' list-view menu is rebuilt on every right-click from the user's role, the section's subclass and
' the current selection. Menu actions go to FileListScope and SelectedFileScope objects that hold
' the list view and the selected file for their handlers.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Web
Imports System.Windows.Forms.ListView
Imports Nexus.Common

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Shows the Settings tab, building it the first time. Each control is pre-filled from the
    ''' form's current settings. Clamping keeps stored values that fall outside a NumericUpDown
    ''' range from throwing when they are assigned.
    ''' </summary>
    Public Sub OpenSettingsMenu()

        ' Any tab whose Tag is not Nothing must carry a TagData, or this cast throws. A projectId
        ' of -42 marks the Settings page.
        For Each T As Nexus.ClosableTabPage In Tabs_Container.TabPages
            If Not IsNothing(T.Tag) Then
                If CType(T.Tag, Form1.TagData).projectId = -42 Then
                    Tabs_Container.SelectedTab = T
                    Exit Sub
                End If
            End If
        Next

        ' The new page gets the same -42 marker, so the loop above finds it on the next call.
        Dim tabTag As New Form1.TagData
        tabTag.projectId = -42

        Dim NewPage As New Nexus.ClosableTabPage With {.Dock = DockStyle.Fill, .Closable = True, .Text = "Settings   ", .Tag = tabTag}
        Dim newpanel As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.Silver}

        ' An empty panel docked at the top, used as a spacer above the group boxes.
        Dim tool_pnl As New Panel With {.Height = 20, .BackColor = Color.Silver, .Dock = DockStyle.Top}

        Dim button_pnl As New Panel With {.Height = 36, .BackColor = Color.Silver, .Dock = DockStyle.Bottom}

        Dim settings_grp As New GroupBox With {.Height = 260, .Text = "Application Settings", .Dock = DockStyle.Top, .BackColor = Color.Silver,
            .Padding = New Padding(8, 18, 8, 8), .Font = New System.Drawing.Font(Me.Font.FontFamily, 9, System.Drawing.FontStyle.Regular)}

        Dim admin_grp As New GroupBox With {.Height = 100, .Text = "Administrative Settings", .Dock = DockStyle.Top, .BackColor = Color.Silver,
            .Padding = New Padding(8, 18, 8, 8), .Font = New System.Drawing.Font(Me.Font.FontFamily, 9, System.Drawing.FontStyle.Regular)}

        Dim lbl_RefreshInterval As New Label With {.AutoSize = True, .Location = New Point(12, 24), .Name = "lbl_RefreshInterval", .Size = New Size(81, 14),
            .TabIndex = 0, .Text = "Refresh every "}

        Dim nud_RefreshInterval As New NumericUpDown With {.Location = New Point(95, 21), .Name = "nud_RefreshInterval", .Size = New Size(47, 22), .TabIndex = 1}
        nud_RefreshInterval.Minimum = 1
        nud_RefreshInterval.Maximum = 180

        ' RefreshInterval is divided by 60000 to get whole minutes, then clamped to 1–180. For
        ' example, 300000 gives 5, and 0 is raised to 1. CInt rounds halves to even, so 90000
        ' (1.5) gives 2.
        Dim refreshMinutes As Integer = CInt(Me.RefreshInterval / 60000)
        If refreshMinutes > nud_RefreshInterval.Maximum Then refreshMinutes = nud_RefreshInterval.Maximum
        If refreshMinutes < nud_RefreshInterval.Minimum Then refreshMinutes = nud_RefreshInterval.Minimum

        nud_RefreshInterval.Value = refreshMinutes

        Dim lbl_RefreshIntervalUnits As New Label With {.AutoSize = True, .Location = New Point(144, 24), .Name = "lbl_RefreshIntervalUnits", .Size = New Size(51, 14),
            .TabIndex = 2, .Text = "minutes"}

        Dim lbl_ServerTimeoutUnits As New Label With {.AutoSize = True, .Location = New Point(402, 24), .Name = "lbl_ServerTimeoutUnits", .Size = New Size(51, 14),
            .TabIndex = 5, .Text = "minutes"}

        Dim nud_ServerTimeout As New NumericUpDown With {.Location = New Point(353, 21), .Name = "nud_ServerTimeout", .Size = New Size(47, 22), .TabIndex = 4}
        nud_ServerTimeout.Minimum = 1
        nud_ServerTimeout.Maximum = 15

        ' ServerTimeout is divided by 60, so it is treated as seconds, then clamped to 1–15. For
        ' example, 1200 gives 20, which drops to 15.
        Dim timeoutMinutes As Integer = CInt(Me.ServerTimeout / 60)
        If timeoutMinutes > nud_ServerTimeout.Maximum Then timeoutMinutes = nud_ServerTimeout.Maximum
        If timeoutMinutes < nud_ServerTimeout.Minimum Then timeoutMinutes = nud_ServerTimeout.Minimum

        nud_ServerTimeout.Value = timeoutMinutes

        Dim lbl_ServerTimeout As New Label With {.AutoSize = True, .Location = New Point(259, 24), .Name = "lbl_ServerTimeout", .Size = New Size(91, 14),
            .TabIndex = 3, .Text = "Server Timeout:"}

        ' The button is drawn in the default list font and labelled with that font's name, so it
        ' works as a preview.
        Dim btn_DefaultFont As New Button With {.Anchor = AnchorStyles.Top Or AnchorStyles.Left, .Font = DefaultListViewFont, .Location = New Point(95, 53), .Name = "btn_DefaultFont",
            .Size = New Size(250, 36), .TabIndex = 6, .Text = String.Format("{0}", DefaultListViewFont.Name), .UseVisualStyleBackColor = True}

        Dim lbl_DefaultFont As New Label With {.AutoSize = True, .Location = New Point(12, 64), .Name = "lbl_DefaultFont", .Size = New Size(77, 14),
            .TabIndex = 7, .Text = "Default Font:"}

        Dim lbl_DefaultSaveLocation As New Label With {.AutoSize = True, .Location = New Point(12, 106), .Name = "lbl_DefaultSaveLocation", .Size = New Size(128, 14),
            .TabIndex = 9, .Text = "Default Save Location:"}

        Dim btn_DefaultSaveLocation As New Button With {.Anchor = AnchorStyles.Top Or AnchorStyles.Left, .Location = New Point(340, 103), .Name = "btn_DefaultSaveLocation",
            .Size = New Size(92, 23), .TabIndex = 11, .Text = "Select Folder", .UseVisualStyleBackColor = True}

        ' The box is read-only, so the folder can only change through the Select Folder button
        ' handled by the scope.
        Dim txt_DefaultSaveLocation As New TextBox With {.Anchor = AnchorStyles.Top Or AnchorStyles.Left, .Location = New Point(144, 103), .Name = "txt_DefaultSaveLocation",
            .ReadOnly = True, .Size = New Size(180, 23), .TabIndex = 10, .Text = DefaultSaveLocation}

        Dim btn_SaveSettings As New Button With {.Anchor = AnchorStyles.None, .Location = New Point(86, 6), .Name = "btn_SaveSettings", .Size = New Size(121, 23), .TabIndex = 9, .Text = "Save Settings",
            .UseVisualStyleBackColor = True}

        Dim chk_UseSubfolders As New CheckBox With {.AutoSize = True, .Location = New Point(144, 129), .Name = "chk_UseSubfolders", .Size = New Size(285, 18), .TabIndex = 14,
            .Text = "Automatically create subfolders for each project", .UseVisualStyleBackColor = True, .Checked = UseProjectSubfolders}

        Dim lbl_DoubleClickAction As New Label With {.AutoSize = True, .Location = New Point(12, 160), .Name = "lbl_DoubleClickAction", .Size = New Size(113, 14),
            .TabIndex = 12, .Text = "Double-click Action:"}

        Dim cmb_DoubleClickAction As New ComboBox With {.Anchor = AnchorStyles.Top Or AnchorStyles.Left, .DropDownStyle = ComboBoxStyle.DropDownList, .FormattingEnabled = True, .Location = New Point(144, 155),
            .Name = "cmb_DoubleClickAction", .Size = New Size(308, 22), .TabIndex = 13}
        ' The order of these items must match the indexes used in the Select Case below and
        ' whatever the save handler maps back.
        cmb_DoubleClickAction.Items.AddRange(New Object() {"Open without saving", "Save and Open", "Save", "Save as..."})

        ' The stored action string selects an index. An unrecognised or empty value falls back to
        ' index 0, "Open without saving".
        Select Case DoubleClickAction
            Case "Open"
                cmb_DoubleClickAction.SelectedIndex = 0
            Case "SaveAndOpen"
                cmb_DoubleClickAction.SelectedIndex = 1
            Case "Save"
                cmb_DoubleClickAction.SelectedIndex = 2
            Case "SaveAs"
                cmb_DoubleClickAction.SelectedIndex = 3
            Case Else
                cmb_DoubleClickAction.SelectedIndex = 0
        End Select

        Dim lbl_DateFormat As New Label With {.AutoSize = True, .Location = New Point(12, 190), .Name = "lbl_DateFormat", .Size = New Size(113, 14),
            .TabIndex = 14, .Text = "Job List Date Format:"}

        Dim cmb_DateFormat As New ComboBox With {.Anchor = AnchorStyles.Top Or AnchorStyles.Left, .DropDownStyle = ComboBoxStyle.DropDownList, .FormattingEnabled = True, .Location = New Point(144, 185),
            .Name = "cmb_DateFormat", .Size = New Size(308, 22), .TabIndex = 15}

        cmb_DateFormat.Items.AddRange(New Object() {"Short (‘‘March 10’’)", "Standard (‘‘February 8, 2024’’)", "Long (‘‘Thursday, May 2, 2024’’)", "Friendly (‘‘Next Tuesday’’)"})

        ' Any value other than the four listed formats shows as Short (index 0).
        Select Case JobListDateFormat
            Case Form1.DateDisplayFormats.Short
                cmb_DateFormat.SelectedIndex = 0
            Case Form1.DateDisplayFormats.Standard
                cmb_DateFormat.SelectedIndex = 1
            Case Form1.DateDisplayFormats.Long
                cmb_DateFormat.SelectedIndex = 2
            Case Form1.DateDisplayFormats.Friendly
                cmb_DateFormat.SelectedIndex = 3
            Case Else
                cmb_DateFormat.SelectedIndex = 0
        End Select

        Dim lbl_JobListStyle As New Label With {.AutoSize = True, .Location = New Point(12, 220), .Name = "lbl_JobListStyle", .Size = New Size(113, 14),
            .TabIndex = 14, .Text = "Job List Style:"}

        Dim cmb_JobListStyle As New ComboBox With {.Anchor = AnchorStyles.Top Or AnchorStyles.Left, .DropDownStyle = ComboBoxStyle.DropDownList, .FormattingEnabled = True, .Location = New Point(144, 215),
            .Name = "cmb_JobListStyle", .Size = New Size(308, 22), .TabIndex = 15}
        cmb_JobListStyle.Items.AddRange(New Object() {"Classic", "Compact (sort by Client)", "Compact (sort by Due Date)"})

        ' One combo box encodes two settings. Classic ignores the sort. Compact with DueDate shows
        ' index 2, and Compact with any other sort shows index 1.
        Select Case JobListStyle
            Case JobListStyles.Classic
                cmb_JobListStyle.SelectedIndex = 0
            Case JobListStyles.Compact
                Select Case JobListSortBy
                    Case CompactView.GroupByCriteria.Client
                        cmb_JobListStyle.SelectedIndex = 1
                    Case CompactView.GroupByCriteria.DueDate
                        cmb_JobListStyle.SelectedIndex = 2
                    Case Else
                        cmb_JobListStyle.SelectedIndex = 1
                End Select
            Case Else
                cmb_JobListStyle.SelectedIndex = 0
        End Select

        ' This button goes into the administrative group, which is added to the page only for the
        ' Admin role.
        Dim btn_SystemPrompts As New Button With {.Anchor = AnchorStyles.Top Or AnchorStyles.Left, .Location = New Point(24, 24), .Name = "btn_SystemPrompts",
            .Size = New Size(240, 23), .TabIndex = 8, .Text = "Configure QUARANO System Prompts…", .UseVisualStyleBackColor = True}

        settings_grp.Controls.Add(btn_DefaultSaveLocation)
        settings_grp.Controls.Add(txt_DefaultSaveLocation)
        settings_grp.Controls.Add(lbl_DefaultSaveLocation)
        settings_grp.Controls.Add(lbl_DefaultFont)
        settings_grp.Controls.Add(btn_DefaultFont)
        settings_grp.Controls.Add(lbl_ServerTimeoutUnits)
        settings_grp.Controls.Add(nud_ServerTimeout)
        settings_grp.Controls.Add(lbl_ServerTimeout)
        settings_grp.Controls.Add(lbl_RefreshIntervalUnits)
        settings_grp.Controls.Add(nud_RefreshInterval)
        settings_grp.Controls.Add(lbl_RefreshInterval)
        settings_grp.Controls.Add(chk_UseSubfolders)
        settings_grp.Controls.Add(lbl_DoubleClickAction)
        settings_grp.Controls.Add(cmb_DoubleClickAction)
        settings_grp.Controls.Add(lbl_DateFormat)
        settings_grp.Controls.Add(cmb_DateFormat)
        settings_grp.Controls.Add(lbl_JobListStyle)
        settings_grp.Controls.Add(cmb_JobListStyle)

        button_pnl.Controls.Add(btn_SaveSettings)

        admin_grp.Controls.Add(btn_SystemPrompts)

        ' Each combo box width is set from the group box's current width, minus its left edge,
        ' minus a 16-pixel margin. It is then anchored right, so it keeps that margin when the
        ' group box resizes.
        btn_SaveSettings.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmb_DoubleClickAction.Width = settings_grp.Width - cmb_DoubleClickAction.Left - 16
        cmb_DoubleClickAction.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        cmb_DateFormat.Width = settings_grp.Width - cmb_DateFormat.Left - 16
        cmb_DateFormat.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        ' The scope keeps a reference to every input control. Its handlers can then read the
        ' edited values and the current settings without searching the control tree.
        Dim settings As New SettingsScope(Nothing) With {.MainForm = Me, .ReopenPanel = button_pnl, .ReopenCloseButton = btn_SaveSettings, .NewProjectGroupBox = settings_grp, .NewProjectCloseButton = btn_DefaultSaveLocation, .SettingsFolderTextBox = txt_DefaultSaveLocation, .SettingsSelectFontButton = btn_DefaultFont, .SettingsRefreshCycleNumeric = nud_RefreshInterval, .SettingsServerTimeoutNumeric = nud_ServerTimeout, .SettingsDoubleClickActionCombobox = cmb_DoubleClickAction, .SettingsJobListDateStyle = cmb_DateFormat, .SettingsJobListStyle = cmb_JobListStyle, .SettingsUseProjectSubfolderCheckbox = chk_UseSubfolders}
        ' Resizes of the button panel and the settings group are routed to the scope's handlers.
        AddHandler button_pnl.Resize, AddressOf settings.ReopenCloseButton_Click
        AddHandler settings_grp.Resize, AddressOf settings.CreateGroupBox_SizeChanged

        AddHandler btn_SaveSettings.Click, AddressOf settings.SettingsOkayButton_Click
        AddHandler btn_DefaultFont.Click, AddressOf settings.SettingsSelectFontButton_Click
        AddHandler btn_DefaultSaveLocation.Click, AddressOf settings.SettingsBrowseFolderButton_Click
        ' The prompt editor opens modally with the saved token. Using disposes it once the dialog
        ' closes.
        AddHandler btn_SystemPrompts.Click,
            Sub(s As Object, e As EventArgs)
                Using pe As New PromptEditor(Me.SavedToken)
                    pe.ShowDialog(Me)
                End Using
            End Sub

        ' Docked controls are laid out starting from the last one added. The result is the spacer
        ' at the top, then settings, then admin if present, with the button panel at the bottom.
        ' Changing the order of these Adds changes that stacking.
        newpanel.Controls.Add(button_pnl)
        ' The administrative group is added only for the Admin role.
        If Me.MyRole = Form1.Roles.Admin Then newpanel.Controls.Add(admin_grp)
        newpanel.Controls.Add(settings_grp)
        newpanel.Controls.Add(tool_pnl)
        NewPage.Controls.Add(newpanel)
        Tabs_Container.TabPages.Add(NewPage)
        Tabs_Container.SelectedTab = NewPage
    End Sub

    ''' <summary>
    ''' Requires at least 8 characters and at least 3 of the 4 character classes. For example,
    ''' "abcdefg1" has lowercase and a digit, counts 2, and fails. "Abcdefg1" counts 3 and passes.
    ''' password must not be Nothing, because .Length is read first.
    ''' </summary>
    Private Function IsValidPassword(password As String) As Boolean
        Dim minLength As Integer = 8
        Dim specialChars As String = "^$*.[]{}()?-" & """" & "!@#%&/,><':;|_~`"

        ' At least 3 of the 4 character rules
        If password.Length < minLength Then Return False
        ' Only the characters listed in specialChars count as special. Space, '+', '=' and '\' add
        ' nothing.
        Dim count As Integer = 0

        ' Has lowercase characters
        If password.Any(AddressOf Char.IsLower) Then count += 1

        ' Has uppercase characters
        If password.Any(AddressOf Char.IsUpper) Then count += 1

        ' Contains digits
        If password.Any(AddressOf Char.IsDigit) Then count += 1

        ' Contains special characters
        If password.IndexOfAny(specialChars.ToCharArray) >= 0 Then count += 1

        If count < 3 Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Handles right-clicks only. It builds a new ContextMenuStrip each time, with items chosen by
    ''' role, section subclass and selection.
    ''' </summary>
    Private Sub listView_MouseClick(sender As Object, e As MouseEventArgs)

        Dim lv As ListView = CType(sender, ListView)
        ' submitted decides whether Upload is offered.
        Dim submitted As Boolean = False

        If e.Button = Windows.Forms.MouseButtons.Right Then

            ' Determine whether to give user uploading rights.
            If MyRole = Roles.User Then

                ' lv.Tag must not be Nothing, or GetType throws. A User may upload only in
                ' Document or Generic sections.
                If lv.Tag.GetType Is GetType(TagData) Then
                    Dim sectionTag As TagData = CType(lv.Tag, TagData)
                    ' Check for user permissions
                    If sectionTag.SectionSubClass = "Document" Or sectionTag.SectionSubClass = "Generic" Then
                        ' For Generic and Document sections, users can upload and view only
                        submitted = True
                    End If
                End If

            ElseIf MyRole = Roles.Admin Or MyRole = Roles.Manager Then

                ' Admin and Manager may upload in every section.
                submitted = True

            End If

            Dim lvContext As New ContextMenuStrip

            ' The menu's Tag copies the source list view, project, section and users, so item
            ' handlers can work out where the click came from. This cast runs whatever the role,
            ' so lv.Tag must be a TagData here.
            lvContext.Tag = New TagData With {.ListView = lv, .projectId = CType(lv.Tag, TagData).projectId, .SectionName = CType(lv.Tag, TagData).SectionName, .users = CType(lv.Tag, TagData).users}

            If submitted Then
                Dim lvUploadItem As New ToolStripMenuItem("Upload")
                AddHandler lvUploadItem.Click, AddressOf lv_UploadItem_Click
                lvContext.Items.Add(lvUploadItem)
            End If

            ' Delete, Save, Save As and Properties appear only when at least one item is selected.
            If lv.SelectedItems.Count > 0 Then

                If lv.Tag.GetType Is GetType(TagData) Then
                    If CType(lv.Tag, TagData).SectionSubClass = "AudioVideo" Then

                        If MyRole = Roles.Admin OrElse MyRole = Roles.Manager Then

                            ' Sending to QUARANO is offered only for a single selected item in an
                            ' AudioVideo section, and only to Admin or Manager.
                            If lv.SelectedItems.Count = 1 Then
                                Dim lvQuaraNoItem As New ToolStripMenuItem("Send to QUARANO (Rough Draft)")
                                Dim quaraNoScope As New FileListScope With {.FileListView = lv, .MainForm = Me}
                                AddHandler lvQuaraNoItem.Click, AddressOf quaraNoScope.SendToQuaraNo_Click
                                lvContext.Items.Add(lvQuaraNoItem)
                            End If

                        End If
                    End If
                End If

                ' Admin and Manager may always delete. For a User, ownership is tested against the
                ' first selected item only.
                If MyRole = Roles.Admin OrElse MyRole = Roles.Manager OrElse (MyRole = Roles.User AndAlso isFileOwner(lv.SelectedItems(0), Me.MyUserID)) Then
                    Dim lvDeleteItem As New ToolStripMenuItem("Delete")
                    AddHandler lvDeleteItem.Click, AddressOf lv_DeleteItem_Click
                    lvContext.Items.Add(lvDeleteItem)
                End If


                ' Save and Save As are offered to every role whenever something is selected.
                Dim lvSaveItem As New ToolStripMenuItem("Save")
                AddHandler lvSaveItem.Click, AddressOf SaveItem_Click
                lvContext.Items.Add(lvSaveItem)

                Dim lvSaveAsItem As New ToolStripMenuItem("Save As...")
                AddHandler lvSaveAsItem.Click, AddressOf SaveAsItem_Click
                lvContext.Items.Add(lvSaveAsItem)

                ' The list view is read back from the menu's Tag, which is typed as Object, so
                ' this member access is late-bound. Properties is offered only for a single
                ' selection.
                If CType(lvContext.Tag.listview, ListView).SelectedItems.Count = 1 Then
                    lvContext.Items.Add(New ToolStripSeparator)
                    Dim lvPropertiesItem As New ToolStripMenuItem("Properties")
                    AddHandler lvPropertiesItem.Click, AddressOf PropertiesItem_Click
                    lvContext.Items.Add(lvPropertiesItem)
                End If
            End If

            ' These options need exactly one selection, because they act on that item's NFile,
            ' taken from its TagData.
            If lv.SelectedItems.Count = 1 Then

                Dim lvItem = lv.SelectedItems(0)
                Dim selectedFile As NFile = CType(lvItem.Tag, Form1.TagData).file
                ' One fileScope is shared by the notes and transcript handlers, so they all act on
                ' the same selected file.
                Dim fileScope As New SelectedFileScope With {.SelectedFile = selectedFile, .ListScope = New FileListScope With {.FileListView = lv, .MainForm = Me}}

                ' The copy-notes options appear only when the metadata has a "Notes" key.
                If selectedFile.MetadataDictionary.ContainsKey("Notes") Then

                    lvContext.Items.Add(New ToolStripSeparator)

                    Dim lvCopyNotesItem As New ToolStripMenuItem("Copy Notes to Clipboard")
                    AddHandler lvCopyNotesItem.Click, AddressOf fileScope.CopyNotes_Click
                    lvContext.Items.Add(lvCopyNotesItem)

                    Dim lvCopyNotesWTimecodesItem As New ToolStripMenuItem("Copy Notes w/Timecodes")
                    AddHandler lvCopyNotesWTimecodesItem.Click, AddressOf fileScope.CopyNotesWithTimecodes_Click
                    lvContext.Items.Add(lvCopyNotesWTimecodesItem)

                End If

                ' VIEW TRANSCRIPT (if it exists)

                If selectedFile.MetadataDictionary.ContainsKey("BeautifiedRTF") AndAlso selectedFile.MetadataDictionary("BeautifiedRTF") IsNot Nothing Then
                    Dim lvReadTranscriptItem As New ToolStripMenuItem("View Transcript")
                    AddHandler lvReadTranscriptItem.Click, AddressOf fileScope.ViewTranscript_Click
                    lvContext.Items.Add(lvReadTranscriptItem)


                End If

            End If

            ' The menu opens at the cursor's screen position rather than relative to the list
            ' view.
            lvContext.Show(Cursor.Position)

        End If

    End Sub

    ''' <summary>
    ''' Shows an audited transcript in a modeless viewer. Audit notes are set before either load
    ''' path runs. If the RTF fails to load, the viewer is cleared and retitled, then shows the
    ''' audited plain text instead.
    ''' </summary>
    Private Sub ShowQuaraNoTranscriptResult(nf As NFile, beautifiedRTF As String, auditedText As String, auditNotes As List(Of AuditEntry))

        Dim transcriptViewer As New QuaraNoTranscriptViewer(nf)
        transcriptViewer.Text = "RichText View (Audited)"
        transcriptViewer.SetAuditNotes(auditNotes)

        Try
            ' Any exception from LoadRTF, such as malformed RTF, sends control to the plain-text
            ' fallback.
            transcriptViewer.LoadRTF(beautifiedRTF)
        Catch ex As Exception

            transcriptViewer.Text = "RichText View (Plaintext - Audited)"
            ' Clear removes anything the failed RTF load left behind before the plain text goes
            ' in.
            transcriptViewer.Clear()
            transcriptViewer.LoadTxt(auditedText)

        End Try

        ' Show is modeless, so control returns at once while the viewer stays open.
        transcriptViewer.Show()

    End Sub

End Class
End Namespace
