' Provides a dialog for viewing and editing one NFile's filename, duration, language,
' classification, assigned users and a logbook of timecoded transcript entries. The constructor
' reads the file's MetadataDictionary, deserializes the JSON "Notes" entry into a LogBookSend, and
' fills the BindingList that the grid displays. It also splits the users into available and
' selected dictionaries keyed by a display label. Save writes every field back into the same NFile
' held in retval, re-serializes the logbook into "Notes" and closes with DialogResult.OK.
' Right-clicking the grid offers RTF clipboard export and, for Admin and Manager roles, row
' insertion and deletion.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace Nexus
Public Class AV_FileProperties
    ''' <summary>
    ''' Both maps go from the label "DisplayName (username)" to userId, and a label sits in only one
    ''' of them at a time. Two users with the same label collapse into one key, and the later userId
    ''' overwrites the earlier.
    ''' </summary>
    Private availableUsers As New Dictionary(Of String, Integer)
    Private selectedUsers As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Holds the NFile given to the constructor; btn_Save_Click writes the edited values into it,
    ''' and UpdatedProperties exposes it.
    ''' </summary>
    Private retval As NFile
    Public ReadOnly Property UpdatedProperties As NFile
        Get
            Return retval
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh label-to-value map on every read; two custom fields with the same Label make
    ''' Dictionary.Add throw ArgumentException.
    ''' </summary>
    Public ReadOnly Property CustomFieldValues() As Dictionary(Of String, Object)
        Get
            Dim values As New Dictionary(Of String, Object)
            For Each field As CustomField In CustomFields
                values.Add(field.Label, field.Value)
            Next
            Return values
        End Get
    End Property
    ''' <summary>
    ''' The grid binds to this list, so Insert and RemoveAt on it add or remove grid rows, and cell
    ''' edits write into the TranscriptEntry properties.
    ''' </summary>
    Private transcriptData As BindingList(Of TranscriptEntry) = New BindingList(Of TranscriptEntry)()
    ''' <summary>
    ''' Keeps the deserialized container so that its other members, such as SpeakerBolding, IsMaster
    ''' and FileId, carry through to the JSON written on save; only Logs is rebuilt.
    ''' </summary>
    Private OriginalLogbook As LogBookSend = New LogBookSend
    ''' <summary>
    ''' Columns are cleared and rebuilt by hand. Each DataPropertyName must match a TranscriptEntry
    ''' property, and each Name must stay as is because the copy and save code reads cells by these
    ''' names.
    ''' </summary>
    Private Sub SetupDataGridView()
        dgv_Logbook.DataSource = transcriptData
        dgv_Logbook.AutoGenerateColumns = False
        dgv_Logbook.Columns.Clear()

        dgv_Logbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Timecode", .HeaderText = "Timecode", .DataPropertyName = "Timecode"})
        dgv_Logbook.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Speaker", .HeaderText = "Speaker", .DataPropertyName = "Speaker"})

        Dim notesColumn As New DataGridViewTextBoxColumn() With {
            .Name = "Notes",
            .HeaderText = "Notes",
            .DataPropertyName = "Notes"
        }
        ' Notes wraps and fills the leftover width; together with AllCells row sizing, long notes
        ' grow taller rows instead of being cut off.
        notesColumn.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        notesColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        dgv_Logbook.Columns.Add(notesColumn)

        dgv_Logbook.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
    End Sub
    Private Sub CopyToClipboard(ByVal includeTimecode As Boolean, ByVal boldSpeakerId As Boolean)
        Dim richTextBox As New RichTextBox()
        richTextBox.Text = "" ' Ensure it's empty
        richTextBox.Font = New Font("Courier New", 12)
        For Each row As DataGridViewRow In dgv_Logbook.Rows
            Dim timecode As String = If(row.Cells("Timecode").Value?.ToString(), "")
            Dim speaker As String = If(row.Cells("Speaker").Value?.ToString(), "")
            Dim notes As String = If(row.Cells("Notes").Value?.ToString(), "")
            If includeTimecode Then
                richTextBox.AppendText(timecode & vbTab)
            End If
            If boldSpeakerId Then
                richTextBox.SelectionFont = New Font(richTextBox.Font, FontStyle.Bold)
            End If
            richTextBox.AppendText(speaker & "  ")
            richTextBox.SelectionFont = New Font(richTextBox.Font, FontStyle.Regular)
            richTextBox.AppendText(notes & vbCrLf)
        Next
        Dim rtfString As String = richTextBox.Rtf.Replace("\pard\plain", "\pard\plain\slmult2")
        richTextBox.Rtf = rtfString
        Clipboard.SetText(richTextBox.Rtf, TextDataFormat.Rtf)
    End Sub

#If WORD_INTEROP Then
    Private Sub CopyToWordClipboard(ByVal includeTimecode As Boolean, ByVal boldSpeakerId As Boolean)
        Dim wordApplication As New Microsoft.Office.Interop.Word.Application()
        Dim wordDocument As Microsoft.Office.Interop.Word.Document = wordApplication.Documents.Add()
        Dim paragraph As Microsoft.Office.Interop.Word.Paragraph

        For Each row As DataGridViewRow In dgv_Logbook.Rows
            Dim timecode As String = If(row.Cells("Timecode").Value?.ToString(), "")
            Dim speaker As String = If(row.Cells("Speaker").Value?.ToString(), "")
            Dim notes As String = If(row.Cells("Notes").Value?.ToString(), "")
            paragraph = wordDocument.Paragraphs.Add()
            paragraph.Range.Text = (If(includeTimecode, timecode & vbTab, "") & speaker & "  " & notes)
            paragraph.Range.Font.Name = "Courier New"
            paragraph.Range.Font.Size = 12
            If boldSpeakerId Then
                paragraph.Range.Words(2).Font.Bold = 1
            End If
            paragraph.SpaceAfter = 24
        Next

        wordDocument.Range().Copy()
        wordDocument.Close(False)
        wordApplication.Quit()
    End Sub
#End If
    ''' <summary>
    ''' Writes the RTF text by hand rather than through a RichTextBox, so the font, line spacing and
    ''' tab stops are set exactly. Each grid row becomes one paragraph.
    ''' </summary>
    Private Sub CopyToClipboardWithParagraphProperties(ByVal includeTimecode As Boolean, ByVal boldSpeakerId As Boolean)
        Dim rtfContent As New StringBuilder()

        ' Dictionary to map regular characters to their superscript Unicode/RTF representations
        Dim dic As New Dictionary(Of String, String) From {
            {"ᵐ", "\super m\nosupersub "},
            {"ᵉ", "\super e\nosupersub "},
            {"ˣ", "\super x\nosupersub "},
            {"ˡ", "\super l\nosupersub "},
            {"ʳ", "\super r\nosupersub "}
        }

        ' Start the RTF content
        rtfContent.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033")
        ' \fs24 is in half-points, so the text is 12 pt. \sl480 with \slmult0 sets an at-least
        ' line spacing of 480 twips, which is 24 pt and gives double spacing.
        rtfContent.AppendLine("{\fonttbl{\f0\fmodern Courier New;}}")
        ' The tab stops at 2520, 3240 and 3888 twips are 1.75, 2.25 and 2.7 inches (1440 twips per
        ' inch). The timecode tab and the speaker's leading tab both land on these stops.
        rtfContent.AppendLine("\pard\fs24\sl480\slmult0\tql\tx2520\tql\tx3240\tql\tx3888")

        For Each row As DataGridViewRow In dgv_Logbook.Rows
            Dim notes As String = If(row.Cells("Notes").Value?.ToString(), "")
            Dim speaker As String = If(row.Cells("Speaker").Value?.ToString(), "")
            ' The superscript characters become RTF superscript runs before CRLFs are turned into
            ' \par. Backslashes, braces and non-ASCII characters are escaped as RTF.
            notes = EscapeRtfText(notes, dic)
            ' Escaping runs before the CRLF replacement below; CR and LF are under 128 and pass
            ' through unchanged, and escaping after the replacement would double the backslash in
            ' \par.
            speaker = EscapeRtfText(speaker, dic)
            ' Each line break inside a note ends the paragraph and starts the next with a tab, so
            ' continuation lines indent to the first tab stop.
            notes = notes.Replace(vbCrLf, "\par \tab ")
            ' A row with no speaker gets only its timecode and a space. In that case there is no
            ' tab, so the note follows the timecode directly.
            If String.IsNullOrEmpty(speaker) Then
                If includeTimecode AndAlso row.Cells("Timecode").Value IsNot Nothing Then
                    rtfContent.AppendFormat("{0} ", EscapeRtfText(row.Cells("Timecode").Value.ToString(), dic))
                End If
            Else
                ' Add timecode with tab if includeTimecode is true
                If includeTimecode AndAlso row.Cells("Timecode").Value IsNot Nothing Then
                    ' When timecodes are requested but this row's timecode cell is Nothing,
                    ' nothing is written here, so the speaker starts at the left margin without a
                    ' tab.
                    rtfContent.AppendFormat("{0}\tab ", EscapeRtfText(row.Cells("Timecode").Value.ToString(), dic))
                ElseIf Not includeTimecode Then
                    ' Ensure single tab even if no timecode is included
                    rtfContent.Append("\tab ")
                End If
                ' Add speaker id, with bolding if boldSpeakerId is true
                If boldSpeakerId Then
                    ' Bold runs are closed with \b0 and followed by three spaces; the plain branch
                    ' uses two.
                    rtfContent.AppendFormat("\b {0}\b0   ", speaker)
                Else
                    rtfContent.AppendFormat("{0}  ", speaker)
                End If
            End If
            ' Add notes and handle new lines by adding \par
            rtfContent.AppendFormat("{0}\par ", notes)
        Next
        ' End the RTF content
        rtfContent.AppendLine("}")
        ' Only the RTF format is placed on the clipboard. Passing True keeps the data available
        ' after the application exits.
        Dim dataObject As New DataObject()
        dataObject.SetData(DataFormats.Rtf, rtfContent.ToString())
        Clipboard.SetDataObject(dataObject, True)
    End Sub
    Private Shared Function EscapeRtfText(ByVal text As String, ByVal replacements As Dictionary(Of String, String)) As String
        Dim sb As New StringBuilder()
        For Each c As Char In text
            Dim key As String = c.ToString()
            If replacements.ContainsKey(key) Then
                sb.Append(replacements(key))
            ElseIf c = "\"c OrElse c = "{"c OrElse c = "}"c Then
                sb.Append("\"c).Append(c)
            ElseIf Convert.ToInt32(c) > 127 Then
                Dim code As Integer = Convert.ToInt32(c)
                If code > 32767 Then code -= 65536
                sb.Append("\u").Append(code.ToString()).Append("?")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
    'for some reason, old methods of stripping font require \plain command at beginning of every paragraph
    Private Function StripFontFromRtf(ByVal rtfString As String) As String
        Dim fontTableRegex As New Regex("\\f[0-9]+\s*\\fnil\\fcharset[0-9]+\s*[A-Za-z\s]+;", RegexOptions.Compiled)
        Dim fontSizeRegex As New Regex("\\fs[0-9]+", RegexOptions.Compiled)
        Dim fontTableDefRegex As New Regex("{\\fonttbl\s*{\\f[0-9]+\s*[^\}]+}}", RegexOptions.Compiled)
        Dim strippedString As String = fontTableRegex.Replace(rtfString, "")
        strippedString = fontSizeRegex.Replace(strippedString, "")
        strippedString = fontTableDefRegex.Replace(strippedString, "{\fonttbl {\f0 \fnil\fcharset0 GenericFont;}}")
        Return strippedString
    End Function
    Private CustomFields As List(Of CustomField) = Nothing
    Public Sub New(ByVal f As NFile, ByVal ul As List(Of User), Optional ByVal customs As List(Of CustomField) = Nothing)
        InitializeComponent()
        If customs IsNot Nothing Then
            CustomFields = customs
        End If
        ' The User role gets a read-only view. The assignment controls and Save are hidden, Cancel
        ' becomes "Close", and DefaultWidth drops to 520 before MinimumSize and MaximumSize are
        ' computed from it below.
        If Form1.MyRole = Form1.Roles.User Then
            btn_Select.Visible = False
            btn_Deselect.Visible = False
            lb_UsersAvailable.Visible = False
            lb_UsersSelected.Enabled = False
            txt_Duration.ReadOnly = True
            txt_Classification.ReadOnly = True
            txt_Filename.ReadOnly = True
            txt_Language.ReadOnly = True
            dgv_Logbook.ReadOnly = True
            DefaultWidth = 520
            btn_Save.Visible = False
            btn_Cancel.Text = "Close"
        End If

        txt_Filename.Text = f.physical_file_name
        If f.MetadataDictionary.ContainsKey("Duration") Then txt_Duration.Text = CType(f.MetadataDictionary("Duration"), String)
        If f.MetadataDictionary.ContainsKey("Language") Then txt_Language.Text = CType(f.MetadataDictionary("Language"), String)
        If f.MetadataDictionary.ContainsKey("Classification") Then txt_Classification.Text = CType(f.MetadataDictionary("Classification"), String)
        ' When "Notes" is absent, OriginalLogbook keeps its field default, whose Logs may be
        ' Nothing; btn_Save_Click creates the list in that case.
        If f.MetadataDictionary.ContainsKey("Notes") Then
            If transcriptData IsNot Nothing Then
                transcriptData.Clear()
            End If
            ' JsonConvert throws on malformed JSON. Text such as "null" deserializes to Nothing,
            ' and the Else branch then starts an empty logbook.
            Dim logbookContainer As LogBookSend = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LogBookSend)(CStr(f.MetadataDictionary("Notes")))
            If logbookContainer IsNot Nothing Then
                OriginalLogbook = logbookContainer
                If logbookContainer.Logs IsNot Nothing AndAlso logbookContainer.Logs.Count > 0 Then
                    For Each logEntryValue As LogEntryValues In logbookContainer.Logs
                        ' SourceLogEntry keeps the original LogEntryValues object, so save updates
                        ' it in place and preserves any members the grid does not show.
                        Dim transcriptEntry As New TranscriptEntry With {
                            .Timecode = logEntryValue.TimeInText,
                            .Speaker = logEntryValue.SpeakerIdText,
                            .Notes = logEntryValue.LogText,
                            .SourceLogEntry = logEntryValue
                        }
                        transcriptData.Add(transcriptEntry)
                    Next
                End If
            Else
                Dim newLogEntry As New LogBookSend With {
                    .Logs = New List(Of LogEntryValues),
                    .SpeakerBolding = False,
                    .IsMaster = False,
                    .FileId = String.Empty
                }
                OriginalLogbook = newLogEntry
            End If
        End If

        ' Runs after transcriptData is filled, so the rebuilt columns bind to the loaded entries.
        SetupDataGridView()

        For Each u As User In ul
            availableUsers($"{u.DisplayName} ({u.username})") = u.userId
        Next
        ' Ids in assignedTo that match no user in ul are ignored; each match moves that user's
        ' label from the available map to the selected map.
        If f.MetadataDictionary.ContainsKey("assignedTo") Then
            Dim userIds As List(Of Integer) = f.MetadataDictionary("assignedTo").ToObject(Of List(Of Integer))
            For Each uid As Integer In userIds
                For Each u As User In ul
                    If u.userId = uid Then
                        selectedUsers($"{u.DisplayName} ({u.username})") = u.userId
                        availableUsers.Remove($"{u.DisplayName} ({u.username})")
                    End If
                Next
            Next
        End If
        retval = f
        ' Both move buttons start disabled and are enabled only by a selection in their listbox.
        btn_Select.Enabled = False
        btn_Deselect.Enabled = False
        RefreshListboxes()
        dgv_Logbook.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        ' Minimum and maximum widths are both DefaultWidth, so the user can change only the
        ' height, up to the primary screen's working-area height.
        Me.MinimumSize = New Size(DefaultWidth, 362)
        Dim screenHeight = Screen.PrimaryScreen.WorkingArea.Height
        Me.MaximumSize = New Size(DefaultWidth, screenHeight)
    End Sub

    Private DefaultWidth As Integer = 705
    ''' <summary>
    ''' Every resize snaps the width back to DefaultWidth, which also pins the width on top of the
    ''' size limits set in the constructor.
    ''' </summary>
    Private Sub Me_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        Me.Width = DefaultWidth
    End Sub
    ''' <summary>
    ''' The listbox items do not change until RefreshListboxes runs, so changing the dictionaries
    ''' inside this loop does not disturb SelectedItems.
    ''' </summary>
    Private Sub btn_Select_Click(sender As Object, e As EventArgs) Handles btn_Select.Click
        For Each u As String In lb_UsersAvailable.SelectedItems
            selectedUsers(u) = availableUsers(u)
            availableUsers.Remove(u)
        Next
        RefreshListboxes()
    End Sub
    Private Sub btn_Deselect_Click(sender As Object, e As EventArgs) Handles btn_Deselect.Click
        For Each u As String In lb_UsersSelected.SelectedItems
            availableUsers(u) = selectedUsers(u)
            selectedUsers.Remove(u)
        Next
        RefreshListboxes()
    End Sub
    ''' <summary>
    ''' Both lists are rebuilt from the dictionary keys in sorted order after every move.
    ''' </summary>
    Private Sub RefreshListboxes()
        lb_UsersAvailable.Items.Clear()
        lb_UsersAvailable.Items.AddRange(availableUsers.Keys.OrderBy(Function(u) u).ToArray)
        lb_UsersSelected.Items.Clear()
        lb_UsersSelected.Items.AddRange(selectedUsers.Keys.OrderBy(Function(u) u).ToArray)
    End Sub
    ''' <summary>
    ''' The ids come in the selected dictionary's order, not in the order the sorted listbox shows.
    ''' </summary>
    Public Function GetSelectedUserIds() As List(Of Integer)
        Return selectedUsers.Values.ToList
    End Function
    Private Sub lb_UsersAvailable_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lb_UsersAvailable.SelectedIndexChanged
        btn_Select.Enabled = (lb_UsersAvailable.SelectedItems.Count > 0)
    End Sub
    Private Sub lb_UsersSelected_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lb_UsersSelected.SelectedIndexChanged
        btn_Deselect.Enabled = (lb_UsersSelected.SelectedItems.Count > 0)
    End Sub

    ''' <summary>
    ''' Logs is emptied and refilled in grid order, so reordered, inserted and deleted rows all come
    ''' through in the saved JSON. Reused SourceLogEntry objects are overwritten with the edited
    ''' cell values.
    ''' </summary>
    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
        retval.physical_file_name = txt_Filename.Text
        retval.MetadataDictionary("Duration") = txt_Duration.Text
        retval.MetadataDictionary("Language") = txt_Language.Text
        retval.MetadataDictionary("Classification") = txt_Classification.Text
        retval.MetadataDictionary("assignedTo") = GetSelectedUserIds()
        If OriginalLogbook.Logs IsNot Nothing Then
            OriginalLogbook.Logs.Clear()
        Else
            OriginalLogbook.Logs = New List(Of LogEntryValues)
        End If
        For Each entry As TranscriptEntry In transcriptData
            Dim logEntryValue As LogEntryValues
            If entry.SourceLogEntry IsNot Nothing Then
                logEntryValue = entry.SourceLogEntry
            Else
                ' Entries without a source object, such as rows added through the grid itself, get
                ' a new LogEntryValues.
                logEntryValue = New LogEntryValues()
            End If
            logEntryValue.TimeInText = entry.Timecode
            logEntryValue.SpeakerIdText = entry.Speaker
            logEntryValue.LogText = entry.Notes
            OriginalLogbook.Logs.Add(logEntryValue)
        Next
        Dim json As String = OriginalLogbook.ToJson()
        retval.MetadataDictionary("Notes") = json
        ' DialogResult is set before Close so that the caller sees OK.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Matches the 520 DefaultWidth set for the User role by narrowing the grid and moving the
    ''' Close button into the smaller form.
    ''' </summary>
    Private Sub AV_FileProperties_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Form1.MyRole = Form1.Roles.User Then
            Me.Width = 520
            dgv_Logbook.Width = 478
            btn_Cancel.Left = 414
        End If
    End Sub

    Private Sub CopyToClipboardWithoutTimecodes(sender As Object, e As EventArgs)
        ' Bolding follows the logbook's stored SpeakerBolding flag, not a menu choice.
        CopyToClipboardWithParagraphProperties(False, OriginalLogbook.SpeakerBolding)
    End Sub

    Private Sub CopyToClipboardWithTimecodes(sender As Object, e As EventArgs)
        CopyToClipboardWithParagraphProperties(True, OriginalLogbook.SpeakerBolding)
    End Sub

    ''' <summary>
    ''' Only a right-click on a cell or a row header opens the menu. The click does not change the
    ''' selection, so the menu acts on rows already selected.
    ''' </summary>
    Private Sub dgv_Logbook_MouseDown(sender As Object, e As MouseEventArgs) Handles dgv_Logbook.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim hti As DataGridView.HitTestInfo = dgv_Logbook.HitTest(e.X, e.Y)
            If hti.Type = DataGridViewHitTestType.Cell OrElse hti.Type = DataGridViewHitTestType.RowHeader Then
                ShowContextMenu(e.Location)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only one context menu lives at a time. ShowContextMenu disposes the previous one before
    ''' building a new one, and FormClosed disposes the last one.
    ''' </summary>
    Private logbookContextMenu As ContextMenuStrip = Nothing
    Private Sub AV_FileProperties_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If logbookContextMenu IsNot Nothing Then
            logbookContextMenu.Dispose()
            logbookContextMenu = Nothing
        End If
    End Sub
    Private Sub ShowContextMenu(location As Point)
        If logbookContextMenu IsNot Nothing Then logbookContextMenu.Dispose()
        Dim contextMenu As New ContextMenuStrip()
        logbookContextMenu = contextMenu
        Dim copyToClipboardItem As New ToolStripMenuItem("Copy to Clipboard")
        AddHandler copyToClipboardItem.Click, AddressOf CopyToClipboardWithoutTimecodes
        contextMenu.Items.Add(copyToClipboardItem)
        Dim copyToClipboardWithTimecodeItem As New ToolStripMenuItem("Copy to Clipboard (w/ Timecodes)")
        AddHandler copyToClipboardWithTimecodeItem.Click, AddressOf CopyToClipboardWithTimecodes
        contextMenu.Items.Add(copyToClipboardWithTimecodeItem)
        ' Only Admin and Manager roles get editing items. Insert needs exactly one selected row,
        ' while Delete appears for one or more and its text is pluralized.
        If Form1.MyRole = Form1.Roles.Admin OrElse Form1.MyRole = Form1.Roles.Manager Then
            If (dgv_Logbook.SelectedRows.Count = 1) Then
                Dim addRowItem As New ToolStripMenuItem("Insert Row")
                AddHandler addRowItem.Click, AddressOf InsertRow
                contextMenu.Items.Add(addRowItem)
            End If
            If dgv_Logbook.SelectedRows.Count > 0 Then
                Dim firstBitText As String
                If dgv_Logbook.SelectedRows.Count = 1 Then
                    firstBitText = "Delete Row"
                Else
                    firstBitText = "Delete Rows"
                End If
                Dim deleteRowItem As New ToolStripMenuItem(firstBitText)
                AddHandler deleteRowItem.Click, AddressOf DeleteRows
                contextMenu.Items.Add(deleteRowItem)
            End If
        End If
        contextMenu.Show(dgv_Logbook, location)
    End Sub
    ''' <summary>
    ''' The new entry goes in at the selected row's index, pushing that row down. Its fresh
    ''' SourceLogEntry is what btn_Save_Click adds to the logbook.
    ''' </summary>
    Private Sub InsertRow(sender As Object, e As EventArgs)
        If dgv_Logbook.SelectedRows.Count = 1 Then
            Dim selectedRow As DataGridViewRow = dgv_Logbook.SelectedRows(0)
            Dim selectedIndex As Integer = selectedRow.Index
            Dim newEntry As New TranscriptEntry With {
                .SourceLogEntry = New LogEntryValues()
            }
            transcriptData.Insert(selectedIndex, newEntry)
        End If
    End Sub

    ''' <summary>
    ''' Removing from transcriptData removes the grid rows through the binding, and it runs only
    ''' after the user confirms with Yes.
    ''' </summary>
    Private Sub DeleteRows(sender As Object, e As EventArgs)
        If dgv_Logbook.SelectedRows.Count > 0 Then
            Dim message As String
            If dgv_Logbook.SelectedRows.Count = 1 Then
                message = "Are you sure you want to delete this row?"
            Else
                message = "Are you sure you want to delete these rows?"
            End If
            Dim title As String = "Confirmation"
            If MessageBox.Show(message, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                For i As Integer = dgv_Logbook.SelectedRows.Count - 1 To 0 Step -1
                    transcriptData.RemoveAt(dgv_Logbook.SelectedRows(i).Index)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' If the name is invalid, focus returns to the filename box so the user can correct it.
    ''' </summary>
    Private Sub txt_Filename_Leave(sender As Object, e As EventArgs) Handles txt_Filename.Leave
        If Not IsValidFilename(txt_Filename.Text) Then
            MessageBox.Show("The filename contains invalid characters. Please enter a valid filename.", "Invalid Filename", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txt_Filename.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Rejects any character that is invalid in a file name or a path, a trailing dot or space, and
    ''' blank or whitespace-only text. For example, "tape 01." fails on the trailing dot.
    ''' </summary>
    Private Function IsValidFilename(filename As String) As Boolean
        Dim invalidChars As String = New String(System.IO.Path.GetInvalidFileNameChars()) & New String(System.IO.Path.GetInvalidPathChars())
        If filename.IndexOfAny(invalidChars.ToCharArray()) >= 0 Then Return False
        If filename.EndsWith(".") Or filename.EndsWith(" ") Then Return False
        If String.IsNullOrWhiteSpace(filename) Then Return False
        Return True
    End Function
End Class

End Namespace
