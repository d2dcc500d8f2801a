' Builds the contents of the projects tab from freshly fetched project and user lists and swaps
' them into the given tab page. One async method first awaits the project fetch and then the user
' fetch. It then picks a layout from the form's JobListStyle setting. The classic layout builds
' striped, client-grouped row panels, each with its own context menu. The compact layout creates
' one group control per client or due date and adds a header-only grid. The finished controls go
' into a hidden, scrollable panel that replaces whatever the tab held before, inside a
' suspended-layout block.
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json.Serialization
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports MaterialSkin
Imports MaterialSkin.Controls
Imports Nexus.CompactView
Imports Nexus.Roles
Imports Newtonsoft.Json
Namespace Nexus
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns the same tab page it was given, now filled. Callers can await it and keep using the
    ''' page. The two fetches run one after the other, so both lists are complete before any control
    ''' is built.
    ''' </summary>
    Private Async Function FetchAndPopulateProjects(ntp As ClosableTabPage) As Task(Of ClosableTabPage)
        Dim projectList As List(Of Project) = Await FetchProjects()
        Dim userCache As List(Of User) = Await FetchUserList()
        ' This shared menu scope holds the user list, the target page and this form. The compact
        ' view hands its ShowProjectMenu to every group's right-click event, while the classic
        ' view builds a separate ContextMenuStrip for each row instead.
        Dim menuScope As New ProjectMenuScope(Nothing) With {.Users = userCache, .ProjectsPage = ntp, .MainForm = Me}
        Dim flowControls As New List(Of Control)
        ' Every classic row height comes from this number. A row is 6 * 10 = 60 pixels tall and
        ' each of its two inner rows is 6 * 5 = 30, so changing it rescales all of them together.
        Dim columnsForFullWidthControl As Integer = 6
        ' With no projects, only a centred bold label is produced. It fills the job-list panel,
        ' and the job-style branches below are skipped.
        If projectList.Count = 0 Then
            Dim noJobsLabel As New Label() With {
                    .Font = New Font(Me.DefaultListViewFont.FontFamily, 18, FontStyle.Bold),
                    .Text = "You have no jobs",
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleCenter
                }
            flowControls.Add(noJobsLabel)
        Else
            ' check which viewStyle
            Select Case Me.JobListStyle
                ' If JobListStyle is neither Classic nor Compact, flowControls stays empty and the
                ' tab ends up with a blank scrolling panel.
                Case JobListStyles.Classic

                    Dim oddrow As Boolean = True

                    ' The sort is by client name ascending, and GroupBy keeps the groups in that
                    ' order. Reverse then turns them descending. Every panel here docks to the
                    ' top, and WinForms lays the last-added top-docked control at the very top, so
                    ' the groups finally read A, B, C from top to bottom.
                    Dim sortedList = projectList.OrderBy(Function(item) item.Client)
                    Dim groupedJobList = sortedList.GroupBy(Function(p) p.Client).Reverse

                    For Each group In groupedJobList

                        ' Each client gets a 10-pixel grey strip. It is added to flowControls
                        ' right after its group box, so docking puts it directly above that box as
                        ' a separator.
                        Dim spacerPanel As New Panel With {
                            .Dock = DockStyle.Top,
                            .Height = 10,
                            .BackColor = Color.DarkGray
                        }

                        ' The group box grows to fit the stacked project rows inside it. GrowOnly
                        ' means it never shrinks back on its own.
                        Dim gbClient As New GroupBox
                        gbClient.BackColor = Color.DarkGray
                        gbClient.Font = New Font(Me.DefaultListViewFont.FontFamily, 12, FontStyle.Bold)
                        gbClient.Margin = New Padding(0, 0, 0, 0)
                        gbClient.Text = "Client: " & group.Key
                        gbClient.Dock = DockStyle.Top
                        gbClient.AutoSize = True
                        gbClient.AutoSizeMode = AutoSizeMode.GrowOnly

                        ' Rows within a group are reversed for the same docking reason as the
                        ' groups: the last one added sits topmost, so the projects show in their
                        ' original order within the client.
                        For Each project As Project In group.Reverse
                            ' The outer panel is 62 pixels tall with 1-pixel padding and a black
                            ' background. The 60-pixel table inside therefore shows a 1-pixel
                            ' black border on every side.
                            Dim procontainer As New Panel With {
                                .Dock = DockStyle.Top,
                                .Height = ((columnsForFullWidthControl * 10) + 2),
                                .Padding = New Padding(1)
                            }
                            procontainer.BackColor = Color.Black

                            'create a table layout
                            Dim tlp As New TableLayoutPanel With {
                                    .Name = "tlpMain",
                                    .Dock = DockStyle.Top,
                                    .Height = columnsForFullWidthControl * 10,
                                    .ColumnCount = 2,
                                    .RowCount = 1
                                }

                            ' Stripes alternate across the whole list, not per client, because
                            ' oddrow is declared outside the group loop and flips once for each
                            ' row.
                            If oddrow Then
                                tlp.BackColor = Color.SlateGray
                            Else
                                tlp.BackColor = Color.Silver
                            End If
                            ' The stripe colour and project id are stored on the row's table in
                            ' its Tag, so code that reads the Tag later can get both without
                            ' searching the project list.
                            Dim myTagStruct As New TagData
                            myTagStruct.backcolor = tlp.BackColor
                            myTagStruct.projectId = project.projectId
                            tlp.Tag = myTagStruct

                            oddrow = Not oddrow

                            ' The outer table has a stretching left column for the name and
                            ' details, plus a fixed 120-pixel right column for language and
                            ' duration.
                            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))

                            ' The left column stacks two 30-pixel rows. The project name goes in
                            ' the top row and a nested three-column table for due date, status and
                            ' assignees goes in the bottom row.
                            Dim tlpColumn1 As New TableLayoutPanel With {
                                    .Dock = DockStyle.Top,
                                    .ColumnCount = 1,
                                    .RowCount = 2
                                }
                            ' Int() leaves 6 * 5 = 30 unchanged here; both rows together match the
                            ' 60-pixel height of the outer table.
                            tlpColumn1.RowStyles.Add(New RowStyle(SizeType.Absolute, Int(columnsForFullWidthControl * 5)))
                            tlpColumn1.RowStyles.Add(New RowStyle(SizeType.Absolute, Int(columnsForFullWidthControl * 5)))

                            Dim lblProjectName As New Label With {
                                    .UseMnemonic = False,
                                    .Text = project.projectName,
                                    .AutoSize = True,
                                    .TextAlign = ContentAlignment.MiddleLeft,
                                    .Font = New Font(Me.DefaultListViewFont.FontFamily, 14, FontStyle.Bold)
                                }
                            tlpColumn1.Controls.Add(lblProjectName, 0, 0)


                            ' The due-date cell is fixed at 200 pixels. The remaining width is
                            ' split 35 to 65 between status and assignees.
                            Dim tlp2 As New TableLayoutPanel With {
                                    .Dock = DockStyle.Top,
                                    .ColumnCount = 3,
                                    .RowCount = 1
                                }
                            tlp2.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200))
                            tlp2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
                            tlp2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))

                            Dim dateDue As String
                            ' The current culture supplies the month and day names. Short gives
                            ' the full month name and day without a leading zero, Standard adds
                            ' the four-digit year, and Long adds the weekday in front. Friendly is
                            ' left to FriendlyDate. Any other setting falls back to DateTime's
                            ' default ToString.
                            Select Case Me.JobListDateFormat
                                Case DateDisplayFormats.Short
                                    dateDue = project.DueDate.ToString("MMMM d")
                                Case DateDisplayFormats.Standard
                                    dateDue = project.DueDate.ToString("MMMM d, yyyy")
                                Case DateDisplayFormats.Long
                                    dateDue = project.DueDate.ToString("dddd, MMMM d, yyyy")
                                Case DateDisplayFormats.Friendly
                                    dateDue = Me.FriendlyDate(project.DueDate)
                                Case Else
                                    dateDue = project.DueDate.ToString
                            End Select

                            Dim lblDateDue As New Label With {
                                    .Text = "Due: " & dateDue,
                                    .AutoSize = True,
                                    .Font = New Font(Me.DefaultListViewFont.FontFamily, 12, FontStyle.Bold),
                                    .TextAlign = ContentAlignment.TopLeft
                                }
                            ' UseMnemonic is turned off on the labels that show project data, so
                            ' an ampersand in the text is displayed as-is instead of being treated
                            ' as an access-key marker.
                            Dim lblStatus As New Label With {
                                    .UseMnemonic = False,
                                    .Text = project.Status,
                                    .AutoSize = True,
                                    .Font = New Font(Me.DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                    .TextAlign = ContentAlignment.MiddleLeft
                                }


                            'get data for lblUsers
                            Dim userDict As New Dictionary(Of Integer, User)
                            ' The dictionary is rebuilt from the same user cache for every project
                            ' row. When two users share an id, the first one in the list is kept
                            ' and the rest are skipped.
                            For Each tempUser As User In userCache
                                If userDict.ContainsKey(tempUser.userId) = False Then
                                    userDict.Add(tempUser.userId, tempUser)
                                End If
                            Next
                            Dim usertext As String = ""
                            ' Only managers and admins see assignees. For every other role
                            ' usertext stays empty, so the assignee label is blank.
                            If Me.MyRole = Roles.Manager Or Me.MyRole = Roles.Admin Then
                                Dim users As New List(Of String)
                                ' The number of assignees decides the wording. With none, the text
                                ' is "Unassigned". With one, it is that user's display name. With
                                ' several, each user's shortcode is used, or the display name if
                                ' there is no shortcode. Ids missing from the dictionary are
                                ' silently dropped, so a lone unknown user gives an empty string.
                                Select Case project.Users.Count
                                    Case 0
                                        usertext = "Unassigned"
                                    Case 1
                                        For Each ProjectUser In project.Users
                                            Dim userInfo As User = Nothing
                                            If userDict.TryGetValue(ProjectUser.UserId, userInfo) Then
                                                users.Add(userInfo.DisplayName)
                                            End If
                                        Next
                                        usertext = String.Join(", ", users)
                                    ' An example: three assignees where two have shortcodes "AB"
                                    ' and "CD" and the third has none. Joining them gives "AB, CD,
                                    ' " followed by the third user's display name.
                                    Case Else
                                        For Each ProjectUser In project.Users
                                            Dim userInfo As User = Nothing
                                            If userDict.TryGetValue(ProjectUser.UserId, userInfo) Then
                                                If userInfo.MetadataDictionary.ContainsKey("shortcode") Then
                                                    users.Add(userInfo.MetadataDictionary("shortcode"))
                                                Else
                                                    users.Add(Userinfo.DisplayName)
                                                End If
                                            End If
                                        Next
                                        usertext = String.Join(", ", users)
                                End Select
                            End If

                            Dim lblUsers As New Label With {
                                    .UseMnemonic = False,
                                    .Text = usertext,
                                    .AutoSize = True,
                                    .Font = New Font(Me.DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                    .TextAlign = ContentAlignment.MiddleLeft
                                }

                            tlp2.Controls.Add(lblDateDue, 0, 0)
                            tlp2.Controls.Add(lblStatus, 1, 0)
                            tlp2.Controls.Add(lblUsers, 2, 0)

                            ' The details table goes into row 1, under the project name in row 0.
                            tlpColumn1.Controls.Add(tlp2, 0, 1)


                            ' The right column also stacks two 30-pixel rows. Language is aligned
                            ' to the bottom of the upper row and duration to the top of the lower
                            ' row, so the two lines sit close together around the middle.
                            Dim tlpColumn2 As New TableLayoutPanel With {
                                .Dock = DockStyle.Fill,
                                .ColumnCount = 1,
                                .RowCount = 2
                            }
                            tlpColumn2.RowStyles.Add(New RowStyle(SizeType.Absolute, Int(columnsForFullWidthControl * 5)))
                            tlpColumn2.RowStyles.Add(New RowStyle(SizeType.Absolute, Int(columnsForFullWidthControl * 5)))

                            Dim lblLanguage As New Label With {
                                    .UseMnemonic = False,
                                    .Text = project.language,
                                    .AutoSize = True,
                                    .Font = New Font(Me.DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                    .TextAlign = ContentAlignment.BottomCenter,
                                    .Padding = New Padding(0)
                                }
                            Dim lblDuration As New Label With {
                                    .UseMnemonic = False,
                                    .Text = project.Duration,
                                    .AutoSize = True,
                                    .Font = New Font(Me.DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                    .TextAlign = ContentAlignment.TopCenter,
                                    .Padding = New Padding(0)
                                }
                            tlpColumn2.Controls.Add(lblLanguage, 0, 0)
                            tlpColumn2.Controls.Add(lblDuration, 0, 1)

                            tlp.Controls.Add(tlpColumn1, 0, 0)
                            tlp.Controls.Add(tlpColumn2, 1, 0)

                            ' This runs only after both column tables have been placed in tlp, so
                            ' any walk over tlp's children also reaches the nested labels.
                            Me.AddMouseEventsToControlAndItsChildren(tlp)

                            ' The flag is false for admins and managers and true for everyone
                            ' else. It is passed to ShowProjectProperties when the Properties item
                            ' is clicked.
                            Dim enableDoubleClick As Boolean = True
                            If Me.MyRole = Roles.Admin OrElse Me.MyRole = Roles.Manager Then
                                enableDoubleClick = False
                            End If

                            procontainer.Controls.Add(tlp)

                            ' Every row gets its own menu. In VB each For Each iteration has its
                            ' own project variable, so every lambda below acts on that row's
                            ' projectId.
                            Dim cms = New ContextMenuStrip
                            Dim miRefresh = New ToolStripMenuItem("Refresh")
                            Dim miProperties = New ToolStripMenuItem("Properties")
                            cms.Items.Add(miRefresh)
                            cms.Items.Add(miProperties)

                            Dim miStatus = New ToolStripMenuItem("Status")
                            Dim miActiveSatus = New ToolStripMenuItem("Active")
                            AddHandler miActiveSatus.Click, Sub() SetProjectActive(project.projectId)
                            Dim miRestrictedStatus = New ToolStripMenuItem("Restricted")
                            AddHandler miRestrictedStatus.Click, Sub() SetProjectRestricted(project.projectId)
                            Dim miArchivedStatus = New ToolStripMenuItem("Archived")
                            AddHandler miArchivedStatus.Click, Sub() ArchiveProject(project.projectId)
                            Dim miHiddenStatus = New ToolStripMenuItem("Hidden")
                            AddHandler miHiddenStatus.Click, Sub() HideProject(project.projectId)

                            ' Managers get Active, Restricted and Archived, and admins also get
                            ' Hidden. For any other role the Status submenu is never added, so
                            ' only Refresh and Properties appear.
                            Select Case Me.MyRole
                                Case Roles.Manager
                                    miStatus.DropDownItems.Add(miActiveSatus)
                                    miStatus.DropDownItems.Add(miRestrictedStatus)
                                    miStatus.DropDownItems.Add(miArchivedStatus)
                                    cms.Items.Add(miStatus)
                                Case Roles.Admin
                                    miStatus.DropDownItems.Add(miActiveSatus)
                                    miStatus.DropDownItems.Add(miRestrictedStatus)
                                    miStatus.DropDownItems.Add(miArchivedStatus)
                                    miStatus.DropDownItems.Add(miHiddenStatus)
                                    cms.Items.Add(miStatus)
                            End Select

                            ' The user cache is handed over as it was fetched at the start of this
                            ' method, not re-fetched.
                            AddHandler miProperties.Click, Sub() ShowProjectProperties(project.projectId, userCache, enableDoubleClick)
                            ' Refresh goes to a shared form handler rather than a per-project
                            ' lambda, so it does not receive this row's project id directly.
                            AddHandler miRefresh.Click, AddressOf RefreshProjectToolStripMenuItem_Click
                            procontainer.ContextMenuStrip = cms

                            ' Each row container goes inside the client's group box. The box's
                            ' AutoSize GrowOnly setting makes it taller as rows are added.
                            gbClient.Controls.Add(procontainer)
                        Next

                        ' The box is added before its spacer, so after docking the spacer sits
                        ' above the box.
                        flowControls.Add(gbClient)
                        flowControls.Add(spacerPanel)
                    Next
                ' If JobListSortBy is neither Client nor DueDate, this branch adds nothing and the
                ' tab shows an empty panel.
                Case JobListStyles.Compact
                    'veiw stype compact
                    Select Case Me.JobListSortBy
                        Case GroupByCriteria.Client
                            ' The groups are ordered by client name descending and handed over in
                            ' that order. Each group control receives the full user list plus that
                            ' group's projects.
                            Dim GroupedProjects As IEnumerable(Of IGrouping(Of String, Project)) = projectList.GroupBy(Function(p) p.Client).OrderByDescending(Function(g) g.Key)
                            For Each group In GroupedProjects
                                Dim groupKey As String = group.Key
                                ' The current sort criterion is passed so that each group control
                                ' can lay out its rows for that grouping.
                                Dim groupContainer As New GroupContainerControl(groupKey, userCache, group.ToList, Me.JobListSortBy)
                                flowControls.Add(groupContainer)
                                ' Double-clicks go to the form's handler. Right-clicks go to the
                                ' shared menu scope, so every group uses the same menu logic and
                                ' the same user list.
                                AddHandler groupContainer.RowDoubleClicked, AddressOf Project_DoubleClick
                                AddHandler groupContainer.RowRightClicked, AddressOf menuScope.ShowProjectMenu
                            Next

                            ' This grid never gets any rows, and it is added after every group.
                            ' With Dock Top and a height equal to its header, it shows only the
                            ' column titles.
                            Dim noGroupGrid As New DataGridView
                            noGroupGrid.Dock = DockStyle.Top
                            noGroupGrid.BackgroundColor = Color.AliceBlue
                            noGroupGrid.ColumnHeadersVisible = True
                            noGroupGrid.RowHeadersVisible = False
                            noGroupGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                            noGroupGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                            noGroupGrid.AllowUserToAddRows = False
                            noGroupGrid.AllowUserToDeleteRows = False
                            noGroupGrid.ReadOnly = True
                            ' The grid is disabled and read-only, and has no scroll bars, so it is
                            ' display-only and cannot take focus or clicks.
                            noGroupGrid.Enabled = False
                            noGroupGrid.ScrollBars = ScrollBars.None

                            ' The fill weights decide how width is shared out. Without the
                            ' assignee column the total is 225 + 75 + 150 + 150 + 150 = 750, so
                            ' the project name gets 225 / 750 = 30% of the width.
                            Dim dgtcProjectName As New DataGridViewTextBoxColumn
                            dgtcProjectName.HeaderText = "Project Name"
                            dgtcProjectName.MinimumWidth = 135
                            dgtcProjectName.FillWeight = 225
                            dgtcProjectName.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcLanguage As New DataGridViewTextBoxColumn
                            dgtcLanguage.HeaderText = "Language"
                            dgtcLanguage.MinimumWidth = 25
                            dgtcLanguage.FillWeight = 75
                            dgtcLanguage.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcDuration As New DataGridViewTextBoxColumn
                            dgtcDuration.HeaderText = "Duration"
                            dgtcDuration.MinimumWidth = 30
                            dgtcDuration.FillWeight = 150
                            dgtcDuration.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcDueDate As New DataGridViewTextBoxColumn
                            dgtcDueDate.HeaderText = "Due Date"
                            dgtcDueDate.MinimumWidth = 50
                            dgtcDueDate.FillWeight = 150
                            dgtcDueDate.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcStatus As New DataGridViewTextBoxColumn
                            dgtcStatus.HeaderText = "Status"
                            dgtcStatus.MinimumWidth = 25
                            dgtcStatus.FillWeight = 150
                            dgtcStatus.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            ' The assignee column, weight 250, is added only for admins and
                            ' managers. For them the total becomes 1000 and the project name's
                            ' share drops to 22.5%. The column set differs by role, and both
                            ' branches must list the columns in the same order.
                            If Me.MyRole = Roles.Admin Or Me.MyRole = Roles.Manager Then
                                Dim dgtcAssignedTo As New DataGridViewTextBoxColumn
                                dgtcAssignedTo.HeaderText = "Assigned To"
                                dgtcAssignedTo.MinimumWidth = 120
                                dgtcAssignedTo.FillWeight = 250
                                dgtcAssignedTo.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                noGroupGrid.Columns.AddRange(dgtcProjectName,
                                                   dgtcLanguage,
                                                   dgtcDuration,
                                                   dgtcDueDate,
                                                   dgtcStatus,
                                                   dgtcAssignedTo)

                            Else
                                noGroupGrid.Columns.AddRange(dgtcProjectName,
                                                   dgtcLanguage,
                                                   dgtcDuration,
                                                   dgtcDueDate,
                                                   dgtcStatus)
                            End If
                            flowControls.Add(noGroupGrid)
                            ' Height is set after the grid joins the list, and only to the header
                            ' height, since there are no rows to show.
                            noGroupGrid.Height = noGroupGrid.ColumnHeadersHeight

                        ' The due-date grouping has the same structure as the client grouping,
                        ' keyed by DateTime. Projects are grouped on the exact DueDate value, so
                        ' two dates on the same day with different times become separate groups.
                        ' The newest date comes first.
                        Case GroupByCriteria.DueDate
                            Dim GroupedProjects As IEnumerable(Of IGrouping(Of DateTime, Project)) =
                                projectList.GroupBy(Function(p) p.DueDate).OrderByDescending(Function(g) g.Key)
                            For Each group In GroupedProjects
                                Dim groupKey As DateTime = group.Key
                                Dim groupContainer As New GroupContainerControl(groupKey, userCache, group.ToList, Me.JobListSortBy)
                                flowControls.Add(groupContainer)
                                AddHandler groupContainer.RowDoubleClicked, AddressOf Project_DoubleClick
                                AddHandler groupContainer.RowRightClicked, AddressOf menuScope.ShowProjectMenu
                            Next

                            Dim noGroupGrid As New DataGridView
                            noGroupGrid.Dock = DockStyle.Top
                            noGroupGrid.BackgroundColor = Color.AliceBlue
                            noGroupGrid.ColumnHeadersVisible = True
                            noGroupGrid.RowHeadersVisible = False
                            noGroupGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                            noGroupGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                            noGroupGrid.AllowUserToAddRows = False
                            noGroupGrid.AllowUserToDeleteRows = False
                            noGroupGrid.ReadOnly = True
                            noGroupGrid.Enabled = False
                            noGroupGrid.ScrollBars = ScrollBars.None

                            ' Grouping by date moves Client into the leading column in place of
                            ' Due Date. Duration's weight drops to 125 and, further down, the
                            ' assignee column's drops to 200.
                            Dim dgtcClient As New DataGridViewTextBoxColumn
                            dgtcClient.HeaderText = "Client"
                            dgtcClient.MinimumWidth = 135
                            dgtcClient.FillWeight = 225
                            dgtcClient.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcProjectName As New DataGridViewTextBoxColumn
                            dgtcProjectName.HeaderText = "Project Name"
                            dgtcProjectName.MinimumWidth = 135
                            dgtcProjectName.FillWeight = 225
                            dgtcProjectName.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcLanguage As New DataGridViewTextBoxColumn
                            dgtcLanguage.HeaderText = "Language"
                            dgtcLanguage.MinimumWidth = 25
                            dgtcLanguage.FillWeight = 75
                            dgtcLanguage.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcDuration As New DataGridViewTextBoxColumn
                            dgtcDuration.HeaderText = "Duration"
                            dgtcDuration.MinimumWidth = 30
                            dgtcDuration.FillWeight = 125
                            dgtcDuration.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            Dim dgtcStatus As New DataGridViewTextBoxColumn
                            dgtcStatus.HeaderText = "Status"
                            dgtcStatus.MinimumWidth = 25
                            dgtcStatus.FillWeight = 150
                            dgtcStatus.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

                            ' Here the role-dependent column sets begin with Client. Any column
                            ' added to one branch must be added to the other in the same position.
                            If Me.MyRole = Roles.Admin Or Me.MyRole = Roles.Manager Then
                                Dim dgtcAssignedTo As New DataGridViewTextBoxColumn
                                dgtcAssignedTo.HeaderText = "Assigned To"
                                dgtcAssignedTo.MinimumWidth = 120
                                dgtcAssignedTo.FillWeight = 200
                                dgtcAssignedTo.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                noGroupGrid.Columns.AddRange(dgtcClient,
                                                   dgtcProjectName,
                                                   dgtcLanguage,
                                                   dgtcDuration,
                                                   dgtcStatus,
                                                   dgtcAssignedTo)
                            Else
                                noGroupGrid.Columns.AddRange(dgtcClient,
                                                   dgtcProjectName,
                                                   dgtcLanguage,
                                                   dgtcDuration,
                                                   dgtcStatus)
                            End If
                            flowControls.Add(noGroupGrid)
                            noGroupGrid.Height = noGroupGrid.ColumnHeadersHeight
                    End Select
            End Select
        End If

        ' Layout is suspended while the old contents are removed and the new panel is added, so
        ' the page recalculates its layout only once, at ResumeLayout.
        ntp.SuspendLayout()

        ' The panel starts hidden and is filled while invisible. AutoScroll lets long job lists
        ' scroll inside the tab.
        Dim panelJobList As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .Padding = New Padding(0),
            .Visible = False
            }

        ' Order matters here: the controls are added in list order, which with top docking
        ' determines the visual stacking described above.
        For Each ctrl In flowControls
            panelJobList.Controls.Add(ctrl)
        Next

        ' Controls.Clear only detaches controls and does not dispose them, so the old children are
        ' passed to DisposeChildControls before the collection is cleared.
        DisposeChildControls(ntp)
        ntp.Controls.Clear()
        ntp.Controls.Add(panelJobList)
        ' The panel is shown only once it is the page's sole child, so the user never sees a
        ' partly filled list.
        panelJobList.Visible = True

        ntp.ResumeLayout()
        ' The same instance that came in is returned, now holding only the new job-list panel.
        Return ntp
    End Function

End Class
End Namespace
