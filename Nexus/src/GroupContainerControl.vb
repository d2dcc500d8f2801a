' Shows one group of projects as a panel that holds a header control and a borderless, read-only
' grid with one row per project. Either constructor builds the header and grid, wires the mouse
' handlers and fills the rows. OnCreateControl then sizes the grid to fit all its rows, so the
' panel never scrolls. Double-clicking the header collapses the group to the header height or
' expands it again. A left click on a row raises RowDoubleClicked and a right click raises
' RowRightClicked, each with the row's project id, for the owning form to handle.
Imports Newtonsoft.Json.Linq
Imports Nexus.CompactView

Namespace Nexus
Public Class GroupContainerControl
  Inherits Panel

  ''' <summary>
  ''' Header strip above the grid; its height is added to the grid height to give the panel height.
  ''' </summary>
  Private headerControl As GroupHeaderControl
  ''' <summary>
  ''' Holds one row per project, with the project id kept in a hidden "ProjectId" column that the
  ''' click handlers read.
  ''' </summary>
  Private grid As DataGridView
  Private GroupBy As GroupByCriteria = GroupByCriteria.Client
  Private _IsExpanded As Boolean = True

  ''' <summary>
  ''' Raised on every left-button release over a row, not only on a double click.
  ''' </summary>
  Public Event RowDoubleClicked(projectId As Integer)
  Public Event RowRightClicked(projectId As Integer)

  ''' <summary>
  ''' Setting this only shows or hides the grid; unlike the header double-click, it does not
  ''' recompute the panel height.
  ''' </summary>
  Public Property IsExpanded As Boolean
    Get
      Return _IsExpanded
    End Get
    Set(value As Boolean)
      _IsExpanded = value
      grid.Visible = IsExpanded
    End Set
  End Property

  ''' <summary>
  ''' Builds a group keyed by a date; rows and columns are added only when GroupedBy is DueDate,
  ''' otherwise the grid stays empty.
  ''' </summary>
  Public Sub New(GroupKey As Date, users As List(Of User), projects As List(Of Project), GroupedBy As GroupByCriteria)

    ' Docked to the top with AutoSize off, so the height set later from the rows decides how much
    ' room the group takes in its parent.
    Me.BorderStyle = BorderStyle.None
    Me.Dock = DockStyle.Top
    Me.AutoScroll = False
    Me.AutoSize = False

    headerControl = New GroupHeaderControl(GroupKey, GroupedBy)

    ' The lambda reads grid only when the event fires, so creating grid after this AddHandler
    ' works.
    AddHandler headerControl.DoubleClick,
      Sub(s, e)
        ' Collapsing sets the grid height to 0, so the panel shrinks to exactly the header height.
        If grid.Visible Then
          grid.Visible = False
          grid.Height = 0
          Me.Height = headerControl.Height + grid.Height

          Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
          Me.PerformLayout()


        Else
          ' Expanding recomputes the height from the current rows, in the same way as
          ' OnCreateControl, so rows added or resized since then are counted.
          grid.Visible = True
          Dim totalHeight = 0

          For Each row As DataGridViewRow In grid.Rows
            totalHeight += row.Height
          Next

          ' The extra 3 pixels keep the last row from being clipped; for example, 4 rows of 22
          ' give a grid 91 pixels high.
          totalHeight += 3
          grid.Height = totalHeight
          Me.Height = headerControl.Height + grid.Height
          Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
          Me.PerformLayout()
        End If
      End Sub

    grid = New DataGridView()
    grid.Dock = DockStyle.Fill
    grid.AutoSize = False
    grid.MinimumSize = New Size(1, 1)
    grid.MaximumSize = New Size(Integer.MaxValue, Integer.MaxValue)
    ' Fill mode splits the width by FillWeight, with MinimumWidth as a floor; ScrollBars None
    ' means any rows that do not fit are cut off instead of scrolled.
    grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
    grid.ScrollBars = ScrollBars.None
    grid.RowHeadersVisible = False
    grid.ColumnHeadersVisible = False
    grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    grid.ReadOnly = True
    grid.AllowUserToAddRows = False
    ' Making the selection colors equal to the normal colors, together with the handlers below,
    ' keeps selection from ever showing.
    grid.DefaultCellStyle.SelectionBackColor = grid.DefaultCellStyle.BackColor
    grid.DefaultCellStyle.SelectionForeColor = grid.DefaultCellStyle.ForeColor
    grid.AllowUserToAddRows = False

    AddHandler grid.CellStateChanged,
      Sub(s As Object, e As DataGridViewCellStateChangedEventArgs)
        ' Whenever a real cell becomes selected, the current cell is dropped, so no focus box is
        ' left on the row.
        If e.Cell.RowIndex >= 0 AndAlso e.Cell.ColumnIndex >= 0 AndAlso e.StateChanged = DataGridViewElementStates.Selected Then
          CType(s, DataGridView).CurrentCell = Nothing
        End If
      End Sub

    AddHandler grid.CellMouseEnter,
      Sub(s As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then

          ' Hover uses a darker shade for rows already marked overdue and light gray for the rest,
          ' so the overdue marking can be put back on leave.
          If grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 208, 208) Then
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 224, 176, 176)
          Else
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.LightGray
          End If
        End If
      End Sub

    AddHandler grid.CellMouseLeave,
      Sub(s As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then

          ' Restores the overdue color only when the row holds the overdue hover shade; any other
          ' row goes back to white, not to its earlier color.
          If grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 224, 176, 176) Then
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 208, 208)
          Else
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.White
          End If
        End If
      End Sub

    AddHandler grid.CellClick,
      Sub(s As Object, e As DataGridViewCellEventArgs)
        grid.ClearSelection()
      End Sub

    AddHandler grid.CellMouseUp,
      Sub(s As Object, e As DataGridViewCellMouseEventArgs)
        ' Left and right buttons are handled separately; any other button reaches only the final
        ' ClearSelection.
        If e.Button = MouseButtons.Left Then
          Dim dgv = CType(s, DataGridView)

          'we get the index of the row that is currently selected
          Dim selectedIndex = dgv.CurrentRow.Index
          If selectedIndex >= 0 Then ' if an actual row was selected
            ' The id comes from the hidden column, so rows are matched to projects by id and not
            ' by display text.
            Dim projectId As Integer = Convert.ToInt32(dgv.Rows(selectedIndex).Cells("ProjectId").Value)
            'if double-clicked or left-clicked, signal to open proj window
            RaiseEvent RowDoubleClicked(projectId)
          End If

          grid.ClearSelection()
        ElseIf e.Button = MouseButtons.Right Then
          'handle picking row and signal
          grid.Rows(e.RowIndex).Selected = True
          Dim rightClickedProjectId As Integer = Convert.ToInt32(grid.Rows(
                                                                 e.RowIndex).Cells("ProjectId").Value)
          RaiseEvent RowRightClicked(rightClickedProjectId)
        End If
        ' Runs for every button, so no row stays selected after a mouse release.
        grid.ClearSelection()
      End Sub

    grid.Columns.Clear()

    ' In a due-date group the client is shown per row instead of the due date, since all rows
    ' share the group's date.
    If GroupedBy = GroupByCriteria.DueDate Then
      Dim projectColumn As New DataGridViewTextBoxColumn()
      projectColumn.Name = "Client"
      projectColumn.HeaderText = "Client"
      projectColumn.MinimumWidth = 135
      ' Visible fill weights add up to 1000 (225+225+75+125+150+200), so the Client column gets
      ' 22.5% of the width until a MinimumWidth takes over.
      projectColumn.FillWeight = 225

      Dim projectNameColumn As New DataGridViewTextBoxColumn()
      projectNameColumn.Name = "ProjectName"
      projectNameColumn.HeaderText = "Project Name"
      projectNameColumn.MinimumWidth = 135
      projectNameColumn.FillWeight = 225

      Dim languageColumn As New DataGridViewTextBoxColumn()
      languageColumn.Name = "Language"
      languageColumn.HeaderText = "Language"
      languageColumn.MinimumWidth = 25
      languageColumn.FillWeight = 75

      Dim durationColumn As New DataGridViewTextBoxColumn()
      durationColumn.Name = "Duration"
      durationColumn.HeaderText = "Duration"
      durationColumn.MinimumWidth = 30
      durationColumn.FillWeight = 125

      Dim statusColumn As New DataGridViewTextBoxColumn()
      statusColumn.Name = "Status"
      statusColumn.HeaderText = "Status"
      statusColumn.MinimumWidth = 25
      statusColumn.FillWeight = 150

      Dim assignedToColumn As New DataGridViewTextBoxColumn()
      assignedToColumn.Name = "AssignedTo"
      assignedToColumn.HeaderText = "Assigned To"
      assignedToColumn.MinimumWidth = 120
      assignedToColumn.FillWeight = 200

      Dim projectIdColumn As New DataGridViewTextBoxColumn()
      projectIdColumn.Name = "ProjectId"
      projectIdColumn.HeaderText = "Project ID"
      ' Hidden, so it takes no width, but it still holds the id that the click handlers read.
      projectIdColumn.Visible = False

      grid.Columns.AddRange(projectColumn, projectNameColumn, languageColumn, durationColumn, statusColumn, assignedToColumn, projectIdColumn)

      For Each proj In projects
        Dim assignedUsersList As String

        ' Convert user IDs to shortcodes
        'user info
        Dim userDictionary As New Dictionary(Of Integer, User)
        For Each appUser In users
          If Not userDictionary.ContainsKey(appUser.userId) Then userDictionary.Add(appUser.userId, appUser)
        Next
        assignedUsersList = ""
        ' Populate row data
        If Form1.MyRole = Form1.Roles.Manager Or Form1.MyRole = Form1.Roles.Admin Then
          Dim shortcodes As List(Of String) = New List(Of String)

          ' One assignee is shown by DisplayName. Several are shown by their "shortcode" metadata,
          ' falling back to DisplayName, and joined with ", " (for example "AB, CD"). User ids
          ' missing from users are skipped, so the result can be empty.
          Select Case proj.Users.Count
            Case 0
              assignedUsersList = "Unassigned"
            Case 1
              For Each usr In proj.Users
                Dim shortcode As User = Nothing
                If userDictionary.TryGetValue(usr.UserId, shortcode) Then
                  shortcodes.Add(shortcode.DisplayName)
                End If
              Next
              assignedUsersList = String.Join(", ", shortcodes)
            Case Else
              For Each usr In proj.Users
                Dim shortcode As User = Nothing
                If userDictionary.TryGetValue(usr.UserId, shortcode) Then
                  If shortcode.MetadataDictionary.ContainsKey("shortcode") Then
                    shortcodes.Add(shortcode.MetadataDictionary("shortcode"))
                  Else
                    shortcodes.Add(shortcode.DisplayName)
                  End If
                End If
              Next
              assignedUsersList = String.Join(", ", shortcodes)
          End Select

        End If



        Dim row As New DataGridViewRow()
        ' CreateCells sizes the row to the grid's columns; cells are then addressed by column
        ' name, so the order of AddRange does not matter here.
        row.CreateCells(grid)
        row.Cells(grid.Columns("Client").Index).Value = proj.Client
        row.Cells(grid.Columns("ProjectName").Index).Value = proj.projectName
        row.Cells(grid.Columns("Language").Index).Value = proj.language
        row.Cells(grid.Columns("Duration").Index).Value = proj.Duration
        row.Cells(grid.Columns("Status").Index).Value = proj.Status
        row.Cells(grid.Columns("AssignedTo").Index).Value = assignedUsersList
        row.Cells(grid.Columns("ProjectId").Index).Value = proj.projectId

        ' Set background color for rows with DueDate < current date
        If proj.DueDate.Date < Today Then
          row.DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 208, 208)
        End If

        grid.Rows.Add(row)
      Next

    End If

    ' Grid and header are both added as children only after the rows are filled.
    Me.Controls.Add(grid)
    Me.Controls.Add(headerControl)

  End Sub
  ''' <summary>
  ''' Runs once when the control is first created, after the constructor has added the rows, so each
  ''' row's auto-sized height can be added up here.
  ''' </summary>
  Protected Overrides Sub OnCreateControl()
    MyBase.OnCreateControl()

    ' Calculate the total height required to display all rows
    Dim totalHeight = 0
    For Each row As DataGridViewRow In grid.Rows
      totalHeight += row.Height
    Next

    ' Same 3-pixel margin as the expand path, so a collapse followed by an expand gives back the
    ' same height.
    totalHeight += 3
    grid.Height = totalHeight

    grid.ClearSelection()
    grid.AllowUserToResizeColumns = False
    ' The panel height is the header plus every row, so the group never scrolls on its own.
    Height = headerControl.Height + grid.Height
    AutoSizeMode = AutoSizeMode.GrowAndShrink

  End Sub

  ''' <summary>
  ''' Builds a group keyed by text; rows and columns are added only when GroupedBy is Client,
  ''' otherwise the grid stays empty.
  ''' </summary>
  Public Sub New(groupKey As String, users As List(Of User), projects As List(Of Project), GroupedBy As GroupByCriteria)

    Me.BorderStyle = BorderStyle.None
    Me.Dock = DockStyle.Top
    Me.AutoScroll = False
    Me.AutoSize = False

    ' The header gets the string key; unlike the date constructor, no DoubleClick handler is
    ' attached, so this group cannot be collapsed from its header.
    headerControl = New GroupHeaderControl(groupKey, GroupedBy)

    grid = New DataGridView()
    grid.Dock = DockStyle.Fill
    grid.AutoSize = False
    grid.MinimumSize = New Size(1, 1)
    grid.MaximumSize = New Size(Integer.MaxValue, Integer.MaxValue)
    grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
    grid.ScrollBars = ScrollBars.None
    grid.RowHeadersVisible = False
    grid.ColumnHeadersVisible = False
    grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    grid.ReadOnly = True
    grid.AllowUserToAddRows = False
    grid.DefaultCellStyle.SelectionBackColor = grid.DefaultCellStyle.BackColor
    grid.DefaultCellStyle.SelectionForeColor = grid.DefaultCellStyle.ForeColor
    grid.AllowUserToAddRows = False

    AddHandler grid.CellStateChanged,
      Sub(s As Object, e As DataGridViewCellStateChangedEventArgs)
        ' Same invisible-selection rule as in the date constructor.
        If e.Cell.RowIndex >= 0 AndAlso e.Cell.ColumnIndex >= 0 AndAlso e.StateChanged = DataGridViewElementStates.Selected Then
          CType(s, DataGridView).CurrentCell = Nothing
        End If
      End Sub

    AddHandler grid.CellMouseEnter,
      Sub(s As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then

          ' Same hover shading and restore logic as in the date constructor.
          If grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 208, 208) Then
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 224, 176, 176)
          Else
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.LightGray
          End If
        End If
      End Sub

    AddHandler grid.CellMouseLeave,
      Sub(s As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then

          If grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 224, 176, 176) Then
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 208, 208)
          Else
            grid.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.White
          End If
        End If
      End Sub

    AddHandler grid.CellClick,
      Sub(s As Object, e As DataGridViewCellEventArgs)
        grid.ClearSelection()
      End Sub

    AddHandler grid.CellMouseUp,
      Sub(s As Object, e As DataGridViewCellMouseEventArgs)
        ' Same click handling as in the date constructor: the left button raises RowDoubleClicked
        ' and the right button raises RowRightClicked.
        If e.Button = MouseButtons.Left Then
          Dim dgv = CType(s, DataGridView)

          'we get the index of the row that is currently selected
          Dim selectedIndex = dgv.CurrentRow.Index
          If selectedIndex >= 0 Then ' if an actual row was selected
            Dim projectId As Integer = Convert.ToInt32(dgv.Rows(selectedIndex).Cells("ProjectId").Value)
            'if double-clicked or left-clicked, signal to open proj window
            RaiseEvent RowDoubleClicked(projectId)
          End If

          grid.ClearSelection()
        ElseIf e.Button = MouseButtons.Right Then
          'handle picking row and signal
          grid.Rows(e.RowIndex).Selected = True
          Dim rightClickedProjectId As Integer = Convert.ToInt32(grid.Rows(e.RowIndex).Cells("ProjectId").Value)

          RaiseEvent RowRightClicked(rightClickedProjectId)
        End If
        grid.ClearSelection()
      End Sub
    grid.Columns.Clear()

    ' A client group shows a due-date column instead of the client, since all rows share the
    ' client.
    If GroupedBy = GroupByCriteria.Client Then
      Dim projectNameColumn As New DataGridViewTextBoxColumn()
      projectNameColumn.Name = "ProjectName"
      projectNameColumn.HeaderText = "Project Name"
      projectNameColumn.MinimumWidth = 135
      projectNameColumn.FillWeight = 225

      Dim languageColumn As New DataGridViewTextBoxColumn()
      languageColumn.Name = "Language"
      languageColumn.HeaderText = "Language"
      languageColumn.MinimumWidth = 25
      languageColumn.FillWeight = 75

      Dim durationColumn As New DataGridViewTextBoxColumn()
      durationColumn.Name = "Duration"
      durationColumn.HeaderText = "Duration"
      durationColumn.MinimumWidth = 30
      durationColumn.FillWeight = 150

      Dim dueDateColumn As New DataGridViewTextBoxColumn()
      dueDateColumn.Name = "DueDate"
      dueDateColumn.HeaderText = "Due Date"
      dueDateColumn.MinimumWidth = 50
      dueDateColumn.FillWeight = 150

      Dim statusColumn As New DataGridViewTextBoxColumn()
      statusColumn.Name = "Status"
      statusColumn.HeaderText = "Status"
      statusColumn.MinimumWidth = 25
      statusColumn.FillWeight = 150

      Dim assignedToColumn As New DataGridViewTextBoxColumn()
      assignedToColumn.Name = "AssignedTo"
      assignedToColumn.HeaderText = "Assigned To"
      assignedToColumn.MinimumWidth = 120
      ' Visible weights again total 1000; when AssignedTo is hidden for other roles they total
      ' 750, so Project Name rises from 22.5% to 30% of the width.
      assignedToColumn.FillWeight = 250
      ' Other roles see no assignee column at all here, matching the empty AssignedTo text they
      ' get below.
      If Form1.MyRole <> Form1.Roles.Admin AndAlso Form1.MyRole <> Form1.Roles.Manager Then
        assignedToColumn.Visible = False
      End If

      Dim projectIdColumn As New DataGridViewTextBoxColumn()
      projectIdColumn.Name = "ProjectId"
      projectIdColumn.HeaderText = "Project ID"
      projectIdColumn.Visible = False

      grid.Columns.AddRange(projectNameColumn, languageColumn, durationColumn, dueDateColumn, statusColumn, assignedToColumn, projectIdColumn)


      For Each proj In projects

        Dim dueDateInTime As String
        ' The due-date text follows the form-wide JobListDateFormat setting: the month name and
        ' day, then the year added, then the weekday added as well, or FriendlyDate. Any other
        ' value falls back to the default DateTime.ToString text.
        Select Case Form1.JobListDateFormat
          Case Form1.DateDisplayFormats.Short
            dueDateInTime = proj.DueDate.ToString("MMMM d")
          Case Form1.DateDisplayFormats.Standard
            dueDateInTime = proj.DueDate.ToString("MMMM d, yyyy")
          Case Form1.DateDisplayFormats.Long
            dueDateInTime = proj.DueDate.ToString("dddd, MMMM d, yyyy")
          Case Form1.DateDisplayFormats.Friendly
            dueDateInTime = Form1.FriendlyDate(proj.DueDate)
          Case Else
            dueDateInTime = proj.DueDate.ToString()
        End Select

        'user info
        Dim userDictionary As New Dictionary(Of Integer, User)
        For Each appUser In users
          If Not userDictionary.ContainsKey(appUser.userId) Then userDictionary.Add(appUser.userId, appUser)
        Next

        Dim assignedUsersList As String = ""
        ' Populate row data
        If Form1.MyRole = Form1.Roles.Manager Or Form1.MyRole = Form1.Roles.Admin Then
          Dim shortcodes As List(Of String) = New List(Of String)

          ' Same assignee rule as in the date constructor: DisplayName for one assignee, shortcode
          ' or DisplayName for several, and "Unassigned" for none.
          Select Case proj.Users.Count
            Case 0
              assignedUsersList = "Unassigned"
            Case 1
              For Each usr In proj.Users
                Dim shortcode As User = Nothing
                If userDictionary.TryGetValue(usr.UserId, shortcode) Then
                  shortcodes.Add(shortcode.DisplayName)
                End If
              Next
              assignedUsersList = String.Join(", ", shortcodes)
            Case Else
              For Each usr In proj.Users
                Dim shortcode As User = Nothing
                If userDictionary.TryGetValue(usr.UserId, shortcode) Then
                  If shortcode.MetadataDictionary.ContainsKey("shortcode") Then
                    shortcodes.Add(shortcode.MetadataDictionary("shortcode"))
                  Else
                    shortcodes.Add(shortcode.DisplayName)
                  End If
                End If
              Next
              assignedUsersList = String.Join(", ", shortcodes)
          End Select

        End If

        Dim row As New DataGridViewRow()
        row.CreateCells(grid)
        row.Cells(grid.Columns("ProjectName").Index).Value = proj.projectName
        row.Cells(grid.Columns("Language").Index).Value = proj.language
        row.Cells(grid.Columns("Duration").Index).Value = proj.Duration
        ' The formatted text is stored, not the date, so the cell value can't be used for date
        ' comparisons; the overdue check below uses proj.DueDate instead.
        row.Cells(grid.Columns("DueDate").Index).Value = dueDateInTime
        row.Cells(grid.Columns("Status").Index).Value = proj.Status
        row.Cells(grid.Columns("AssignedTo").Index).Value = assignedUsersList
        row.Cells(grid.Columns("ProjectId").Index).Value = proj.projectId


        ' Set background color for rows with DueDate < current date
        If proj.DueDate.Date < Today Then
          row.DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 208, 208)
        End If

        grid.Rows.Add(row)
      Next
    End If

    Me.Controls.Add(grid)
    Me.Controls.Add(headerControl)
  End Sub

  ''' <summary>
  ''' Flips _IsExpanded and the grid visibility together, leaving the panel height as it was.
  ''' </summary>
  Private Sub ToggleRowsVisibility(ByVal sender As Object, ByVal e As EventArgs)
    _IsExpanded = Not _IsExpanded
    grid.Visible = _IsExpanded
  End Sub
End Class
End Namespace
