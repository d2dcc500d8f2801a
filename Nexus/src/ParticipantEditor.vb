' Edits a project's participant list in memory, with a ListBox of participants on the left and a
' field editor on the right that writes into whichever participant is selected. On load, the
' project's participants are deep-copied into an original snapshot and a second copy becomes the
' bindable working list. Add, remove, move and import each renumber Order by list position and
' mark the form dirty; the dirty flag drives the status label and the close confirmation.
' Programmatic fills of the editor raise _suppressEditorEvents so they are not counted as user
' edits. Import sends pasted text to a chat-completion endpoint with up to three stricter prompts,
' validates the JSON reply, shows a preview, and on acceptance replaces the working list; Save
' requires a name on every participant before handing the list to the save routine and closing
' with OK.
Imports System.ComponentModel
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Nexus
Partial Public Class ParticipantEditor
    Inherits Form

    ''' <summary>
    ''' Identifier handed to ServerSaveParticipants when the user saves.
    ''' </summary>
    Private ReadOnly _hearingId As String
    ''' <summary>
    ''' Snapshot of the project's participants taken in Load; it is cloned, so edits to the working
    ''' list don't reach it or the project.
    ''' </summary>
    Private _original As List(Of Participant) = New List(Of Participant)()
    ''' <summary>
    ''' List bound to lst; each element is its own clone, and ResetItem on it makes the ListBox
    ''' redraw one row.
    ''' </summary>
    Private _working As BindingList(Of Participant) = New BindingList(Of Participant)()
    ''' <summary>
    ''' Set by every edit or structural change and cleared only on load and on a successful save;
    ''' UpdateDirtyUi and FormClosing read it.
    ''' </summary>
    Private _isDirty As Boolean = False

    ' Public output for the caller
    Public ReadOnly Property WorkingParticipants As List(Of Participant)
        Get
            ' ToList builds a new list but holds the same Participant instances as the working
            ' list.
            Return _working.ToList()
        End Get
    End Property
    ''' <summary>
    ''' Only read here, in Load, as the source of the participants; nothing in this form writes back
    ''' to it.
    ''' </summary>
    Private _project As Project
    ''' <summary>
    ''' While True, AnyEditorChanged ignores field events; LoadEditorFrom, ClearEditor and
    ''' RefreshCategorySuggestions raise it around their changes.
    ''' </summary>
    Private _suppressEditorEvents As Boolean = False

    ''' <summary>
    ''' The controls are built here so they exist before Load fills them; the data itself arrives in
    ''' ParticipantEditor_Load.
    ''' </summary>
    Public Sub New(project As Project)
        _project = project
        BuildUi()
        AddHandler Me.Load, AddressOf ParticipantEditor_Load
        AddHandler Me.FormClosing, AddressOf ParticipantEditor_FormClosing
    End Sub

    Private Sub BuildUi()
        Text = "Manage Participants"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(860, 520)
        Size = New Size(980, 620)

        ' Both minimums start at 0 because SplitContainer rejects minimums that don't fit its
        ' current width; the real minimums are set in the Shown handler, once the form has its
        ' final size.
        split = New SplitContainer With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .Panel1MinSize = 0,
            .Panel2MinSize = 0
        }

        Dim leftTop = New Panel With {.Dock = DockStyle.Top, .Height = 40}
        btnAdd = New Button With {.Text = "Add", .Left = 8, .Top = 8, .Width = 60}
        btnRemove = New Button With {.Text = "Remove", .Left = 76, .Top = 8, .Width = 60}
        btnUp = New Button With {.Text = "Up", .Left = 142, .Top = 8, .Width = 60}
        btnDown = New Button With {.Text = "Down", .Left = 210, .Top = 8, .Width = 60}
        btnImport = New Button With {.Text = "Import", .Left = 278, .Top = 8, .Width = 60}

        leftTop.Controls.AddRange({btnAdd, btnRemove, btnUp, btnDown, btnImport})

        lst = New ListBox With {.Dock = DockStyle.Fill}

        split.Panel1.Controls.Add(lst)
        ' Docking is laid out from the last control added to the first, so leftTop takes the top
        ' 40px strip and the list fills what remains.
        split.Panel1.Controls.Add(leftTop)

        ' Right editor panel
        Dim rightGrid = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 10,
            .Padding = New Padding(10)
        }
        rightGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        rightGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Rows 0-5 hold the single-line fields at 28px, row 6 the 80px notes box, row 7 the flags,
        ' row 8 takes all spare height, and row 9 holds the 44px save bar at the bottom.
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 80))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        rightGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

        Me.SuspendLayout()

        txtName = New TextBox With {.Dock = DockStyle.Fill}
        ' DropDown style lets the user type a category that is not among the suggestions.
        cboCategory = New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDown}
        txtParty = New TextBox With {.Dock = DockStyle.Fill}
        txtRole = New TextBox With {.Dock = DockStyle.Fill}
        txtTitle = New TextBox With {.Dock = DockStyle.Fill}
        txtFirm = New TextBox With {.Dock = DockStyle.Fill}
        txtNotes = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}

        Me.ResumeLayout(True)

        chkActive = New CheckBox With {.Text = "Active", .AutoSize = True}
        chkAppeared = New CheckBox With {.Text = "Appeared", .AutoSize = True}

        rightGrid.Controls.Add(New Label With {.Text = "Name", .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        rightGrid.Controls.Add(txtName, 1, 0)

        rightGrid.Controls.Add(New Label With {.Text = "Category", .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
        rightGrid.Controls.Add(cboCategory, 1, 1)

        rightGrid.Controls.Add(New Label With {.Text = "Party", .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        rightGrid.Controls.Add(txtParty, 1, 2)

        rightGrid.Controls.Add(New Label With {.Text = "Role", .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
        rightGrid.Controls.Add(txtRole, 1, 3)

        rightGrid.Controls.Add(New Label With {.Text = "Title", .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}, 0, 4)
        rightGrid.Controls.Add(txtTitle, 1, 4)

        rightGrid.Controls.Add(New Label With {.Text = "Firm", .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}, 0, 5)
        rightGrid.Controls.Add(txtFirm, 1, 5)

        rightGrid.Controls.Add(New Label With {.Text = "Notes", .AutoSize = True, .TextAlign = ContentAlignment.TopLeft}, 0, 6)
        rightGrid.Controls.Add(txtNotes, 1, 6)

        Dim flagsRow = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        flagsRow.Controls.AddRange({chkActive, chkAppeared})

        rightGrid.Controls.Add(New Label With {.Text = "Flags", .AutoSize = True, .TextAlign = ContentAlignment.MiddleLeft}, 0, 7)
        rightGrid.Controls.Add(flagsRow, 1, 7)

        Dim saveRow = New Panel With {.Dock = DockStyle.Fill}
        lblStatus = New Label With {.Text = "Changes are not saved until you click Save.", .AutoSize = True, .Left = 0, .Top = 12}

        btnSave = New Button With {.Text = "Save", .Width = 90, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Width = 90, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}

        btnCancel.Top = 8
        btnSave.Top = 8

        ' Right-aligns the buttons whenever the bar resizes: at a width of 400, Cancel.Left = 400
        ' - 90 = 310 and Save.Left = 310 - 8 - 90 = 212.
        AddHandler saveRow.Resize, Sub()
                                       btnCancel.Left = saveRow.ClientSize.Width - btnCancel.Width
                                       btnSave.Left = btnCancel.Left - 8 - btnSave.Width
                                   End Sub

        saveRow.Controls.Add(lblStatus)
        saveRow.Controls.Add(btnSave)
        saveRow.Controls.Add(btnCancel)

        ' Row 8 stays empty as a spacer, so the save bar spans both columns in the last row.
        rightGrid.Controls.Add(saveRow, 0, 9)
        rightGrid.SetColumnSpan(saveRow, 2)

        split.Panel2.Controls.Add(rightGrid)

        Controls.Add(split)

        ' The working list is still empty here, so only the canonical categories are offered until
        ' Load repopulates them.
        PopulateCategorySuggestions()

        ' Wire events
        AddHandler btnAdd.Click, AddressOf btnAdd_Click
        AddHandler btnRemove.Click, AddressOf btnRemove_Click
        AddHandler btnUp.Click, AddressOf btnUp_Click
        AddHandler btnDown.Click, AddressOf btnDown_Click
        AddHandler btnImport.Click, AddressOf btnImport_Click

        AddHandler lst.SelectedIndexChanged, AddressOf lst_SelectedIndexChanged

        ' Editor field change wiring
        AddHandler txtName.TextChanged, AddressOf AnyEditorChanged
        ' AnyEditorChanged does not copy the category, so picking from the dropdown only marks the
        ' form dirty; the category reaches the model in cboCategory_Leave.
        AddHandler cboCategory.SelectionChangeCommitted, AddressOf AnyEditorChanged
        AddHandler txtParty.TextChanged, AddressOf AnyEditorChanged
        AddHandler txtRole.TextChanged, AddressOf AnyEditorChanged
        AddHandler txtTitle.TextChanged, AddressOf AnyEditorChanged
        AddHandler txtFirm.TextChanged, AddressOf AnyEditorChanged
        AddHandler txtNotes.TextChanged, AddressOf AnyEditorChanged
        AddHandler chkActive.CheckedChanged, AddressOf AnyEditorChanged
        AddHandler chkAppeared.CheckedChanged, AddressOf AnyEditorChanged

        ' Commit to model on leave/checked click
        AddHandler txtName.Leave, AddressOf EditorField_Leave
        AddHandler cboCategory.Leave, AddressOf cboCategory_Leave
        AddHandler txtParty.Leave, AddressOf EditorField_Leave
        AddHandler txtRole.Leave, AddressOf EditorField_Leave
        AddHandler txtTitle.Leave, AddressOf EditorField_Leave
        AddHandler txtFirm.Leave, AddressOf EditorField_Leave
        AddHandler txtNotes.Leave, AddressOf EditorField_Leave
        ' The checkboxes have two handlers, run in the order added: AnyEditorChanged copies the
        ' fields, then EditorField_Leave redraws the row. The second handler is not gated by
        ' _suppressEditorEvents, so programmatic Checked changes also redraw.
        AddHandler chkActive.CheckedChanged, AddressOf EditorField_Leave
        AddHandler chkAppeared.CheckedChanged, AddressOf EditorField_Leave

        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        ' Autocomplete draws from AutoCompleteCustomSource, which PopulateCategorySuggestions
        ' fills alongside Items.
        With cboCategory
            .DropDownStyle = ComboBoxStyle.DropDown
            .AutoCompleteMode = AutoCompleteMode.SuggestAppend
            .AutoCompleteSource = AutoCompleteSource.CustomSource
        End With
        ' The editor stays disabled until a participant is selected.
        SetEditorEnabled(False)
    End Sub

    ''' <summary>
    ''' Starts from the five canonical names and adds each trimmed, non-blank category in the
    ''' working list whose case-insensitive match is not already present, so canonical spelling
    ''' wins. Example: working categories "counsel", "Experts", "experts" add only "Experts", and
    ''' the sorted result is Counsel, Experts, Other, Panel, Staff, Witnesses.
    ''' </summary>
    Private Function GetAllCategorySuggestions() As List(Of String)
        ' Canonical options users expect to always see
        Dim canonical As New List(Of String) From {
            "Panel",
            "Staff",
            "Counsel",
            "Witnesses",
            "Other"
        }

        ' Categories already used in the working list
        Dim existing As IEnumerable(Of String) =
            _working.Select(Function(p) p.Category).
                     Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
                     Select(Function(s) s.Trim()).
                     Distinct(StringComparer.OrdinalIgnoreCase)

        ' Merge canonical + existing, case-insensitive uniqueness
        Dim combined As New List(Of String)(canonical)
        For Each s In existing
            If Not combined.Any(Function(c) String.Equals(c, s, StringComparison.OrdinalIgnoreCase)) Then
                combined.Add(s)
            End If
        Next

        ' Stable, friendly ordering
        Return combined.OrderBy(Function(s) s).ToList()
    End Function

    ''' <summary>
    ''' Remove, Up and Down need a selection, so they follow the editor's state; Add and Import stay
    ''' enabled.
    ''' </summary>
    Private Sub SetEditorEnabled(enabled As Boolean)
        txtName.Enabled = enabled
        cboCategory.Enabled = enabled
        txtParty.Enabled = enabled
        txtRole.Enabled = enabled
        txtTitle.Enabled = enabled
        txtFirm.Enabled = enabled
        txtNotes.Enabled = enabled
        chkActive.Enabled = enabled
        chkAppeared.Enabled = enabled

        btnRemove.Enabled = enabled
        btnUp.Enabled = enabled
        btnDown.Enabled = enabled
    End Sub

    ''' <summary>
    ''' A missing project, metadata or participant list gives an empty editor. Cloning twice leaves
    ''' three independent sets: the project's, _original and _working.
    ''' </summary>
    Private Sub ParticipantEditor_Load(sender As Object, e As EventArgs)

        ' Load participants from Project.metadata.Participants (no server call)
        If _project Is Nothing OrElse _project.metadata Is Nothing Then
            _original = New List(Of Participant)()
        ElseIf _project.metadata.Participants Is Nothing Then
            _original = New List(Of Participant)()
        Else
            _original =
            _project.metadata.Participants.
            Select(Function(p) Clone(p)).
            ToList()
        End If

        _working = New BindingList(Of Participant)(
        _original.Select(Function(p) Clone(p)).ToList()
    )

        ' Order is renumbered from list position, so incoming Order values are replaced by the
        ' sequence the metadata list already has.
        RecomputeOrder()
        PopulateCategorySuggestions()

        ' Clearing DataSource first forces the ListBox to rebind to the new list instance.
        lst.DataSource = Nothing
        lst.DataSource = _working

        If _working.Count > 0 Then lst.SelectedIndex = 0
        ' Whatever the binding and selection steps above triggered, a freshly loaded form starts
        ' clean.
        _isDirty = False
        UpdateDirtyUi()
    End Sub


    ''' <summary>
    ''' Copies the eleven properties one by one; a property left out of this list is dropped from
    ''' both copies, and so from anything saved.
    ''' </summary>
    Private Function Clone(p As Participant) As Participant
        Return New Participant With {
        .Id = p.Id, .Name = p.Name, .Category = p.Category,
        .Party = p.Party, .Role = p.Role, .Title = p.Title, .Firm = p.Firm,
        .Notes = p.Notes, .Order = p.Order, .IsActive = p.IsActive, .Appeared = p.Appeared
    }
    End Function

    ''' <summary>
    ''' Rebuilding Items can disturb the combo's text, so the typed text and caret position are
    ''' captured first and restored afterwards.
    ''' </summary>
    Private Sub PopulateCategorySuggestions()
        Dim suggestions = GetAllCategorySuggestions()

        ' Preserve current text
        Dim current = cboCategory.Text
        Dim selStart = cboCategory.SelectionStart

        cboCategory.BeginUpdate()
        cboCategory.Items.Clear()
        cboCategory.Items.AddRange(suggestions.ToArray())

        ' AutoComplete uses a separate source
        cboCategory.AutoCompleteCustomSource.Clear()
        cboCategory.AutoCompleteCustomSource.AddRange(suggestions.ToArray())

        ' Restore the previous text and caret
        cboCategory.Text = current
        ' Clamps the caret to the restored text: a caret at 7 with the text "Staff" goes to 5.
        cboCategory.SelectionStart = Math.Min(selStart, cboCategory.Text.Length)
        cboCategory.EndUpdate()
    End Sub

    ''' <summary>
    ''' Example: "  Counsel " becomes "Counsel", and a blank or whitespace-only input becomes
    ''' "Other".
    ''' </summary>
    Private Function NormalizeCategory(input As String) As String
        If String.IsNullOrWhiteSpace(input) Then Return "Other"
        Return input.Trim()
    End Function

    ''' <summary>
    ''' Exits at once if the flag is already raised, so it never lowers a flag that an outer caller
    ''' still holds.
    ''' </summary>
    Private Sub RefreshCategorySuggestions()
        If _suppressEditorEvents Then Exit Sub

        Try
            _suppressEditorEvents = True
            PopulateCategorySuggestions()
        Finally
            _suppressEditorEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Makes Order equal the index: after the third of three items moves up, the stored orders 0,
    ''' 2, 1 become 0, 1, 2 by position.
    ''' </summary>
    Private Sub RecomputeOrder()
        For i = 0 To _working.Count - 1
            _working(i).Order = i
        Next
    End Sub

    ''' <summary>
    ''' With no selection the editor is blanked and disabled; otherwise it is enabled and filled
    ''' from the selected participant.
    ''' </summary>
    Private Sub lst_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim p = TryGetSelected()
        If p Is Nothing Then
            ClearEditor()
            SetEditorEnabled(False)
            Exit Sub
        End If
        SetEditorEnabled(True)
        LoadEditorFrom(p)
    End Sub


    ''' <summary>
    ''' Returns Nothing when nothing is selected or the item is not a Participant.
    ''' </summary>
    Private Function TryGetSelected() As Participant
        Return TryCast(lst.SelectedItem, Participant)
    End Function

    ''' <summary>
    ''' Null strings are shown as empty text. The suppression flag stops the resulting TextChanged
    ''' events from writing trimmed values back and marking the form dirty.
    ''' </summary>
    Private Sub LoadEditorFrom(p As Participant)
        _suppressEditorEvents = True
        Try
            txtName.Text = If(p.Name, "")
            cboCategory.Text = If(p.Category, "")
            txtParty.Text = If(p.Party, "")
            txtRole.Text = If(p.Role, "")
            txtTitle.Text = If(p.Title, "")
            txtFirm.Text = If(p.Firm, "")
            txtNotes.Text = If(p.Notes, "")
            chkActive.Checked = p.IsActive
            chkAppeared.Checked = p.Appeared
        Finally
            _suppressEditorEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' Both checkboxes reset to True, matching the defaults btnAdd gives a new participant.
    ''' </summary>
    Private Sub ClearEditor()
        _suppressEditorEvents = True
        Try
            txtName.Text = ""
            cboCategory.Text = ""
            txtParty.Text = ""
            txtRole.Text = ""
            txtTitle.Text = ""
            txtFirm.Text = ""
            txtNotes.Text = ""
            chkActive.Checked = True
            chkAppeared.Checked = True
        Finally
            _suppressEditorEvents = False
        End Try
    End Sub

    ''' <summary>
    ''' A blank category becomes "Other". The comparison ignores case, so retyping "counsel" as
    ''' "Counsel" is not written. A real change also rebuilds the suggestions so the new category is
    ''' offered, and redraws the row.
    ''' </summary>
    Private Sub cboCategory_Leave(sender As Object, e As EventArgs)
        Dim p = TryGetSelected()
        If p Is Nothing Then Exit Sub

        Dim newCat = cboCategory.Text.Trim()
        If String.IsNullOrWhiteSpace(newCat) Then newCat = "Other"

        If Not String.Equals(p.Category, newCat, StringComparison.OrdinalIgnoreCase) Then
            p.Category = newCat
            _isDirty = True
            UpdateDirtyUi()
            PopulateCategorySuggestions()
            RefreshSelectedListItem()
        End If
    End Sub

    Private Sub RefreshSelectedListItem()
        If lst Is Nothing OrElse _working Is Nothing Then Exit Sub
        Dim idx = lst.SelectedIndex
        ' The bounds check keeps ResetItem inside the list; if it still throws, the catch falls
        ' back to repainting the whole ListBox.
        If idx >= 0 AndAlso idx < _working.Count Then
            Try
                ' Ask the BindingList to reset the item
                _working.ResetItem(idx)
            Catch
                ' Fall back to repainting the list
                lst.Refresh()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies every field except Category into the selected participant on each keystroke or check.
    ''' Text fields are trimmed but Notes keeps its whitespace and line breaks. Any event marks the
    ''' form dirty, even when the value is unchanged.
    ''' </summary>
    Private Sub AnyEditorChanged(sender As Object, e As EventArgs)
        If _suppressEditorEvents Then Exit Sub

        Dim p = TryGetSelected()
        If p Is Nothing Then Exit Sub

        p.Name = txtName.Text.Trim()
        p.Party = txtParty.Text.Trim()
        p.Role = txtRole.Text.Trim()
        p.Title = txtTitle.Text.Trim()
        p.Firm = txtFirm.Text.Trim()
        p.Notes = txtNotes.Text
        p.IsActive = chkActive.Checked
        p.Appeared = chkAppeared.Checked

        _isDirty = True
        UpdateDirtyUi()
    End Sub

    ''' <summary>
    ''' Only redraws the selected row; the model values were already copied by AnyEditorChanged.
    ''' </summary>
    Private Sub EditorField_Leave(sender As Object, e As EventArgs)
        ' Commit to model (already updated by AnyEditorChanged) and refresh row display
        Dim idx = lst.SelectedIndex
        If idx >= 0 Then _working.ResetItem(idx)
    End Sub

    Private Sub UpdateDirtyUi()
        If _isDirty Then
            lblStatus.Text = "Unsaved changes."
        Else
            lblStatus.Text = "Changes are not saved until you click Save."
        End If
    End Sub

    ''' <summary>
    ''' The new participant gets a fresh GUID, empty text fields and both flags True; its Order is
    ''' renumbered anyway by RecomputeOrder.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs)
        Dim p = New Participant With {
        .Id = Guid.NewGuid().ToString(),
        .Name = "",
        .Category = "",
        .Party = "",
        .Role = "",
        .Title = "",
        .Firm = "",
        .Notes = "",
        .Order = _working.Count,
        .IsActive = True,
        .Appeared = True
    }
        _working.Add(p)
        RecomputeOrder()
        _isDirty = True
        UpdateDirtyUi()
        RefreshCategorySuggestions()
        ' Selecting the new last row fills the editor through lst_SelectedIndexChanged, and the
        ' focus then moves to Name for typing.
        lst.SelectedIndex = _working.Count - 1
        txtName.Focus()
    End Sub

    ''' <summary>
    ''' Asks for confirmation first and shows "(unnamed)" when the name is blank; answering No
    ''' changes nothing.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As EventArgs)
        Dim p = TryGetSelected()
        If p Is Nothing Then Exit Sub

        Dim nm = If(String.IsNullOrWhiteSpace(p.Name), "(unnamed)", p.Name)
        If MessageBox.Show($"Remove participant '{nm}'?", "Confirm",
                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Exit Sub

        ' The index is captured before removal so the selection can stay near the same position.
        Dim idx = lst.SelectedIndex
        _working.Remove(p)
        RecomputeOrder()
        _isDirty = True
        UpdateDirtyUi()
        RefreshCategorySuggestions()

        If _working.Count = 0 Then
            ClearEditor()
            SetEditorEnabled(False)
        Else
            ' Clamps the old index into the shorter list: removing index 2 of three selects index
            ' 1, while removing index 1 keeps index 1, which is now the following item.
            lst.SelectedIndex = Math.Max(0, Math.Min(idx, _working.Count - 1))
        End If
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs)
        MoveSelected(-1)
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs)
        MoveSelected(+1)
    End Sub

    ''' <summary>
    ''' Delta is -1 for Up and +1 for Down; a target outside the list, such as Up on the first row,
    ''' does nothing. Moving index 2 up removes it and re-inserts it at 1.
    ''' </summary>
    Private Sub MoveSelected(delta As Integer)
        Dim idx = lst.SelectedIndex
        If idx < 0 Then Exit Sub
        Dim newIdx = idx + delta
        If newIdx < 0 OrElse newIdx >= _working.Count Then Exit Sub

        Dim item = _working(idx)
        _working.RemoveAt(idx)
        _working.Insert(newIdx, item)
        RecomputeOrder()
        _isDirty = True
        UpdateDirtyUi()
        ' RemoveAt and Insert disturb the ListBox selection, so the moved item is reselected
        ' explicitly.
        lst.SelectedIndex = newIdx
    End Sub

    ''' <summary>
    ''' Stops at the first participant with a blank name, and nothing is saved. Order is renumbered
    ''' just before the list is sent.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        For Each p In _working
            If String.IsNullOrWhiteSpace(p.Name) Then
                MessageBox.Show("Each participant must have a Name before saving.", "Validation",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Next
        RecomputeOrder()
        Dim ok = ServerSaveParticipants(_hearingId, _working.ToList())
        If ok Then
            ' Dirty is cleared before Close so FormClosing does not prompt after a successful
            ' save.
            _isDirty = False
            UpdateDirtyUi()
            DialogResult = DialogResult.OK
            Close()
        Else
            MessageBox.Show("Save failed.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Close still goes through FormClosing, so unsaved changes prompt first, and answering No
    ''' keeps the form open.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub


    Private Sub ParticipantEditor_FormClosing(sender As Object, e As FormClosingEventArgs)
        If _isDirty Then
            Dim resp = MessageBox.Show("You have unsaved changes. Close without saving?",
                                   "Unsaved Changes", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            ' Only "No" cancels the close; "Yes" discards the working list.
            If resp = DialogResult.No Then e.Cancel = True
        End If
    End Sub

    Private Function ServerGetParticipants(hearingId As String) As List(Of Participant)
        Return New List(Of Participant)()
    End Function

    Private Function ServerSaveParticipants(hearingId As String, participants As List(Of Participant)) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs once the form has its real size. Example: a split width of 700 gives desired = 245,
    ''' capped at 700 - 420 = 280, then raised to the minimum of 300.
    ''' </summary>
    Private Sub participanteditor_Shown(sender As Object, e As EventArgs) _
    Handles Me.Shown
        ' Pick sane minimum pane widths
        split.Panel1MinSize = 300
        split.Panel2MinSize = 420

        ' Give the left pane ~35% width; leave the rest to the right
        Dim desired = CInt(split.Width * 0.35)
        split.SplitterDistance =
        Math.Max(split.Panel1MinSize,
                 Math.Min(desired, split.Width - split.Panel2MinSize))
    End Sub

    ''' <summary>
    ''' Deserialization errors are caught and return False, as do a null result, a missing
    ''' Participants or Warnings array, or any participant lacking an Id or a Name. result may
    ''' already be assigned when False is returned.
    ''' </summary>
    Private Function TryParseImportResult(json As String, ByRef result As ParticipantImportResult) As Boolean
        Try
            result = JsonConvert.DeserializeObject(Of ParticipantImportResult)(json)

            If result Is Nothing Then Return False
            If result.Participants Is Nothing Then Return False
            If result.Warnings Is Nothing Then Return False

            For Each p In result.Participants
                If String.IsNullOrWhiteSpace(p.Id) Then Return False
                If String.IsNullOrWhiteSpace(p.Name) Then Return False
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Groups participants by Category in first-appearance order under an uppercased header (an
    ''' empty line for a null category), one "• Name — Role" line each, with the role part only when
    ''' present, and a blank line after each group. A "Notes" section lists any warnings. Example: a
    ''' "Counsel" category with one participant holding a role gives "COUNSEL", the bullet line for
    ''' that participant, then a blank line.
    ''' </summary>
    Public Function FormatPreview(result As ParticipantImportResult) As String

        Dim sb As New StringBuilder()

        Dim grouped =
        result.Participants.
            GroupBy(Function(p) p.Category)

        For Each g In grouped
            sb.AppendLine(If(g.Key, "").ToUpperInvariant())
            For Each p In g
                Dim line = "• " & p.Name
                If Not String.IsNullOrWhiteSpace(p.Role) Then
                    line &= " — " & p.Role
                End If
                sb.AppendLine(line)
            Next
            sb.AppendLine()
        Next

        If result.Warnings.Any() Then
            sb.AppendLine("Notes")
            For Each w In result.Warnings
                sb.AppendLine("• " & w)
            Next
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds three prompts of rising strictness; each carries the same schema and source text, so
    ''' every attempt is complete on its own.
    ''' </summary>
    Private Function GetPromptEscalationSet(rawText As String) As List(Of String)

        Const schema As String =
    "{
  ""Participants"": [
    {
      ""Id"": ""string"",
      ""Name"": ""string"",
      ""Category"": ""string"",
      ""Party"": ""string"",
      ""Role"": ""string"",
      ""Title"": ""string"",
      ""Firm"": ""String"",
      ""Notes"": ""string"",
      ""IsActive"": true,
      ""Appeared"": true
    }
  ],
  ""Warnings"": [ ""string"" ]
}"

        Const prompt1 As String =
    "You are a data extraction engine.

Your task is to extract hearing participants from the provided text and return VALID JSON that conforms EXACTLY to the provided schema.

GENERAL GUIDANCE:
- Extract only participants who are explicitly identified in the text.
- Populate fields based on what is actually stated, not what is implied.
- Use the Firm field when a law firm or organization is explicitly associated with a participant.
- Prefer accuracy over completeness.

STRUCTURAL REQUIREMENTS:
- Output JSON only. No markdown. No prose.
- All fields must be present for every Participant.
- Use empty strings for unknown or unspecified values.
- Generate a GUID string for each Id.

CONTENT GUIDANCE:
- Preserve Category and Party labels exactly as stated.
- Do not invent participants, roles, firms, or relationships.
- Do not infer a Firm unless it is clearly stated (e.g., 'of', 'from', 'appearing for').
- If multiple firms are mentioned, use the one clearly tied to the participant.

UNCERTAINTY HANDLING:
- If a participant is mentioned but key details are unclear, include them with empty fields and add a Warning.
- If you are unsure whether a person qualifies as a participant, do not include them and add a Warning explaining why.

FAILSAFE:
- If no participants can be confidently extracted, return:
  - an empty Participants array
  - one or more Warnings explaining why."

        Const prompt2 As String =
    "You FAILED to produce valid JSON previously.

THIS RESPONSE MUST:
- Be valid JSON
- Match the schema EXACTLY
- Contain NO explanatory text
- Contain NO markdown
- Contain NO comments

If you are unsure, return empty-but-valid JSON with warnings."

        Const prompt3 As String =
    "RETURN VALID JSON ONLY.

If you cannot comply, return this EXACT structure with warnings explaining failure.

DO NOT explain anything outside JSON."

        Dim header As String =
    $"SCHEMA:
{schema}

SOURCE TEXT:
{rawText}"

        ' The list order is the order in which ImportParticipantsFromText tries the prompts.
        Return New List(Of String) From {
        prompt1 & vbCrLf & vbCrLf & header,
        prompt2 & vbCrLf & vbCrLf & header,
        prompt3 & vbCrLf & vbCrLf & header
    }

    End Function

    ''' <summary>
    ''' Replaces the whole working list; _original is left untouched. The indexed Select writes
    ''' Order onto the caller's objects before cloning them, and RecomputeOrder renumbers the clones
    ''' again.
    ''' </summary>
    Private Sub LoadParticipants(imported As List(Of Participant))
        If imported Is Nothing Then Exit Sub

        ' Replace working set with imported data
        _working = New BindingList(Of Participant)(
        imported.Select(Function(p, i)
                            p.Order = i
                            Return Clone(p)
                        End Function).ToList()
    )

        RecomputeOrder()

        ' Rebind UI
        lst.DataSource = Nothing
        lst.DataSource = _working
        PopulateCategorySuggestions()

        If _working.Count > 0 Then
            lst.SelectedIndex = 0
        Else
            ClearEditor()
            SetEditorEnabled(False)
        End If

        ' Imported data counts as unsaved until the user clicks Save.
        _isDirty = True
        UpdateDirtyUi()
    End Sub

    ''' <summary>
    ''' Sends each prompt as a separate request and returns the first reply that passes
    ''' TryParseImportResult; after three rejected replies it throws. An exception from CallGpt,
    ''' such as an HTTP error, propagates at once without trying the next prompt.
    ''' </summary>
    Public Async Function ImportParticipantsFromText(rawText As String) As Task(Of ParticipantImportResult)
        Dim attempts = GetPromptEscalationSet(rawText)

        For Each prompt In attempts
            Dim json = Await CallGpt(prompt)
            Dim result As ParticipantImportResult = Nothing
            If TryParseImportResult(json, result) Then
                Return result
            End If
        Next

        Throw New Exception("GPT failed to return valid participant JSON.")
    End Function

    ''' <summary>
    ''' Serializes an anonymous object whose lowercase property names become the request's JSON
    ''' keys; temperature 0 asks for the least varied output, and a fixed system message precedes
    ''' the prompt.
    ''' </summary>
    Private Async Function CallGpt(prompt As String) As Task(Of String)

        Dim payload = JsonConvert.SerializeObject(New With {
        .model = "gpt-5.1",
        .temperature = 0,
        .messages = New Object() {
            New With {.role = "system", .content = "You must follow the instructions exactly."},
            New With {.role = "user", .content = prompt}
        }
    })

        ' A new HttpClient per call, disposed when the Using block ends, with a 120-second
        ' timeout; the base URL comes from application settings.
        Using client As New Net.Http.HttpClient()
            client.Timeout = TimeSpan.FromSeconds(120)
            client.DefaultRequestHeaders.Authorization =
            New AuthenticationHeaderValue("Bearer", Form1.OPENAI_API_KEY)

            Dim response = Await client.PostAsync(
            My.Settings.AiApiUrl & "/v1/chat/completions",
            New StringContent(payload, Encoding.UTF8, "application/json")
        )
            ' A non-success status throws here, before the body is read.
            response.EnsureSuccessStatusCode()

            Dim json = Await response.Content.ReadAsStringAsync()
            Dim jObj = JObject.Parse(json)

            ' Returns the text of the first choice's message; a reply without that path raises an
            ' exception to the caller.
            Return jObj("choices")(0)("message")("content").ToString()
        End Using

    End Function


    ''' <summary>
    ''' Runs as an Async Sub event handler; cancelling the text dialog, an empty import or declining
    ''' the preview all leave the working list unchanged.
    ''' </summary>
    Private Async Sub btnImport_Click(sender As Object, e As EventArgs)

        Using dlg As New TextImportDialog("Import Participants")
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim result As New ParticipantImportResult
            Dim previewText As String = ""

            Try
                Me.Cursor = Cursors.WaitCursor
                Using working As New WorkingDialog("Importing participants…")
                    working.Show(Me)
                    ' DoEvents lets the progress dialog paint before the await begins.
                    Application.DoEvents()

                    result = Await ImportParticipantsFromText(dlg.SourceText)
                    previewText = FormatPreview(result)
                End Using

                ' Participants is non-null here because TryParseImportResult rejects a reply
                ' without it.
                If result.Participants.Count = 0 Then
                    MessageBox.Show(
                    "No participants were detected in the source text.",
                    "Nothing to Import",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                )
                    Exit Sub
                End If

                Using preview As New ParticipantImportPreviewDialog(previewText)
                    If preview.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                End Using

                ' Reached only after the preview is accepted.
                LoadParticipants(result.Participants)

            Catch ex As Exception
                MessageBox.Show(
                "Participant import failed." & vbCrLf & vbCrLf & ex.Message,
                "Import Error",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )
            Finally
                ' Runs on every path, including the early Exit Sub exits and errors.
                Me.Cursor = Cursors.Default
            End Try

        End Using

    End Sub

End Class
End Namespace
