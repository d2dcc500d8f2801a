' Backs the recycle bin and settings panels of the main form with two scope classes that hold
' references to the controls they drive plus a MainForm back-reference. The recycle bin handlers
' resolve selected rows to entries through a file id stored in each row's Tag. They then call
' MainForm one file at a time and rebuild the list from a fresh fetch. The settings handlers keep
' the layout in step with panel sizes, gather values through dialogs, and on Okay write them both
' to the current user's registry and to My.Settings before asking MainForm to apply them.
Imports Microsoft.Win32

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    Partial Friend NotInheritable Class RecycleBinScope
        ''' <summary>
        ''' Restores the selected entries one after another, counts the restores that report
        ''' success, posts one summary notification, then reloads the whole list from MainForm so
        ''' restored files disappear.
        ''' </summary>
        Friend Async Sub RestoreSelectedFilesButton_Click(sender As Object, e As EventArgs)
            Dim restoredFiles As New List(Of RecycleBinContent)
            ' Lookups search RecycleBinContents, the list stored at the last refresh, so a
            ' selected row whose id is no longer in it is silently skipped.
            For Each selectedItem As Object In RecycleBinItemsListview.SelectedItems
                'Retrieve ID from selected ListViewItem Tag property
                Dim fileToRestore = RecycleBinContents.Find(Function(c) c.fileId = CType(selectedItem.tag, RecycleBinTagdata).FileId)
                If fileToRestore IsNot Nothing Then
                    restoredFiles.Add(fileToRestore)
                End If
            Next
            ' totalFiles counts only the entries that were found, so with nothing selected it is 0
            ' and the plural message reads "Restored 0 of 0 file(s)".
            Dim totalFiles As Integer = restoredFiles.Count
            Dim restoredFilesCount As Integer = 0
            For Each file In restoredFiles
                ' Each restore is awaited before the next starts, so requests never overlap and
                ' the count is exact when the loop ends.
                Dim successful As Boolean = Await MainForm.RestoreFile(file.fileId)
                If successful Then
                    restoredFilesCount += 1
                End If
            Next
            'Add notification
            If totalFiles <> 1 Then
                MainForm.AddNotification(New QNote(ToolTipIcon.Info, "File Resoration", $"Restored {restoredFilesCount} of {totalFiles} file(s)", 5000, False))
            Else
                MainForm.AddNotification(New QNote(ToolTipIcon.Info, "File Resoration", $"{restoredFiles(0).physical_file_name} was restored.", 5000, False))
            End If
            'Refresh recycle bin contents listview items
            Dim currentCursor As Cursor = MainForm.Cursor
            MainForm.Cursor = Cursors.WaitCursor
            Dim refreshedContents = Await MainForm.FetchRecycleBinContents()
            Dim listViewItems As New List(Of ListViewItem)
            For Each file In refreshedContents
                ' Row layout is file name, then project, deleted-by user and deletion time as
                ' subitems. The Tag carries only the id, which the click handlers use to find the
                ' entry again.
                Dim listItem As New ListViewItem(file.physical_file_name)
                Dim tagData = New RecycleBinTagdata With {
                    .FileId = file.fileId
                }
                listItem.Tag = tagData
                listItem.SubItems.Add(file.projectName)
                listItem.SubItems.Add(file.deletedByUsername)
                ' deleted_at is converted to local time and formatted with "g", the culture's
                ' short date plus short time.
                listItem.SubItems.Add(file.deleted_at.ToLocalTime.ToString("g"))
                listViewItems.Add(listItem)
            Next
            ' BeginUpdate/EndUpdate hold off repainting while the rows are swapped, so the list
            ' redraws once instead of per item.
            RecycleBinItemsListview.BeginUpdate()
            RecycleBinItemsListview.Items.Clear()
            RecycleBinItemsListview.Items.AddRange(listViewItems.ToArray)
            RecycleBinItemsListview.EndUpdate()
            ' The stored contents are replaced after the rows are rebuilt, so every row's id can
            ' be found in RecycleBinContents on the next restore or delete.
            RecycleBinContents = refreshedContents
            MainForm.Cursor = currentCursor
        End Sub

        ''' <summary>
        ''' Asks for confirmation first. Answering No leaves the list, the contents and the cursor
        ''' untouched. Otherwise it follows the same collect, process one by one, notify and refresh
        ''' sequence as the restore handler.
        ''' </summary>
        Friend Async Sub DeleteSelectedRecycleBinFilesButton_Click(sender As Object, e As EventArgs)
            If MessageBox.Show("Are you sure you want to permanently delete the selected file(s)?", "Confirm Deletion", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                Dim deletedFiles As New List(Of RecycleBinContent)
                For Each selectedItem As Object In RecycleBinItemsListview.SelectedItems
                    'Retrieve ID from selected ListViewItem Tag property
                    Dim fileToDelete = RecycleBinContents.Find(Function(c) c.fileId = CType(selectedItem.Tag, RecycleBinTagdata).FileId)
                    If fileToDelete IsNot Nothing Then
                        deletedFiles.Add(fileToDelete)
                    End If
                Next
                Dim totalFiles As Integer = deletedFiles.Count
                Dim deletedFilesCount As Integer = 0
                For Each file In deletedFiles
                    ' Deletions are awaited one at a time, and a False result only lowers the
                    ' success count. The loop carries on with the remaining files.
                    Dim successful As Boolean = Await MainForm.PermanentlyDeleteFile(file.fileId)
                    If successful Then
                        deletedFilesCount += 1
                    End If
                Next
                'Add notification
                If totalFiles <> 1 Then
                    MainForm.AddNotification(New QNote(ToolTipIcon.Info, "Permanent Deletion", $"Permanently deleted {deletedFilesCount} of {totalFiles} file(s)", 5000, False))
                Else
                    MainForm.AddNotification(New QNote(ToolTipIcon.Info, "Permanent Deletion", $"{deletedFiles(0).physical_file_name} was permanently deleted.", 5000, False))
                End If
                'Refresh recycle bin contents listview items
                Dim currentCursor As Cursor = MainForm.Cursor
                MainForm.Cursor = Cursors.WaitCursor
                Dim refreshedContents = Await MainForm.FetchRecycleBinContents()
                Dim listViewItems As New List(Of ListViewItem)
                For Each file In refreshedContents
                    Dim listItem As New ListViewItem(file.physical_file_name)
                    Dim tagData = New RecycleBinTagdata With {
                        .FileId = file.fileId
                    }
                    listItem.Tag = tagData
                    listItem.SubItems.Add(file.projectName)
                    listItem.SubItems.Add(file.deletedByUsername)
                    listItem.SubItems.Add(file.deleted_at.ToLocalTime.ToString("g"))
                    listViewItems.Add(listItem)
                Next
                RecycleBinItemsListview.BeginUpdate()
                RecycleBinItemsListview.Items.Clear()
                RecycleBinItemsListview.Items.AddRange(listViewItems.ToArray)
                RecycleBinItemsListview.EndUpdate()
                RecycleBinContents = refreshedContents
                MainForm.Cursor = currentCursor
            End If
        End Sub

        ''' <summary>
        ''' Reloads the list without changing anything on the server, using the same row layout and
        ''' Tag data as the restore and delete handlers.
        ''' </summary>
        Friend Async Sub RecpcleBinRefreshButton_Click(sender As Object, e As EventArgs)
            Dim currentCursor As Cursor = MainForm.Cursor
            MainForm.Cursor = Cursors.WaitCursor
            Dim refreshedContents = Await MainForm.FetchRecycleBinContents()
            Dim listViewItems As New List(Of ListViewItem)
            For Each file In refreshedContents
                Dim listItem As New ListViewItem(file.physical_file_name)
                Dim tagData = New RecycleBinTagdata With {
                    .FileId = file.fileId
                }
                listItem.Tag = tagData
                listItem.SubItems.Add(file.projectName)
                listItem.SubItems.Add(file.deletedByUsername)
                listItem.SubItems.Add(file.deleted_at.ToLocalTime.ToString("g"))
                listViewItems.Add(listItem)
            Next
            RecycleBinItemsListview.BeginUpdate()
            RecycleBinItemsListview.Items.Clear()
            RecycleBinItemsListview.Items.AddRange(listViewItems.ToArray)
            RecycleBinItemsListview.EndUpdate()
            RecycleBinContents = refreshedContents
            MainForm.Cursor = currentCursor
        End Sub

    End Class

    ''' <summary>
    ''' Holds the settings, reopen and new project controls that these handlers read and lay out,
    ''' plus the form whose settings are applied.
    ''' </summary>
    Friend NotInheritable Class SettingsScope
        Public ReopenCloseButton As Button
        Public ReopenPanel As Panel
        Public NewProjectCloseButton As Button
        Public NewProjectGroupBox As GroupBox
        Public SettingsFolderTextBox As TextBox
        Public SettingsSelectFontButton As Button
        Public SettingsRefreshCycleNumeric As NumericUpDown
        Public SettingsServerTimeoutNumeric As NumericUpDown
        Public SettingsDoubleClickActionCombobox As ComboBox
        Public SettingsJobListDateStyle As ComboBox
        Public SettingsJobListStyle As ComboBox
        Public SettingsUseProjectSubfolderCheckbox As CheckBox
        Public MainForm As Form1

        ''' <summary>
        ''' Copies every control reference from source. MainForm is not copied, so it has to be
        ''' assigned on the new instance before the Okay or Browse handlers run. A Nothing source
        ''' leaves all fields Nothing.
        ''' </summary>
        Public Sub New(source As SettingsScope)
            If source IsNot Nothing Then
                ReopenCloseButton = source.ReopenCloseButton
                ReopenPanel = source.ReopenPanel
                NewProjectCloseButton = source.NewProjectCloseButton
                NewProjectGroupBox = source.NewProjectGroupBox
                SettingsFolderTextBox = source.SettingsFolderTextBox
                SettingsSelectFontButton = source.SettingsSelectFontButton
                SettingsRefreshCycleNumeric = source.SettingsRefreshCycleNumeric
                SettingsServerTimeoutNumeric = source.SettingsServerTimeoutNumeric
                SettingsDoubleClickActionCombobox = source.SettingsDoubleClickActionCombobox
                SettingsJobListDateStyle = source.SettingsJobListDateStyle
                SettingsJobListStyle = source.SettingsJobListStyle
                SettingsUseProjectSubfolderCheckbox = source.SettingsUseProjectSubfolderCheckbox
            End If
        End Sub

        Friend Sub ReopenCloseButton_Click(sender As Object, e As EventArgs)
            ' Keeps the close button 16 pixels in from the panel's right edge. For example, a
            ' 400-wide panel and a 24-wide button give Left = 360.
            ReopenCloseButton.Left = ReopenPanel.Width - ReopenCloseButton.Width - 16
        End Sub

        ''' <summary>
        ''' Re-anchors controls to the group box width on resize. The close button keeps a 16-pixel
        ''' right margin, the folder text box leaves 110 pixels to its right, and the font button
        ''' stretches to a 16-pixel margin.
        ''' </summary>
        Friend Sub CreateGroupBox_SizeChanged(sender As Object, e As EventArgs)
            NewProjectCloseButton.Left = NewProjectGroupBox.Width - NewProjectCloseButton.Width - 16
            ' With a 500-wide group box and the text box at Left 120, the width becomes 500 - 120
            ' - 110 = 270.
            SettingsFolderTextBox.Width = NewProjectGroupBox.Width - SettingsFolderTextBox.Left - 110
            SettingsSelectFontButton.Width = NewProjectGroupBox.Width - SettingsSelectFontButton.Left - 16
        End Sub

        ''' <summary>
        ''' Persists the dialog values to HKCU and to My.Settings, then calls
        ''' MainForm.ApplyMySettings so the form picks them up.
        ''' </summary>
        Friend Sub SettingsOkayButton_Click(sender As Object, e As EventArgs)
            ' Store some values to the registry
            Try
                Dim regkey As RegistryKey
                ' CreateSubKey opens the key, or creates it if missing, with write access, which
                ' the SetValue calls below require.
                regkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\PelraFen\Nexus\Settings")
                If regkey IsNot Nothing Then
                    ' The spinner value is multiplied by 60000 before storing. For example, 5
                    ' becomes 300000, stored as a DWORD.
                    regkey.SetValue("RefreshInterval", SettingsRefreshCycleNumeric.Value * 60000, RegistryValueKind.DWord)
                    ' The timeout spinner is multiplied by 60. For example, 2 is stored as 120.
                    regkey.SetValue("ServerTimeout", SettingsServerTimeoutNumeric.Value * 60, RegistryValueKind.DWord)
                    regkey.SetValue("DefaultFont", SettingsSelectFontButton.Text)
                    regkey.SetValue("DefaultSaveLocation", SettingsFolderTextBox.Text)
                    ' Matching is on the combo's visible text, so text that matches none of the
                    ' four cases writes no DoubleClickAction value and leaves the stored one as it
                    ' was.
                    Select Case SettingsDoubleClickActionCombobox.Text
                        Case "Open without saving"
                            regkey.SetValue("DoubleClickAction", "Open")
                        Case "Save and Open"
                            regkey.SetValue("DoubleClickAction", "SaveAndOpen")
                        Case "Save"
                            regkey.SetValue("DoubleClickAction", "Save")
                        Case "Save as..."
                            regkey.SetValue("DoubleClickAction", "SaveAs")
                    End Select
                    ' Index 0 to 2 map to Short, Standard and Long. Any other index, including -1
                    ' for no selection, stores Friendly.
                    Select Case SettingsJobListDateStyle.SelectedIndex
                        Case 0
                            regkey.SetValue("JobListDateFormat", "Short")
                        Case 1
                            regkey.SetValue("JobListDateFormat", "Standard")
                        Case 2
                            regkey.SetValue("JobListDateFormat", "Long")
                        Case Else
                            regkey.SetValue("JobListDateFormat", "Friendly")
                    End Select
                    ' Each list style index also fixes the sort order. Only index 2 sorts by due
                    ' date, and index 0 and any unmatched index both store Classic sorted by
                    ' client.
                    Select Case SettingsJobListStyle.SelectedIndex
                        Case 0
                            regkey.SetValue("JobListStyle", "Classic")
                            regkey.SetValue("JobListSortBy", "Client")
                        Case 1
                            regkey.SetValue("JobListStyle", "Compact")
                            regkey.SetValue("JobListSortBy", "Client")
                        Case 2
                            regkey.SetValue("JobListStyle", "Compact")
                            regkey.SetValue("JobListSortBy", "DueDate")
                        Case Else
                            regkey.SetValue("JobListStyle", "Classic")
                            regkey.SetValue("JobListSortBy", "Client")
                    End Select
                    ' The checkbox is stored as a 1 or 0 DWORD rather than a Boolean.
                    regkey.SetValue("UseProjectSubfolders", If(SettingsUseProjectSubfolderCheckbox.Checked, 1, 0), RegistryValueKind.DWord)
                    regkey.Close()
                End If
            Catch ex As Exception
            End Try
            ' Apply settings
            My.Settings.RefreshInterval = SettingsRefreshCycleNumeric.Value * 60000
            ' These assignments repeat the registry mapping with numeric and enum values, so the
            ' two stores stay in agreement when changing either mapping.
            My.Settings.ServerTimeout = SettingsServerTimeoutNumeric.Value * 60
            My.Settings.DefaultListViewFont = SettingsSelectFontButton.Text
            My.Settings.DefaultSaveLocation = SettingsFolderTextBox.Text
            ' Unmatched combo text leaves DoubleClickAction at its previous value, matching the
            ' registry branch above.
            Select Case SettingsDoubleClickActionCombobox.Text
                Case "Open without saving"
                    My.Settings.DoubleClickAction = 0
                Case "Save and Open"
                    My.Settings.DoubleClickAction = 1
                Case "Save"
                    My.Settings.DoubleClickAction = 2
                Case "Save as..."
                    My.Settings.DoubleClickAction = 3
            End Select
            Select Case SettingsJobListDateStyle.SelectedIndex
                Case 0
                    My.Settings.JobListDateFormat = DateDisplayFormats.Short
                Case 1
                    My.Settings.JobListDateFormat = DateDisplayFormats.Standard
                Case 2
                    My.Settings.JobListDateFormat = DateDisplayFormats.Long
                Case Else
                    My.Settings.JobListDateFormat = DateDisplayFormats.Friendly
            End Select
            Select Case SettingsJobListStyle.SelectedIndex
                Case 0 'Classic
                    My.Settings.JobListStyle = JobListStyles.Classic
                    My.Settings.JobListSortBy = 0
                Case 1 'Compact by client
                    My.Settings.JobListStyle = JobListStyles.Compact
                    My.Settings.JobListSortBy = 0
                Case 2 'Compact by due date
                    My.Settings.JobListStyle = JobListStyles.Compact
                    My.Settings.JobListSortBy = 1
                Case Else 'Classic
                    My.Settings.JobListStyle = JobListStyles.Classic
                    My.Settings.JobListSortBy = 0
            End Select
            ' Runs last so the form applies the values just assigned rather than the previous
            ' ones.
            MainForm.ApplyMySettings()
        End Sub

        Friend Sub SettingsSelectFontButton_Click(sender As Object, e As EventArgs)
            ' Setting MinSize and MaxSize both to 12 limits the choice of size to 12. Only the
            ' face name is kept afterwards.
            Dim fontSelector As New FontDialog With {.MinSize = 12,
                                                     .MaxSize = 12}
            ' Seeding the dialog with the button's font makes it open on the current choice.
            fontSelector.Font = SettingsSelectFontButton.Font
            If fontSelector.ShowDialog = DialogResult.OK Then
                SettingsSelectFontButton.Font = fontSelector.Font
                ' The button's text holds the chosen font name, which the Okay handler saves as
                ' the default list view font.
                SettingsSelectFontButton.Text = $"{fontSelector.Font.Name}"
            End If
        End Sub

        Friend Sub SettingsBrowseFolderButton_Click(sender As Object, e As EventArgs)
            ' The dialog opens at the folder currently in the text box.
            Dim folderBrowserDialog As New FolderBrowserDialog With {.SelectedPath = SettingsFolderTextBox.Text}
            If folderBrowserDialog.ShowDialog = DialogResult.OK Then
                ' MainForm's DefaultSaveLocation changes as soon as a folder is picked, before
                ' Okay is pressed. The text box is then filled from it, and Okay saves that text.
                MainForm.DefaultSaveLocation = folderBrowserDialog.SelectedPath
                SettingsFolderTextBox.Text = MainForm.DefaultSaveLocation
            End If
        End Sub

    End Class

    Partial Friend NotInheritable Class RecycleBinScope
        ''' <summary>
        ''' The list view, the entries it currently shows and the restore button shared by the
        ''' recycle bin handlers.
        ''' </summary>
        Public RecycleBinItemsListview As ListView
        Public RecycleBinContents As List(Of RecycleBinContent)
        Public RestoreSelectedFilesButton As Button
        Public MainForm As Form1

        ''' <summary>
        ''' Copies the list view, contents and restore button from source. MainForm is not copied
        ''' and must be set before the click handlers that call it run.
        ''' </summary>
        Public Sub New(source As RecycleBinScope)
            If source IsNot Nothing Then
                RecycleBinItemsListview = source.RecycleBinItemsListview
                RecycleBinContents = source.RecycleBinContents
                RestoreSelectedFilesButton = source.RestoreSelectedFilesButton
            End If
        End Sub

        ''' <summary>
        ''' The restore button's enabled state follows the selection count and is updated on every
        ''' selection change.
        ''' </summary>
        Friend Sub RecycleBinItemsListview_SelectedIndexChanged(sender As Object, e As EventArgs)
            ' Enabled when at least one row is selected.
            RestoreSelectedFilesButton.Enabled = RecycleBinItemsListview.SelectedItems.Count > 0
        End Sub
    End Class

End Class
End Namespace
