' Handles the main form's interactive plumbing. It validates and queues files dropped onto section
' list views, highlights hovered cards, formats relative due dates, keeps the waiting overlay
' aligned with the form, and confirms exit while tasks are running. It also builds the main menu
' and turns an NFile's metadata into a styled ListViewItem. The drag handlers expect each list
' view's Tag to be a TagData, whose project and section values are copied into every queued
' upload. ShowWaitingSpinner and HideWaitingSpinner bracket long work, and the location and size
' handlers only reposition the overlay while both of its parts are visible.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Imports Nexus.UserControls


Namespace Nexus
Partial Public Class Form1
    Inherits Form

#Region "Listview Section Drag & Drop"
    ''' <summary>
    ''' Decides the drop effect before anything is dropped. Users in the User role are refused
    ''' outright on "Documentation" and "AudioVideo" sections. Other callers fall through to the
    ''' per-section MIME check, where one forbidden file rejects the whole set. A section with no
    ''' ForbiddenMimeTypes entry accepts any file, and non-file data is always refused.
    ''' </summary>
    Private Sub listView_DragEnter(sender As Object, e As DragEventArgs)
        Dim f_section = CType(sender.tag, TagData).SectionSubClass
        Select Case MyRole
            Case Roles.User
                Select Case f_section
                    Case "Documentation", "AudioVideo"
                        e.Effect = DragDropEffects.None
                        Exit Sub
                    Case Else

                End Select
            Case Else

        End Select
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            Dim forbiddenExtensionsPerSection As List(Of String) = Nothing
            If ForbiddenMimeTypes.TryGetValue(f_section, forbiddenExtensionsPerSection) Then
                ' Each file's type comes from GetMimeType on its path, so the check is per file
                ' and not per extension string.
                For Each file As String In files
                    Dim actualMimeType As String = GetMimeType(file)
                    If forbiddenExtensionsPerSection.Contains(actualMimeType) Then
                        e.Effect = DragDropEffects.None
                        Exit Sub
                    End If
                Next
            End If
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub listView_DragOver(sender As Object, e As DragEventArgs)
        ' Do nothing
    End Sub

    ''' <summary>
    ''' Runs only after DragEnter allowed Copy, so the data is assumed to be a FileDrop array. The
    ''' sender's Tag supplies the project and section used for every queued upload.
    ''' </summary>
    Private Sub listView_DragDrop(sender As Object, e As DragEventArgs)
        Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

        Dim lv = TryCast(sender, ListView)

        Dim tooLargeFiles As New List(Of String)
        Dim pleaseUploadThese As New List(Of FileInfo)

        For Each file In files
            ' Dropped folders are skipped silently; only plain files are considered.
            If Directory.Exists(file) Then Continue For
            Dim fileInfo As New FileInfo(file)

            ' The limit is 500 * 1024 * 1024 = 524,288,000 bytes. A file of exactly that size is
            ' still accepted.
            If fileInfo.Length > 500 * 1024 * 1024 Then
                tooLargeFiles.Add(fileInfo.Name)
            Else
                pleaseUploadThese.Add(fileInfo)
            End If
        Next

        ' Oversized files are reported in one status message: the file name when there is one,
        ' otherwise just the count. The remaining files are still queued.
        If Not tooLargeFiles.Count = 0 Then
            Dim tempString As String
            If tooLargeFiles.Count = 1 Then
                tempString = $"File {tooLargeFiles(0)} exceeds the maximum allowed size of 500MB."
            Else
                tempString = $"{tooLargeFiles.Count} files exceed the maximum allowed size of 500MB."
            End If
            TimedMessage(Status_Main, tempString, 5000)
        End If

        If pleaseUploadThese.Count = 0 Then Exit Sub
        ' The progress bar is looked up by its name "tspb_Upload", so repeated drops reuse one
        ' status strip item instead of adding another.
        Dim tspb_Section = TryCast(Status_Main.Items.Item("tspb_Upload"), TextOverlayToolStripProgressBar)
        If tspb_Section Is Nothing Then
            tspb_Section = New TextOverlayToolStripProgressBar With {.Name = "tspb_Upload", .ForeColor = Color.Black, .BackColor = Color.SlateGray, .BarColor = Color.LimeGreen, .AutoSize = AutoSizeMode.GrowAndShrink, .Minimum = 0, .Maximum = 100, .Width = 200, .TextAlign = ContentAlignment.MiddleCenter}
            Status_Main.Items.Add(tspb_Section)

        End If
        Dim totalBytes As Long = pleaseUploadThese.Count
        Dim FileUploadCounter As Integer = 0
        Dim tagInfo As TagData = CType(sender.Tag, TagData)
        For Each f In pleaseUploadThese
            Dim fileBytes = f.Length
            FileUploadCounter += 1
            ' Each file becomes its own deferred upload delegate. Each closure captures its own
            ' FileInfo plus the shared TagData and list view. Only HttpRequestException is caught;
            ' it shows a message and yields Nothing, and any other exception leaves the delegate.
            uploadQueue.Enqueue(Function()
                                    Try
                                        Return lv_uploadFile(tagInfo.projectId, lv, tagInfo.SectionName, f)
                                    Catch httpRequestException As HttpRequestException
                                        MessageBox.Show("File Failed to upload.")
                                        Return Nothing
                                    End Try
                                End Function)
        Next

        ' Static keeps this flag across calls on the same form, so the QueueEmptied handler is
        ' attached only once however many drops occur.
        Static queueEmptiedHooked As Boolean
        If Not queueEmptiedHooked Then
            AddHandler uploadQueue.QueueEmptied, Sub()
                                                 End Sub
            queueEmptiedHooked = True
        End If

    End Sub

#End Region

    ''' <summary>
    ''' One wheel notch is usually Delta 120, so with 3 lines it scrolls 120 * 3 / 5 = 72 pixels.
    ''' The result is clamped at the top and the bottom.
    ''' </summary>
    Private Sub groupBox_MouseWheel(sender As Object, e As MouseEventArgs)
        ' Check if the sender is a GroupBox
        If TypeOf sender Is GroupBox AndAlso TypeOf CType(sender, GroupBox).Parent Is Panel Then
            ' Get the parent panel (assuming it's a scrollable panel)
            Dim parentPanel As Panel = CType(CType(sender, GroupBox).Parent, Panel)

            ' Calculate the new vertical scroll position
            Dim numberOfLines As Integer = SystemInformation.MouseWheelScrollLines
            ' A positive Delta (wheel turned away from the user) lowers Value, which scrolls the
            ' panel's content upward.
            Dim newVerticalScrollPos As Integer =
            Math.Min(parentPanel.VerticalScroll.Maximum, Math.Max(0, parentPanel.VerticalScroll.Value - CInt(e.Delta * numberOfLines / 5)))
            ' Adjust the scroll position
            parentPanel.VerticalScroll.Value = newVerticalScrollPos

            ' Handle the MouseWheel event of the GroupBox and its child controls
            CType(e, HandledMouseEventArgs).Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Finds the card to highlight: the sender itself if it is the TableLayoutPanel named
    ''' "tlpMain", otherwise the nearest such ancestor. If no ancestor matches, the walk ends at
    ''' Nothing and nothing changes, so child controls can share this handler with their card.
    ''' </summary>
    Public Sub HighlightControl(sender As Object, e As EventArgs)
        Dim ctrl As Control = CType(sender, Control)
        Dim tlp As Control = ctrl
        If Not (TypeOf ctrl Is TableLayoutPanel And ctrl.Name = "tlpMain") Then
            tlp = ctrl.Parent
            Do Until tlp Is Nothing OrElse (TypeOf tlp Is TableLayoutPanel AndAlso tlp.Name = "tlpMain")
                tlp = tlp.Parent
            Loop
        End If
        If tlp IsNot Nothing Then
            tlp.BackColor = Color.LightSteelBlue
            tlp.Cursor = Cursors.Hand
        End If
    End Sub
    ''' <summary>
    ''' Mirrors HighlightControl's parent walk. It restores the colour stored in the card's TagData,
    ''' so that panel's Tag must be a TagData.
    ''' </summary>
    Public Sub RemoveHighlightControl(sender As Object, e As EventArgs)
        Dim ctrl As Control = CType(sender, Control)
        Dim tlp As Control = ctrl
        If Not (TypeOf ctrl Is TableLayoutPanel And ctrl.Name = "tlpMain") Then
            tlp = ctrl.Parent
            Do Until tlp Is Nothing OrElse (TypeOf tlp Is TableLayoutPanel AndAlso tlp.Name = "tlpMain")
                tlp = tlp.Parent
            Loop
        End If
        If tlp IsNot Nothing Then
            Dim tagData = CType(tlp.Tag, TagData)
            tlp.BackColor = tagData.backcolor
            tlp.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Walks backwards so that RemoveAt does not shift tabs not yet visited. Tabs whose projectId
    ''' is -99 through -1 are kept and all others are removed. Every tab page's Tag is cast to
    ''' TagData.
    ''' </summary>
    Private Sub KillAllTabs()
        For index = Tabs_Container.TabPages.Count - 1 To 0 Step -1
            If CType(Tabs_Container.TabPages(index).Tag, TagData).projectId >= 0 Then
                Tabs_Container.TabPages.RemoveAt(index)
            ElseIf CType(Tabs_Container.TabPages(index).Tag, TagData).projectId <= -100 Then
                Tabs_Container.TabPages.RemoveAt(index)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The offset is taken between calendar days, so TotalDays is always a whole number. Past dates
    ''' are checked first, then today and future dates. For example, -45 gives "a month ago". -100
    ''' gives CInt(-3.33) = -3, so "3 months ago". -800 gives CInt(-2.19) = -2, so "2 years ago". +1
    ''' gives "Tomorrow", +4 gives a weekday name, +10 gives "Next " plus the weekday, and +60 gives
    ''' "MMMM dd".
    ''' </summary>
    Public Function FriendlyDate(dueDate As Date) As String
        Dim delta As TimeSpan = dueDate.Date - DateTime.Today
        Dim friendly As String
        If delta.TotalDays = -1 Then
            friendly = "Yesterday"
        ElseIf delta.TotalDays < -1 And delta.TotalDays >= -30 Then
            friendly = Math.Abs(delta.Days) & " days ago"
        ElseIf delta.TotalDays < -30 And delta.TotalDays >= -59 Then
            friendly = "a month ago"
        ElseIf delta.TotalDays < -59 And delta.TotalDays >= -365 Then
            friendly = Math.Abs(CInt(delta.Days / 30)) & " months ago"
        ElseIf delta.TotalDays < -365 And delta.TotalDays >= -730 Then
            friendly = "a year ago"
        ElseIf delta.TotalDays < -730 Then
            friendly = Math.Abs(CInt(delta.Days / 365)) & " years ago"
        ElseIf delta.TotalDays = 0 Then
            friendly = "Today"
        ElseIf delta.TotalDays = 1 Then
            friendly = "Tomorrow"
        ElseIf delta.TotalDays >= 2 And delta.TotalDays <= 6 Then
            friendly = dueDate.ToString("dddd")
        ElseIf delta.TotalDays >= 7 And delta.TotalDays <= 13 Then
            friendly = "Next " & dueDate.ToString("dddd")
        ElseIf (delta.TotalDays > 13 And delta.TotalDays < 183) Or (dueDate.Year = DateTime.Now.Year And dueDate.Month - DateTime.Now.Month < 6) Then
            friendly = dueDate.ToString("MMMM dd")
        Else
            friendly = dueDate.ToString("MMMM dd, yyyy")
        End If
        Return friendly
    End Function
    ''' <summary>
    ''' Screen coordinates are used because the guard and spinner are positioned on screen, not
    ''' inside the form. The guard is sized to the client area, so it covers exactly the area it
    ''' blocks clicks on. Call HideWaitingSpinner to remove both.
    ''' </summary>
    Public Sub ShowWaitingSpinner()

        Dim screenLocation As Point = PointToScreen(New Point(0, 0))
        ClickGuard.Location = screenLocation
        WaitingSpinner.Location = screenLocation
        ClickGuard.Size = Me.ClientSize
        WaitingSpinner.Size = Me.ClientSize

        ClickGuard.Show()
        WaitingSpinner.Show()

    End Sub
    Public Sub HideWaitingSpinner()

        WaitingSpinner.Hide()
        ClickGuard.Hide()

    End Sub
    ''' <summary>
    ''' Keeps the overlay pinned to the client area when the form moves, but only while both overlay
    ''' parts are showing.
    ''' </summary>
    Private Sub Form1_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        If WaitingSpinner IsNot Nothing AndAlso WaitingSpinner.Visible = True AndAlso ClickGuard IsNot Nothing AndAlso ClickGuard.Visible = True Then
            Dim screenLocation As Point = PointToScreen(New Point(0, 0))
            ClickGuard.Location = screenLocation
            WaitingSpinner.Location = screenLocation
        End If
    End Sub
    ''' <summary>
    ''' Resizes the overlay with the form while it is visible; ResizeEnd below repeats this once the
    ''' user finishes dragging.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged

        If WaitingSpinner IsNot Nothing AndAlso WaitingSpinner.Visible = True AndAlso ClickGuard IsNot Nothing AndAlso ClickGuard.Visible = True Then
            ClickGuard.Size = Me.ClientSize
            WaitingSpinner.Size = Me.ClientSize
        End If

    End Sub
    Private Sub Form1_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd

        If WaitingSpinner IsNot Nothing AndAlso WaitingSpinner.Visible = True AndAlso ClickGuard IsNot Nothing AndAlso ClickGuard.Visible = True Then
            ClickGuard.Size = Me.ClientSize
            WaitingSpinner.Size = Me.ClientSize
        End If

    End Sub
    ''' <summary>
    ''' Closing is only questioned while _ongoingTasks is non-empty. The overlay's TopMost is
    ''' dropped first so the confirmation box can appear above it, and restored afterwards if the
    ''' overlay is still visible.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _ongoingTasks.Count > 0 Then
            If WaitingSpinner.Visible Then
                WaitingSpinner.TopMost = False
                ClickGuard.TopMost = False
            End If
            Dim result As DialogResult = MessageBox.Show("There are ongoing tasks. Are you sure you want to exit?",
                                                         "Confirm Exit",
                                                         MessageBoxButtons.YesNo)

            If result = DialogResult.Yes Then
                ' If the user chooses to exit, allow the form to close
                Dim count = 1
                ' After cancelling, the loop pumps messages until every tracked task has left
                ' _ongoingTasks. The UI thread keeps handling events during that wait instead of
                ' blocking.
                _cancellationTokenSource.Cancel()
                While _ongoingTasks.Count > 0
                    Application.DoEvents() ' Allow the main UI thread to process events
                    count += 1
                End While
                e.Cancel = False ' Allow the form to close
            Else
                ' If the user chooses not to exit, cancel the form closing
                e.Cancel = True
            End If
            If WaitingSpinner.Visible = True Then
                WaitingSpinner.TopMost = True
                ClickGuard.TopMost = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' A new menu is built on every click. Settings comes first, then Recycle Bin for a positive
    ''' MyUserID, then User Management and New Project for admins and managers. About and the update
    ''' item come last, each after a separator.
    ''' </summary>
    Private Sub pb_MainMenu_Click(sender As Object, e As EventArgs) Handles pb_MainMenu.Click
        ' this is the Main Menu

        Dim mainMenu As New ContextMenuStrip
        Dim settingsItem As New ToolStripMenuItem("Settings")
        Dim aboutNexusItem As New ToolStripMenuItem("About Nexus")
        Dim updatesItem As New ToolStripMenuItem("Check for updates")

        ' When an update is known to be available, the same item and the same CheckForUpdates
        ' handler are simply relabelled.
        If UpdateIsAvailable Then
            updatesItem.Text = "Install update"
        End If

        ' Set proper font size and boldness
        mainMenu.Font = New Font(DefaultListViewFont.FontFamily, 12, FontStyle.Bold)

        ' Add Anonymous Main Menu items 
        mainMenu.Items.AddRange({settingsItem})

        If MyUserID > 0 Then
            Dim recycleItem = New ToolStripMenuItem("Recycle Bin")
            mainMenu.Items.Add(recycleItem)
            AddHandler recycleItem.Click, AddressOf OpenRecycleBin

        End If
        If MyRole = Roles.Admin Or MyRole = Roles.Manager Then
            mainMenu.Items.Add(New ToolStripSeparator)
            Dim adminItem = New ToolStripMenuItem("User Management")
            mainMenu.Items.Add(adminItem)
            AddHandler adminItem.Click, AddressOf OpenUserManagementMenu
            Dim newProjItem = New ToolStripMenuItem("New Project")
            AddHandler newProjItem.Click, AddressOf NewProject
            mainMenu.Items.Add(newProjItem)
        End If
        ' Settings is always the first item, so its height measures one row. The menu opens at the
        ' button's right edge, with its top one row above the button's bottom.
        Dim buttonHeight As Integer = mainMenu.Items(0).Size.Height

        ' Add event handlers for the menu items
        AddHandler settingsItem.Click, AddressOf OpenSettingsMenu
        AddHandler aboutNexusItem.Click, AddressOf OpenAboutBox
        AddHandler updatesItem.Click, AddressOf CheckForUpdates

        mainMenu.Items.Add(New ToolStripSeparator)
        mainMenu.Items.Add(aboutNexusItem)
        mainMenu.Items.Add(New ToolStripSeparator)
        mainMenu.Items.Add(updatesItem)
        mainMenu.Show(pb_MainMenu, New Point(pb_MainMenu.Width, pb_MainMenu.Height - buttonHeight))
    End Sub

    Public Sub OpenAboutBox()
        Dim versionNumber = ApplicationVersion.ToString()
        Dim aboutBox = New About(versionNumber)
        aboutBox.ShowDialog()
    End Sub

    ''' <summary>
    ''' Adds one row for nf to lv, unless the role and section rule hides it. Admins and managers
    ''' see everything, and "Document" rows are always shown. Users see "AudioVideo" rows only when
    ''' assigned, and see every other section. Any other role sees only "Document" rows.
    ''' </summary>
    Public Sub Create_LVI(nf As NFile, ByRef lv As ListView, userList As List(Of User))
        Dim assignedToArray As List(Of Integer) = Nothing
        Dim assignedToCurrentUser = False
        Dim createdByCurrentUser = False
        Dim assignToString As String = ""
        Dim MergeStatus = MergeStatuses.UnMerged
        Dim InsertsRequired = False
        Dim NeedsMoreProofing = False

        ' The assignee ids are read once and reused by the visibility check and by the AssignedTo
        ' column.
        If nf.MetadataDictionary.ContainsKey("assignedTo") Then
            assignedToArray = CType(nf.MetadataDictionary("assignedTo").ToObject(Of List(Of Integer)), List(Of Integer))
            For Each i In assignedToArray
                assignToString &= i.ToString & " "
                If i = MyUserID Then assignedToCurrentUser = True
            Next
        End If

        If nf.created_by = MyUserID Then createdByCurrentUser = True

        Dim listViewSectionName = CType(lv.Tag, TagData).SectionSubClass

        If MyRole = Roles.Admin Or MyRole = Roles.Manager Or listViewSectionName = "Document" Or (MyRole = Roles.User AndAlso listViewSectionName = "AudioVideo" AndAlso assignedToCurrentUser) Or (MyRole = Roles.User AndAlso listViewSectionName <> "AudioVideo") Then
            Dim listViewItem = New ListViewItem(nf.physical_file_name) With {.Tag = New TagData With {.projectId = nf.projectId, .ListView = lv, .File = nf, .SectionName = CType(lv.Tag, TagData).SectionName}}
            With listViewItem
                .ImageIndex = GetIconIndexForExtension(nf.GetExtension())
            End With
            lv.Invalidate()
            lv.Refresh()

            Dim allNames As New StringBuilder
            ' One subitem is added per column in column order, except for the file name column,
            ' which the item text already fills. This keeps subitems aligned with headers. Named
            ' columns are matched before the generic metadata lookup, so ModifiedAt and ModifiedBy
            ' are used only when the metadata has no key of that name.
            For Each lvColumn As ColumnHeader In lv.Columns

                If lvColumn.Name = "AssignedTo" And nf.MetadataDictionary.ContainsKey("assignedTo") Then
                    Dim nameList As New List(Of String)
                    For Each userId In assignedToArray
                        Dim userById = userList.FirstOrDefault(Function(user) user.UserID = userId)
                        If userById IsNot Nothing Then
                            ' A single assignee is shown by display name. With several, only those
                            ' with a "shortcode" are listed, for example "AB, CD". The tooltip
                            ' always collects full display names, one per line.
                            If assignedToArray.Count = 1 Then
                                nameList.Add(userById.DisplayName)
                                allNames.AppendLine(userById.DisplayName)
                            ElseIf assignedToArray.Count > 1 And userById.MetadataDictionary.ContainsKey("shortcode") Then
                                nameList.Add(userById.MetadataDictionary("shortcode").ToString)
                                allNames.AppendLine(userById.DisplayName)
                            End If
                        End If
                    Next
                    ' If no assignee id matched a known user, or none had a shortcode, the cell
                    ' and tooltip read "Unassigned".
                    If nameList.Count > 0 Then
                        listViewItem.SubItems.Add(String.Join(", ", nameList))
                    Else
                        listViewItem.SubItems.Add("Unassigned")
                        allNames.AppendLine("Unassigned")
                    End If
                ElseIf lvColumn.Name = "Notes" And nf.MetadataDictionary.ContainsKey("Notes") Then
                    ' Notes are stored as JSON of a LogBookSend and are flattened to plain text
                    ' for the cell.
                    Dim logBookContent = JsonConvert.DeserializeObject(Of LogBookSend)(CType(nf.MetadataDictionary("Notes"), String))
                    listViewItem.SubItems.Add(ConvertNotesToPlainText(logBookContent))
                ElseIf lvColumn.Name = "Comments" And nf.MetadataDictionary.ContainsKey("Comments") Then
                    listViewItem.SubItems.Add(ConvertRtfToPlainText(CType(nf.MetadataDictionary("Comments"), String)))
                ElseIf lvColumn.Name = "Description" And nf.MetadataDictionary.ContainsKey("Description") Then
                    listViewItem.SubItems.Add(ConvertRtfToPlainText(CType(nf.MetadataDictionary("Description"), String)))
                ElseIf lvColumn.Name = "DocumentType" And nf.MetadataDictionary.ContainsKey("DocumentType") Then
                    Select Case CType(nf.MetadataDictionary("DocumentType"), Integer)
                        Case DocumentTypes.Exhibit : listViewItem.SubItems.Add("Exhibit")
                        Case DocumentTypes.Template : listViewItem.SubItems.Add("Template")
                        Case DocumentTypes.PreviousTranscript : listViewItem.SubItems.Add("Previous Transcript")
                        Case DocumentTypes.PertinentInfo : listViewItem.SubItems.Add("Pertinent Info")
                        Case Else : listViewItem.SubItems.Add("Miscellaneous")
                    End Select
                ElseIf nf.MetadataDictionary.ContainsKey(lvColumn.Name) Then
                    listViewItem.SubItems.Add(nf.MetadataDictionary(lvColumn.Name).ToString)
                ElseIf lvColumn.Name = "ModifiedAt" Then
                    ' The stored time is converted to UTC and then back to local time before
                    ' display.
                    Dim utcdateTime = nf.updated_at.ToUniversalTime()
                    Dim localdatetime = utcdateTime.ToLocalTime()
                    listViewItem.SubItems.Add(localdatetime.ToString)
                ElseIf lvColumn.Name = "ModifiedBy" Then
                    Dim modifiedByName = userList.FirstOrDefault(Function(user) user.UserID = nf.modified_by)
                    If modifiedByName IsNot Nothing Then
                        listViewItem.SubItems.Add(modifiedByName.DisplayName)
                    Else
                        listViewItem.SubItems.Add("N/A")
                    End If
                Else
                    ' The file name column is matched case-insensitively under both spellings, so
                    ' it gets no extra subitem.
                    If lvColumn.Name.ToLower <> "filename" And lvColumn.Name.ToLower <> "file name" Then
                        listViewItem.SubItems.Add("N/A")
                    End If
                End If
            Next
            With listViewItem
                .ToolTipText = allNames.ToString
            End With

            ' Document Statuses Themeing
            If nf.MetadataDictionary.ContainsKey("MergeStatus") Then MergeStatus = CType(nf.MetadataDictionary("MergeStatus"), MergeStatuses)
            If nf.MetadataDictionary.ContainsKey("InsertsRequired") Then InsertsRequired = CType(nf.MetadataDictionary("InsertsRequired"), Boolean)
            If nf.MetadataDictionary.ContainsKey("NeedsMoreProofing") Then NeedsMoreProofing = CType(nf.MetadataDictionary("NeedsMoreProofing"), Boolean)
            ' Styling applies only to the "Document" section. Rows created by the current user are
            ' bold, blue when unmerged and green struck-through when merged. Other users' rows are
            ' regular black, or grey italic struck-through when merged.
            If listViewSectionName = "Document" Then
                If createdByCurrentUser And MergeStatus = MergeStatuses.UnMerged Then
                    listViewItem.ForeColor = Color.Blue
                    listViewItem.Font = New Font(lv.Font, FontStyle.Bold)
                ElseIf createdByCurrentUser And MergeStatus = MergeStatuses.Merged Then
                    listViewItem.ForeColor = Color.Green
                    listViewItem.Font = New Font(lv.Font, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout)
                ElseIf Not createdByCurrentUser And MergeStatus = MergeStatuses.UnMerged Then
                    listViewItem.ForeColor = Color.Black
                    listViewItem.Font = New Font(lv.Font, FontStyle.Regular)
                ElseIf Not createdByCurrentUser And MergeStatus = MergeStatuses.Merged Then
                    listViewItem.ForeColor = Color.Gray
                    listViewItem.Font = New Font(lv.Font, FontStyle.Italic Or FontStyle.Strikeout)
                End If

                ' The two proofing flags choose one colour: red for inserts only, yellow for
                ' proofing only, and orange for both. It is passed to EditTagData under
                ' "CatchAll", and the returned tag replaces the item's tag; with neither flag the
                ' tag is unchanged.
                If InsertsRequired AndAlso Not NeedsMoreProofing Then
                    listViewItem.Tag = EditTagData(listViewItem.Tag, "CatchAll", Color.Red)
                ElseIf NeedsMoreProofing AndAlso Not InsertsRequired Then
                    listViewItem.Tag = EditTagData(listViewItem.Tag, "CatchAll", Color.Yellow)
                ElseIf InsertsRequired AndAlso NeedsMoreProofing Then
                    listViewItem.Tag = EditTagData(listViewItem.Tag, "CatchAll", Color.Orange)
                End If

            End If
            ' The item is added only after all subitems and styling are in place, so it appears
            ' already complete.
            lv.Items.Add(listViewItem)
        End If
    End Sub

End Class

End Namespace
