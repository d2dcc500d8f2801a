' Implements a dialog for editing a project's glossary entries, each with a spelling, aliases,
' common misspellings, notes and an active flag. On load it clones the project's entries into a
' bindable working list, so edits touch only those copies until Save hands the working entries
' back to the project metadata or a caller reads ResultGlossary. Selecting an entry fills the
' editor under a suppression flag; text boxes commit on Validated, the check box commits at once,
' and each committed change sets the dirty flag that drives the status label and the close prompt.
' Import sends pasted text through up to three escalating prompts to a chat-completions service
' and appends the first response that parses.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Namespace Nexus
Public Class GlossaryEditor

    ''' <summary>
    ''' May be Nothing; Load and Save both check it and its metadata before reading or writing the
    ''' glossary.
    ''' </summary>
    Private ReadOnly _project As Project
    ''' <summary>
    ''' The glossary the dialog started from; its entries are not edited here, because the working
    ''' list holds clones of them.
    ''' </summary>
    Private _original As List(Of GlossaryEntry)
    ''' <summary>
    ''' Entries the user edits, bound to the list box so adds, removals and moves appear in it
    ''' without manual refreshes.
    ''' </summary>
    Private _working As BindingList(Of GlossaryEntry)

    ''' <summary>
    ''' True once any committed edit, add, remove, move or import has happened since load or save;
    ''' read by UpdateDirtyUi and the close prompt.
    ''' </summary>
    Private _isDirty As Boolean = False
    ''' <summary>
    ''' Set while code fills the editor controls, so their change handlers do not count that fill as
    ''' a user edit.
    ''' </summary>
    Private _suppressEditorEvents As Boolean = False
    Private _loadingSelection As Boolean = False

    Public ReadOnly Property ResultGlossary As List(Of GlossaryEntry)
        Get
            ' Hands out fresh clones, so changes a caller makes to the returned entries do not
            ' reach the working list.
            Return _working.Select(Function(g) Clone(g)).ToList()
        End Get
    End Property

    Public Sub New(project As Project)
        _project = project
        ' Controls must exist before Load binds data to them and selects the first entry.
        BuildUi()
        AddHandler Me.Load, AddressOf GlossaryEditor_Load
        AddHandler Me.FormClosing, AddressOf GlossaryEditor_FormClosing
    End Sub

    Private Sub BuildUi()
        Me.Text = "Manage Glossary"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimumSize = New Size(860, 520)
        Me.Size = New Size(980, 620)

        'split layout
        split = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical
        }
        ' The list side keeps at least 360 pixels so the toolbar's five buttons (the last ends at
        ' 338) stay visible.
        split.Panel1MinSize = 360
        'toolbar (top-left of list)
        Dim tools As New Panel() With {.Dock = DockStyle.Top, .Height = 40}
        btnAdd = New Button() With {.Text = "Add", .Left = 8, .Top = 8, .Width = 60}
        btnRemove = New Button() With {.Text = "Remove", .Left = 76, .Top = 8, .Width = 60}
        btnUp = New Button() With {.Text = "Up", .Left = 142, .Top = 8, .Width = 60}
        btnDown = New Button() With {.Text = "Down", .Left = 210, .Top = 8, .Width = 60}
        btnImport = New Button() With {.Text = "Import", .Left = 278, .Top = 8, .Width = 60}

        tools.Controls.AddRange(New Control() {btnAdd, btnRemove, btnUp, btnDown, btnImport})
        'list (left)
        lst = New ListBox() With {.Dock = DockStyle.Fill}

        ' The fill control is added before the docked toolbar because WinForms docks later-added
        ' controls first, letting the toolbar claim its top strip and the list fill what remains.
        split.Panel1.Controls.Add(lst)
        split.Panel1.Controls.Add(tools)

        'editor (right bottom)
        Dim editorTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(10)
        }
        ' A fixed 140-pixel label column leaves the whole remaining width to the input boxes.
        editorTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))
        editorTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The spelling and flags rows size to their content, while aliases, misspellings and notes
        ' share the leftover height equally.
        editorTable.RowCount = 5
        editorTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        editorTable.RowStyles.Add(New RowStyle(SizeType.Percent, 25))
        editorTable.RowStyles.Add(New RowStyle(SizeType.Percent, 25))
        editorTable.RowStyles.Add(New RowStyle(SizeType.Percent, 25))
        editorTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        txtTerm = New TextBox() With {.Dock = DockStyle.Fill}
        txtAliases = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical
        }
        txtMisspellings = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical
        }
        txtNotes = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical
        }

        chkActive = New CheckBox() With {.Text = "Active", .AutoSize = True}

        editorTable.Controls.Add(New Label() With {.Text = "Spelling"}, 0, 0)
        editorTable.Controls.Add(txtTerm, 1, 0)

        editorTable.Controls.Add(
            New Label() With {
                .Text = "Aliases" & Environment.NewLine & "(one per line)",
                .AutoSize = True
            }, 0, 1)
        editorTable.Controls.Add(txtAliases, 1, 1)

        editorTable.Controls.Add(New Label() With {.Text = "Common misspellings" & Environment.NewLine & "(one per line)", .AutoSize = True}, 0, 2)
        editorTable.Controls.Add(txtMisspellings, 1, 2)

        editorTable.Controls.Add(New Label() With {.Text = "Notes"}, 0, 3)
        editorTable.Controls.Add(txtNotes, 1, 3)

        editorTable.Controls.Add(New Label() With {.Text = "Flags"}, 0, 4)
        editorTable.Controls.Add(chkActive, 1, 4)

        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .Height = 44}
        lblStatus = New Label() With {.Left = 8, .Top = 12, .AutoSize = True}
        btnSave = New Button() With {.Text = "Save", .Width = 90}
        btnCancel = New Button() With {.Text = "Cancel", .Width = 90}

        ' Keeps both buttons right-aligned with 8-pixel gaps; for a client width of 600, Cancel
        ' sits at 502 and Save at 404.
        AddHandler bottom.Resize,
        Sub()
            btnCancel.Left = bottom.ClientSize.Width - btnCancel.Width - 8
            btnSave.Left = btnCancel.Left - btnSave.Width - 8
            btnSave.Top = 8
            btnCancel.Top = 8
        End Sub

        bottom.Controls.AddRange(New Control() {lblStatus, btnSave, btnCancel})

        'compose everything
        split.Panel2.Controls.Add(editorTable)
        ' Same ordering rule as the list side: the bottom bar docks first and the editor table
        ' fills above it.
        split.Panel2.Controls.Add(bottom)
        Me.Controls.Add(split)
        ' Set once the container sits on the form; 360 on the left plus the 410 minimum on the
        ' right fits inside the 980-pixel starting width.
        split.SplitterDistance = 360
        split.Panel2MinSize = 410

        'wire events
        AddHandler btnAdd.Click, AddressOf btnAdd_Click
        AddHandler btnRemove.Click, AddressOf btnRemove_Click
        AddHandler btnUp.Click, AddressOf btnUp_Click
        AddHandler btnDown.Click, AddressOf btnDown_Click
        AddHandler btnImport.Click, AddressOf btnImport_Click

        AddHandler lst.SelectedIndexChanged, AddressOf lst_SelectedIndexChanged

        AddHandler txtTerm.TextChanged, AddressOf txtTerm_TextChanged

        AddHandler txtTerm.Validated, AddressOf txtTerm_Validated
        AddHandler txtAliases.Validated, AddressOf txtAliases_Validated
        AddHandler txtMisspellings.Validated, AddressOf txtMisspellings_Validated
        AddHandler txtNotes.Validated, AddressOf txtNotes_Validated

        AddHandler chkActive.CheckedChanged, AddressOf chkActive_CheckedChanged

        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click

        'initial state
        SetEditorEnabled(False)
        ' With nothing selected yet, the editor starts disabled and the status shows the not-saved
        ' reminder.
        UpdateDirtyUi()
    End Sub

    ''' <summary>
    ''' Add and Import are not touched here, so they stay usable when nothing is selected.
    ''' </summary>
    Private Sub SetEditorEnabled(enabled As Boolean)
        txtTerm.Enabled = enabled
        txtAliases.Enabled = enabled
        txtMisspellings.Enabled = enabled
        txtNotes.Enabled = enabled
        chkActive.Enabled = enabled
        btnRemove.Enabled = enabled
        btnUp.Enabled = enabled
        btnDown.Enabled = enabled
    End Sub

    Private Sub UpdateDirtyUi()
        If _isDirty Then
            lblStatus.Text = "Unsaved changes."
        Else
            lblStatus.Text = "Changes are not saved until you click Save."
        End If
    End Sub

    ''' <summary>
    ''' Runs once the form loads; any missing link among project, metadata and glossary gives an
    ''' empty starting list.
    ''' </summary>
    Private Sub GlossaryEditor_Load(sender As Object, e As EventArgs)
        If _project Is Nothing OrElse _project.metadata Is Nothing OrElse _project.metadata.Glossary Is Nothing Then
            _original = New List(Of GlossaryEntry)()
        Else
            _original = _project.metadata.Glossary
        End If

        ' Working entries are clones, so Cancel leaves the project's glossary exactly as it was.
        _working = New BindingList(Of GlossaryEntry)(_original.Select(Function(g) Clone(g)).ToList())
        ' Clearing the source first drops any earlier binding before the new list is attached.
        lst.DataSource = Nothing
        lst.DataSource = _working
        lst.DisplayMember = "Canonical"

        ' Setting the index raises SelectedIndexChanged, which fills the editor with the first
        ' entry.
        If _working.Count > 0 Then lst.SelectedIndex = 0

        ' Reset after selection so nothing done while loading leaves the dialog marked dirty.
        _isDirty = False
        UpdateDirtyUi()
    End Sub

    ''' <summary>
    ''' Copies the alias and misspelling lists into new lists so editing one copy never changes the
    ''' other; the List constructor throws on Nothing, so both lists must be set on the source
    ''' entry.
    ''' </summary>
    Private Function Clone(g As GlossaryEntry) As GlossaryEntry
        Return New GlossaryEntry With {
            .Canonical = g.Canonical,
            .Aliases = New List(Of String)(g.Aliases),
            .CommonMisspellings = New List(Of String)(g.CommonMisspellings),
            .Notes = g.Notes,
            .Active = g.Active
        }
    End Function

    ''' <summary>
    ''' A cleared selection, such as after the last removal, disables the editor instead of loading
    ''' it.
    ''' </summary>
    Private Sub lst_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim selected = TryCast(lst.SelectedItem, GlossaryEntry)
        If selected Is Nothing Then
            SetEditorEnabled(False)
            Return
        End If

        ' Try/Finally clears the flag even if loading throws, so later user edits are never
        ' silently ignored.
        _suppressEditorEvents = True
        Try
            LoadEditorFrom(selected)
        Finally
            _suppressEditorEvents = False
        End Try

        SetEditorEnabled(True)
    End Sub

    ''' <summary>
    ''' Lists are joined one item per line, the inverse of the line splitting in the Validated
    ''' handlers.
    ''' </summary>
    Private Sub LoadEditorFrom(g As GlossaryEntry)
        txtTerm.Text = g.Canonical
        txtNotes.Text = g.Notes
        txtAliases.Text = String.Join(Environment.NewLine, g.Aliases)
        txtMisspellings.Text = String.Join(Environment.NewLine, g.CommonMisspellings)
        chkActive.Checked = g.Active
    End Sub

    ''' <summary>
    ''' Active is reset to checked, matching the default the import prompt asks for; the suppression
    ''' flag keeps CheckedChanged from marking the dialog dirty.
    ''' </summary>
    Private Sub ClearEditor()
        _suppressEditorEvents = True
        txtTerm.Clear()
        txtAliases.Clear()
        txtMisspellings.Clear()
        txtNotes.Clear()
        chkActive.Checked = True
        _suppressEditorEvents = False
    End Sub

    ''' <summary>
    ''' Appends a blank entry and selects it so the editor loads it; Save refuses to finish until
    ''' its spelling is filled in.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs)
        Dim newEntry As New GlossaryEntry()
        _working.Add(newEntry)
        lst.SelectedItem = newEntry
        txtTerm.Focus()

        _isDirty = True
        UpdateDirtyUi()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs)
        Dim selected = TryCast(lst.SelectedItem, GlossaryEntry)
        If selected Is Nothing Then Return

        If MessageBox.Show($"Remove glossary term '{selected.Canonical}'?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If

        ' The index is captured before removal so a nearby item can be reselected; removing index
        ' 2 of 3 entries leaves 2, and Math.Min picks index 1.
        Dim idx = lst.SelectedIndex
        _working.Remove(selected)

        _isDirty = True
        UpdateDirtyUi()

        If _working.Count > 0 Then
            lst.SelectedIndex = Math.Min(idx, _working.Count - 1)
        Else
            ClearEditor()
            SetEditorEnabled(False)
        End If
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs)
        MoveSelected(-1)
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs)
        MoveSelected(+1)
    End Sub

    ''' <summary>
    ''' Fires for every close path, including Cancel and the title bar; answering No keeps the
    ''' dialog open with its edits.
    ''' </summary>
    Private Sub GlossaryEditor_FormClosing(sender As Object, e As FormClosingEventArgs)
        If _isDirty Then
            Dim result = MessageBox.Show(
                "You have unsaved changes. Close without saving?",
                "Unsaved Changes",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Warning
            )

            If result = DialogResult.No Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removing and reinserting swaps neighbours; with i = 1 and delta +1, the item leaves index 1
    ''' and returns at index 2, and moves past either end are ignored.
    ''' </summary>
    Private Sub MoveSelected(delta As Integer)
        Dim i = lst.SelectedIndex
        If i < 0 Then Return

        Dim j = i + delta
        If j < 0 OrElse j >= _working.Count Then Return

        Dim item = _working(i)
        _working.RemoveAt(i)
        _working.Insert(j, item)

        _isDirty = True
        UpdateDirtyUi()

        ' Reselecting the moved item keeps Up and Down acting on the same entry.
        lst.SelectedIndex = j
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        'validate: Term required
        For Each g In _working
            ' Clicking Save moves focus off the editor, so the focused box's Validated handler has
            ' already committed its text before this check runs.
            If String.IsNullOrWhiteSpace(g.Canonical) Then
                MessageBox.Show("Each glossary entry must have a Term.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        Next

        'persist back to project metadata when present; otherwise callers read ResultGlossary
        If _project IsNot Nothing AndAlso _project.metadata IsNot Nothing Then
            ' The working entries themselves, not further clones, become the project's glossary.
            _project.metadata.Glossary = _working.ToList()
        End If

        'client state complete, not yet saved to disk
        _isDirty = False
        UpdateDirtyUi()
        ' Dirty was cleared just above, so this Close passes FormClosing without the
        ' unsaved-changes prompt.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing this way still goes through FormClosing, which asks first when edits are pending.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only marks the dialog dirty; the trimmed spelling is written to the entry later, on
    ''' Validated.
    ''' </summary>
    Private Sub txtTerm_TextChanged(sender As Object, e As EventArgs)
        If _loadingSelection OrElse _suppressEditorEvents OrElse lst.SelectedItem Is Nothing Then Return
        _isDirty = True
        UpdateDirtyUi()
    End Sub

    ''' <summary>
    ''' Trims and stores the spelling once focus leaves the box; this is the only place the entry's
    ''' Canonical changes.
    ''' </summary>
    Private Sub txtTerm_Validated(sender As Object, e As EventArgs)
        If lst.SelectedItem Is Nothing Then Return
        Dim sel = DirectCast(lst.SelectedItem, GlossaryEntry)
        Dim canonical = txtTerm.Text.Trim()
        If sel.Canonical <> canonical Then
            sel.Canonical = canonical
        End If
    End Sub

    Private Function NormalizeTerm(input As String) As String
        Return If(input, "").Trim()
    End Function

    ''' <summary>
    ''' Unlike the text boxes, the flag is written to the entry on every change rather than on
    ''' Validated.
    ''' </summary>
    Private Sub chkActive_CheckedChanged(sender As Object, e As EventArgs)
        If _loadingSelection OrElse _suppressEditorEvents OrElse lst.SelectedItem Is Nothing Then Return
        Dim sel = DirectCast(lst.SelectedItem, GlossaryEntry)
        sel.Active = chkActive.Checked
        _isDirty = True
        UpdateDirtyUi()
    End Sub

    Private Sub txtAliases_Validated(sender As Object, e As EventArgs)
        If _suppressEditorEvents Then Return

        Dim g = TryCast(lst.SelectedItem, GlossaryEntry)
        If g Is Nothing Then Return

        ' Trims lines, drops blanks and removes case-insensitive duplicates, keeping the first; "
        ' Foo", "foo", "" and "Bar" become "Foo" and "Bar".
        Dim lines =
        txtAliases.Lines _
        .Select(Function(s) s.Trim()) _
        .Where(Function(s) s <> "") _
        .Distinct(StringComparer.OrdinalIgnoreCase) _
        .ToList()

        ' A case-insensitive comparison means an edit that changes only casing counts as no
        ' change, so the stored list keeps its earlier casing.
        If Not g.Aliases.SequenceEqual(lines, StringComparer.OrdinalIgnoreCase) Then
            g.Aliases = lines
            _isDirty = True
            UpdateDirtyUi()
        End If
    End Sub

    Private Sub txtNotes_Validated(sender As Object, e As EventArgs)
        If _suppressEditorEvents Then Return

        Dim sel = TryCast(lst.SelectedItem, GlossaryEntry)
        If sel Is Nothing Then Return

        Dim newVal = txtNotes.Text
        ' VB string comparison treats Nothing and an empty string as equal, so an unset note with
        ' an empty box is not counted as a change.
        If sel.Notes <> newVal Then
            sel.Notes = newVal
            _isDirty = True
            UpdateDirtyUi()
        End If
    End Sub

    Private Sub txtMisspellings_Validated(sender As Object, e As EventArgs)
        If _suppressEditorEvents Then Return

        Dim g = TryCast(lst.SelectedItem, GlossaryEntry)
        If g Is Nothing Then Return

        ' Same cleanup as the aliases: trimmed, non-blank, case-insensitively distinct, in
        ' first-seen order.
        Dim lines =
        txtMisspellings.Lines _
        .Select(Function(s) s.Trim()) _
        .Where(Function(s) s <> "") _
        .Distinct(StringComparer.OrdinalIgnoreCase) _
        .ToList()

        If Not g.CommonMisspellings.SequenceEqual(lines, StringComparer.OrdinalIgnoreCase) Then
            g.CommonMisspellings = lines
            _isDirty = True
            UpdateDirtyUi()
        End If
    End Sub

    ''' <summary>
    ''' Builds three prompts of rising strictness, each followed by the same schema and source text
    ''' so every attempt sees identical input.
    ''' </summary>
    Private Function GetPromptEscalationSet(rawText As String) As List(Of String)
        '
        ' JSON schema
        '
        Dim schemaJson As String =
"{" & vbCrLf &
"  ""Entries"": [" & vbCrLf &
"    {" & vbCrLf &
"      ""Canonical"": ""string""," & vbCrLf &
"      ""Aliases"": [""string""]," & vbCrLf &
"      ""CommonMisspellings"": [ ""string"" ]," & vbCrLf &
"      ""Notes"": ""string""," & vbCrLf &
"      ""Active"": true" & vbCrLf &
"    }" & vbCrLf &
"  ]," & vbCrLf &
"  ""Warnings"": [ ""string"" ]" & vbCrLf &
"}"

        '
        ' LAYER 1 — Normal / authoritative
        '
        Dim promptNormal As String =
"You are assisting a verbatim court transcription system." & vbCrLf &
"" & vbCrLf &
"The source text is a rough, human-written spelling list. It may contain:" & vbCrLf &
"- informal notes" & vbCrLf &
"- parenthetical clarifications" & vbCrLf &
"- negations (e.g., 'not X')" & vbCrLf &
"- short forms, long forms, or alternate spoken names" & vbCrLf &
"- mixed casing, punctuation, or separators" & vbCrLf &
"" & vbCrLf &
"Your task is to convert this into a clean, structured list of authoritative spellings using the provided schema." & vbCrLf &
"" & vbCrLf &
"GUIDING PRINCIPLES:" & vbCrLf &
"" & vbCrLf &
"- Each entry represents a surface form that may be spoken during testimony." & vbCrLf &
"- Canonical is the exact spelling that should appear in the transcript if that form is spoken." & vbCrLf &
"- Aliases are legitimate alternate spoken forms that should be left verbatim if used." & vbCrLf &
"- CommonMisspellings are orthographic errors that should be corrected to Canonical." & vbCrLf &
"- Do not expand abbreviations or collapse short and long forms unless explicitly indicated by the text." & vbCrLf &
"- Distinct spoken forms should remain distinct entries unless the text clearly indicates otherwise." & vbCrLf &
"" & vbCrLf &
"INTERPRETING HUMAN NOTES:" & vbCrLf &
"" & vbCrLf &
"- Parenthetical phrases and inline notes often describe spelling intent." & vbCrLf &
"- Explicit negations such as:" & vbCrLf &
"  '(not X)', '(not X or Y)', '(definitely not X)'" & vbCrLf &
"  usually indicate CommonMisspellings." & vbCrLf &
"- Phrases such as:" & vbCrLf &
"  'aka', 'a.k.a.', 'also called', 'short form'" & vbCrLf &
"  usually indicate Aliases." & vbCrLf &
"- Remove such explanatory notes from Canonical when appropriate." & vbCrLf &
"" & vbCrLf &
"NOTES FIELD:" & vbCrLf &
"" & vbCrLf &
"- Use Notes sparingly." & vbCrLf &
"- Notes should clarify spelling intent only." & vbCrLf &
"- Do not use Notes to explain meaning, background, or significance." & vbCrLf &
"" & vbCrLf &
"OUTPUT REQUIREMENTS:" & vbCrLf &
"" & vbCrLf &
"- Return VALID JSON only." & vbCrLf &
"- Conform EXACTLY to the provided schema." & vbCrLf &
"- All fields must be present for every Entry." & vbCrLf &
"- Use empty strings or empty arrays where appropriate." & vbCrLf &
"- Active should be true unless there is a clear reason otherwise." & vbCrLf &
"" & vbCrLf &
"If the source text is empty or unusable:" & vbCrLf &
"- Return an empty Entries array." & vbCrLf &
"- Include one or more Warnings explaining why."

        '
        ' LAYER 2 — Strict corrective
        '
        Dim promptCorrective As String =
"You FAILED to produce valid JSON previously." & vbCrLf &
"" & vbCrLf &
"THIS RESPONSE MUST:" & vbCrLf &
"- Be valid JSON" & vbCrLf &
"- Match the schema EXACTLY" & vbCrLf &
"- Contain NO explanatory text" & vbCrLf &
"- Contain NO markdown" & vbCrLf &
"- Contain NO comments" & vbCrLf &
"- DO NOT discard any non-empty input lines." & vbCrLf &
"" & vbCrLf &
"If unsure, return empty-but-valid JSON with warnings."

        '
        ' LAYER 3 — Last-ditch, impossible to misread
        '
        Dim promptLastChance As String =
"RETURN VALID JSON ONLY." & vbCrLf &
"" & vbCrLf &
"If you cannot comply, return this EXACT structure with warnings explaining failure." & vbCrLf &
"" & vbCrLf &
"DO NOT explain anything outside JSON."

        '
        ' Combine each layer with the schema + user text
        '
        Dim combinedSuffix As String =
"SCHEMA:" & vbCrLf & schemaJson & vbCrLf & vbCrLf &
"SOURCE TEXT:" & vbCrLf & rawText

        ' Order matters: ImportGlossaryFromText tries these in sequence and stops at the first
        ' response that parses.
        Return New List(Of String) From {
        promptNormal & vbCrLf & vbCrLf & combinedSuffix,
        promptCorrective & vbCrLf & vbCrLf & combinedSuffix,
        promptLastChance & vbCrLf & vbCrLf & combinedSuffix
    }
    End Function

    ''' <summary>
    ''' Returns False instead of throwing, so the caller can move on to the next prompt; result may
    ''' be partly filled even when False is returned.
    ''' </summary>
    Private Function TryParseImportResult(json As String, ByRef result As GlossaryImportResult) As Boolean
        Try
            result = JsonConvert.DeserializeObject(Of GlossaryImportResult)(json)

            If result Is Nothing Then Return False
            If result.Entries Is Nothing Then Return False
            ' Missing top-level arrays reject the whole response, not just the faulty part.
            If result.Warnings Is Nothing Then Return False

            ' One entry with a blank spelling rejects the entire response, since Save would refuse
            ' it anyway.
            For Each entry In result.Entries
                'required fields
                If String.IsNullOrWhiteSpace(entry.Canonical) Then Return False
                'ensure consistent types
                If entry.Aliases Is Nothing Then entry.Aliases = New List(Of String)()
                ' Gives imported lists the same cleanup the editor applies; a null element makes
                ' Trim throw, which the Catch turns into False.
                entry.Aliases = entry.Aliases.Select(Function(s) s.Trim()).
                    Where(Function(s) s <> "").
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    ToList()
                If entry.CommonMisspellings Is Nothing Then entry.CommonMisspellings = New List(Of String)()
                entry.CommonMisspellings = entry.CommonMisspellings.Select(Function(s) s.Trim()).
                    Where(Function(s) s <> "").
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    ToList()
                If Not entry.Active AndAlso entry.Active Then
                    entry.Active = True
                End If
            Next

            Return True
        Catch
            ' Malformed JSON and any exception during normalization end up here as a failed parse.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As an Async Sub, this handler must catch its own errors; anything escaping the Try would
    ''' surface on the UI thread.
    ''' </summary>
    Private Async Sub btnImport_Click(sender As Object, e As EventArgs)
        Using dlg As New TextImportDialog("Import Glossary Terms")
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim result As GlossaryImportResult
            Try
                ' The await returns to the UI thread, so the loop below may touch the bound list
                ' directly.
                result = Await ImportGlossaryFromText(dlg.SourceText)
            Catch ex As Exception
                MessageBox.Show("Import failed: " & ex.Message, "Import", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            'import succeeded here; failures were reported above
            For Each entry In result.Entries
                ' Imported entries are appended after existing ones with no duplicate check, and
                ' the current selection is left alone.
                _working.Add(entry)
            Next

            _isDirty = True
            UpdateDirtyUi()
        End Using
    End Sub

    Public Async Function ImportGlossaryFromText(rawText As String) As Task(Of GlossaryImportResult)
        Dim prompts = GetPromptEscalationSet(rawText)

        For Each prompt In prompts

            ' Network and HTTP errors propagate straight out of this loop instead of moving on to
            ' the next prompt; only unparseable replies cause another attempt.
            Dim responseJson As String = Await CallGpt(prompt)

            Dim parsed As GlossaryImportResult = Nothing

            If TryParseImportResult(responseJson, parsed) Then
                Return parsed
            End If
        Next

        ' Reached only after all three prompts returned replies that failed TryParseImportResult.
        Throw New Exception("GPT failed to return valid glossary JSON.")
    End Function

    ''' <summary>
    ''' Sends one prompt as the user message after a fixed system message and returns the text of
    ''' the first choice.
    ''' </summary>
    Private Async Function CallGpt(prompt As String) As Task(Of String)

        ' Temperature 0 asks for the most repeatable output, which suits a reply that must match a
        ' fixed schema.
        Dim request As New With {
        .model = "gpt-5.1",
        .temperature = 0,
        .messages = New Object() {
            New With {.role = "system", .content = "You must follow the instructions exactly."},
            New With {.role = "user", .content = prompt}
        }
    }

        Dim json As String = JsonConvert.SerializeObject(request)

        ' Each call gets its own client, disposed afterwards; a reply slower than 120 seconds
        ' cancels the request and the exception propagates.
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(120)
            client.DefaultRequestHeaders.Authorization =
            New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Form1.OPENAI_API_KEY)

            Using content As New StringContent(json, Encoding.UTF8, "application/json")
                Dim response = Await client.PostAsync(My.Settings.AiApiUrl & "/v1/chat/completions", content)

                ' A non-success status throws here, before the body is read.
                response.EnsureSuccessStatusCode()

                Dim responseText = Await response.Content.ReadAsStringAsync()

                Dim gptResponse = Newtonsoft.Json.Linq.JObject.Parse(responseText)
                ' A reply without this choices/message/content path throws here rather than
                ' returning, ending the whole import.
                Dim resultJson = gptResponse("choices")(0)("message")("content").ToString()

                Return resultJson
            End Using
        End Using
    End Function

End Class
End Namespace
