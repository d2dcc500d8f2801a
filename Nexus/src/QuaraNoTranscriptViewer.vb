' Shows a transcript in a rich text box beside a list of audit notes. The user can jump through
' flagged tokens in the text and strip the asterisk that marks a token as flagged. SetAuditNotes
' fills the list with one row per distinct token. Activating a row calls JumpToNextToken, and the
' context menu's verify item runs VerifyToken and then drops the row. LoadRTF and LoadTxt record
' an RTF snapshot. When the form closes with an attached file whose RTF differs from that
' snapshot, the user is asked whether to save, and the form closes only after an async PUT to the
' server succeeds.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Timer = System.Windows.Forms.Timer

Namespace Nexus
Public Class QuaraNoTranscriptViewer
    ''' <summary>
    ''' Indices into ilSeverity in rising order of severity; GetSeverityImageIndex maps any unlisted
    ''' severity to IMG_MEDIUM.
    ''' </summary>
    Private Const IMG_IGNORE As Integer = 0
    Private Const IMG_LOW As Integer = 1
    Private Const IMG_MEDIUM As Integer = 2
    Private Const IMG_HIGH As Integer = 3
    ''' <summary>
    ''' Image indices for cbAllowEditing, switched in its CheckedChanged handler.
    ''' </summary>
    Private Const TOGGLE_OFF As Integer = 0
    Private Const TOGGLE_ON As Integer = 1
    Private _lastSearchIndex As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Snapshot of the RTF as the control holds it after loading. The closing check compares the
    ''' current RTF against this string.
    ''' </summary>
    Private _OriginalRtf As String
    ''' <summary>
    ''' Set only by the NFile constructor. While it is Nothing, closing never prompts and nothing is
    ''' sent to the server.
    ''' </summary>
    Dim _thisFile As NFile = Nothing
    Public Sub New()
        InitializeComponent()
        lvAuditNotes.SmallImageList = ilSeverity 'Attach the ImageList once
    End Sub
    Public Sub New(transcript As String)
        InitializeComponent()
        lvAuditNotes.SmallImageList = ilSeverity 'Attach the ImageList once
        rtbTranscript.Text = transcript
        ' Read back from the control rather than built from the input, so the snapshot uses the
        ' same RTF the control later returns.
        _OriginalRtf = rtbTranscript.Rtf
        UpdateStats()
    End Sub
    ''' <summary>
    ''' Only the file is stored here; the transcript must still be supplied through LoadRTF or
    ''' LoadTxt.
    ''' </summary>
    Sub New(AudioFile as NFile)
        InitializeComponent()
        lvAuditNotes.SmallImageList = ilSeverity 'Attach the ImageList once
        _thisFile = AudioFile
    End Sub
    ''' <summary>
    ''' Empties the text and refreshes the word count, but leaves the _OriginalRtf snapshot as it
    ''' was.
    ''' </summary>
    Public Sub Clear()
        rtbTranscript.Clear()
        UpdateStats()
    End Sub

    Public Sub LoadRTF(RTF As String)
        rtbTranscript.Rtf = RTF
        _OriginalRtf = rtbTranscript.Rtf
        UpdateStats()
    End Sub
    Public Sub LoadTxt(Txt As String)
        rtbTranscript.Text = Txt
        _OriginalRtf = rtbTranscript.Rtf
        UpdateStats()
    End Sub

    ''' <summary>
    ''' Replaces every row, so calling it again discards any rows already removed by verification.
    ''' </summary>
    Public Sub SetAuditNotes(notes As List(Of AuditEntry))
        lvAuditNotes.BeginUpdate()
        lvAuditNotes.Items.Clear()
        lvAuditNotes.ShowItemToolTips = True

        ' EndUpdate is paired with BeginUpdate before the early return; without it the list would
        ' stay frozen.
        If notes Is Nothing OrElse notes.Count = 0 Then
            lvAuditNotes.EndUpdate()
            Return
        End If

        ' ------------------------------------------------------------------
        ' Build one ListViewItem per *unique* token (case-insensitive),
        ' keeping the highest severity for each token.
        ' ------------------------------------------------------------------
        Dim tokenMap As New Dictionary(Of String, ListViewItem)(StringComparer.OrdinalIgnoreCase)

        For Each auditEntry As AuditEntry In notes
            ' TokenCore is the preferred key, and the normalized raw Token is the fallback. For
            ' example, "Teh*" and "teh" both key to "teh" and so share one row.
            Dim canonicalKey As String = auditEntry.TokenCore
            If String.IsNullOrWhiteSpace(canonicalKey) Then
                canonicalKey = NormalizeAuditTokenCore(auditEntry.Token)
            End If

            ' An entry whose key is still blank produces no row at all.
            If String.IsNullOrWhiteSpace(canonicalKey) Then
                Continue For
            End If

            If Not tokenMap.ContainsKey(canonicalKey) Then
                ' First time we see this token – create the ListViewItem.
                Dim item As New ListViewItem(auditEntry.Token)
                ' The Tag holds the first entry seen for this key. Jumping and verifying later use
                ' that entry's Token and TokenCore.
                item.Tag = auditEntry ' Keep reference for jumping

                item.ImageIndex = GetSeverityImageIndex(auditEntry.Severity)

                ' Additional sub-items (reason, type and severity)
                item.SubItems.Add(auditEntry.Reason)
                item.SubItems.Add(auditEntry.Type.ToString())
                item.SubItems.Add(auditEntry.Severity.ToString())

                ' Tooltip on the reason column
                item.ToolTipText = auditEntry.Reason

                ApplySeverityStyling(item, auditEntry.Severity)

                lvAuditNotes.Items.Add(item)
                tokenMap(canonicalKey) = item
            Else
                ' Token already exists – update only if this occurrence has
                ' higher severity than what we already have.
                Dim existing As ListViewItem = tokenMap(canonicalKey)

                ' The current severity is parsed back from the fourth column, which holds the enum
                ' name written when the row was created. For example, Medium then High upgrades
                ' the row, while High then Low leaves it unchanged.
                Dim existingSeverity As Form1.AuditReasonSeverity =
                    CType(System.Enum.Parse(GetType(Form1.AuditReasonSeverity), existing.SubItems(3).Text), Form1.AuditReasonSeverity)

                ' An upgrade changes only the severity text, icon and colour; the row keeps the
                ' first entry's token, reason, type and Tag.
                If auditEntry.Severity > existingSeverity Then
                    ' Update the UI row in-place.
                    existing.SubItems(3).Text = auditEntry.Severity.ToString()
                    existing.ImageIndex = GetSeverityImageIndex(auditEntry.Severity)

                    ApplySeverityStyling(existing, auditEntry.Severity)
                End If
            End If
        Next

        lvAuditNotes.EndUpdate()
    End Sub

    Private Function NormalizeAuditTokenCore(token As String) As String
        If String.IsNullOrWhiteSpace(token) Then
            Return token
        End If

        ' Asterisks are trimmed only at the very end, before the punctuation is trimmed. So
        ' "(teh)*" becomes "teh", but "teh*," becomes "teh*", because the comma hides the asterisk
        ' from TrimEnd.
        Return token.TrimEnd("*"c).Trim(" "c, ControlChars.Tab, "."c, ","c, ";"c, ":"c, ")"c, "]"c, "}"c, "("c, "["c,
                                        "{"c, """"c, "'"c)
    End Function

    ''' <summary>
    ''' Styling sets only the text colour, chosen by severity and the current theme.
    ''' </summary>
    Private Sub ApplySeverityStyling(item As ListViewItem, severity As Form1.AuditReasonSeverity)
        item.ForeColor = GetAuditSeverityColor(severity)
    End Sub

    Private Function GetAuditSeverityColor(severity As Form1.AuditReasonSeverity) As Color
        ' Every theme other than Dark uses the light palette.
        Select Case AppTheme.CurrentTheme
            Case AppTheme.ThemeMode.Dark
                Return GetAuditSeverityColor_Dark(severity)
            Case Else
                Return GetAuditSeverityColor_Light(severity)
        End Select
    End Function

    Private Function GetAuditSeverityColor_Light(severity As Form1.AuditReasonSeverity) As Color
        Select Case severity
            Case Form1.AuditReasonSeverity.Ignore
                Return SystemColors.WindowText
            Case Form1.AuditReasonSeverity.Low
                Return Color.FromArgb(0, 120, 215)
            Case Form1.AuditReasonSeverity.Medium
                Return Color.FromArgb(255, 120, 38)
            Case Form1.AuditReasonSeverity.High
                Return Color.Red
            Case Else
                Return SystemColors.ControlText
        End Select
    End Function

    Private Function GetAuditSeverityColor_Dark(severity As Form1.AuditReasonSeverity) As Color
        Select Case severity
            Case Form1.AuditReasonSeverity.Ignore
                Return Color.White
            Case Form1.AuditReasonSeverity.Low
                Return Color.DeepSkyBlue
            Case Form1.AuditReasonSeverity.Medium
                Return Color.DarkOrange
            Case Form1.AuditReasonSeverity.High
                Return Color.Tomato
            Case Else
                Return SystemColors.ControlLightLight
        End Select
    End Function

    ' ------------------------------------------------------------------------
    ' Load event to size the columns so that the last fills the width
    ' ------------------------------------------------------------------------
    Private Sub QuaraNoTranscriptViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Auto-size the columns so that the final column stretches
        For Each col As ColumnHeader In lvAuditNotes.Columns
            col.Width = -2 'Auto-size to longest item (header or subitem)
        Next

        lvAuditNotes.ContextMenuStrip = cmsAuditNotes

        ' Wired up at load, so activating a row (usually a double-click or Enter) jumps to the
        ' token in the text.
        AddHandler lvAuditNotes.ItemActivate, AddressOf AuditItem_Activated
    End Sub

    Private Sub AuditItem_Activated(sender As Object, e As EventArgs)
        If lvAuditNotes.SelectedItems.Count = 0 Then
            Return
        End If

        ' The row's Tag is the first AuditEntry recorded for the token; rows without one are
        ' ignored.
        Dim selectedEntry As AuditEntry = TryCast(lvAuditNotes.SelectedItems(0).Tag, AuditEntry)

        If selectedEntry IsNot Nothing Then

            JumpToNextToken(selectedEntry)

        End If
    End Sub

    ''' <summary>
    ''' Each call searches from the end of the current selection, so repeated activation steps
    ''' through occurrences and wraps to the top. The search uses the raw Token, not TokenCore.
    ''' </summary>
    Public Sub JumpToNextToken(entry As AuditEntry)
        If entry Is Nothing Then
            Return
        End If

        Dim searchToken As String = entry.Token

        If String.IsNullOrWhiteSpace(searchToken) Then
            Return
        End If

        Dim transcriptText As String = rtbTranscript.Text
        ' For a selection starting at 40 with length 3, the search begins at 43, just past the
        ' previous hit.
        Dim startIndex As Integer = rtbTranscript.SelectionStart + rtbTranscript.SelectionLength

        ' Find the next match
        Dim matchIndex As Integer = IndexOfToken(transcriptText, searchToken, startIndex)

        ' Validate boundary if match found
        If matchIndex >= 0 AndAlso Not IsValidBoundary(transcriptText, matchIndex, searchToken.Length) Then
            ' A partial-word hit ahead of the caret sends the search straight to the wrap-around
            ' scan below.
            matchIndex = -1
        End If

        ' If no valid match found, wrap to start
        If matchIndex < 0 Then
            ' Occurrences from the start are tested in turn until one is a whole word.
            matchIndex = IndexOfToken(transcriptText, searchToken, 0)
            While matchIndex >= 0 AndAlso Not IsValidBoundary(transcriptText, matchIndex, searchToken.Length)
                ' Advancing by one, not by the token length, lets occurrences that overlap a
                ' rejected hit still be tested.
                matchIndex = IndexOfToken(transcriptText, searchToken, matchIndex + 1)
            End While

            If matchIndex < 0 Then
                Return ' No valid occurrence exists
            End If
        End If

        ' Scroll position
        rtbTranscript.HideSelection = False
        rtbTranscript.Focus()
        rtbTranscript.Select(matchIndex, searchToken.Length)
        rtbTranscript.ScrollToCaret()

        ' ---- Highlight asterisks if any follow immediately ----
        Dim scanIndex As Integer = matchIndex + searchToken.Length
        While scanIndex < transcriptText.Length AndAlso Char.IsWhiteSpace(transcriptText(scanIndex))
            scanIndex += 1
        End While

        If scanIndex < transcriptText.Length AndAlso transcriptText(scanIndex) = "*"c Then
            rtbTranscript.Select(matchIndex, (scanIndex - matchIndex) + 1)
        End If
    End Sub
    Private Function IndexOfToken(text As String, token As String, startIndex As Integer) As Integer
        Return text.IndexOf(token, startIndex, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Only letters and digits count as word characters, so punctuation, underscores and the text
    ''' edges all pass. For example, "cat" inside "scatter" fails on its left side.
    ''' </summary>
    Private Function IsValidBoundary(text As String, index As Integer, length As Integer) As Boolean
        ' Check left boundary - character before match should not be a letter/digit
        If index > 0 AndAlso Char.IsLetterOrDigit(text(index - 1)) Then
            Return False
        End If

        ' Check right boundary - character after match should not be a letter/digit
        Dim afterIndex As Integer = index + length
        If afterIndex < text.Length AndAlso Char.IsLetterOrDigit(text(afterIndex)) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A right-click selects the row under the pointer, so the context menu acts on that row. A
    ''' click on empty space keeps the current selection.
    ''' </summary>
    Private Sub lvAuditNotes_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lvAuditNotes.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim hitInfo As ListViewHitTestInfo = lvAuditNotes.HitTest(e.Location)
            If hitInfo.Item Is Nothing Then Return
            lvAuditNotes.SelectedItems.Clear()
            hitInfo.Item.Selected = True
        End If
    End Sub

    Private Sub mnuVerifySpelling_Click(sender As Object, e As EventArgs) Handles mnuVerifySpelling.Click
        VerifySelectedAuditItem()
    End Sub

    ''' <summary>
    ''' Applies the same trimming as NormalizeAuditTokenCore, so keys built for the list and tokens
    ''' searched here match.
    ''' </summary>
    Private Function NormalizeTokenForMatch(token As String) As String
        If String.IsNullOrWhiteSpace(token) Then
            Return token
        End If

        Return token.TrimEnd("*"c).Trim(" "c, ControlChars.Tab, "."c, ","c, ";"c, ":"c, ")"c, "]"c, "}"c, "("c, "["c,
                                        "{"c, """"c, "'"c)
    End Function

    Private Function CountWords(text As String) As Integer
        If String.IsNullOrWhiteSpace(text) Then
            Return 0
        End If

        ' Each match must both start and end at a word boundary. "hello," counts once, because the
        ' match backtracks to "hello", while a lone "--" counts as no word.
        Return Regex.Matches(text.Trim(), "\b\S+\b").Count
    End Function

    Private Sub UpdateStats()
        Dim wordCount As Integer = CountWords(rtbTranscript.Text)
        ' N0 adds the current culture's group separators, for example 12,345.
        lbl_Stats.Text = $"Words: {wordCount.ToString("N0")}"
    End Sub

    ''' <summary>
    ''' Removes the flag asterisk after each whole-word occurrence of the token, even when
    ''' punctuation sits between them. For example, "teh,*" becomes "teh,". The edits are made in
    ''' the control itself, so the RTF formatting around them is kept.
    ''' </summary>
    Public Sub VerifyToken(entry As AuditEntry)
        If entry Is Nothing Then
            Return
        End If

        Dim targetToken As String = entry.TokenCore
        If String.IsNullOrWhiteSpace(targetToken) Then
            targetToken = NormalizeTokenForMatch(entry.Token)
        End If
        If String.IsNullOrWhiteSpace(targetToken) Then
            Return
        End If

        Dim searchStart As Integer = 0
        Dim textContent As String = rtbTranscript.Text

        rtbTranscript.SuspendLayout()
        Dim wasReadOnly As Boolean = rtbTranscript.ReadOnly
        ' ReadOnly is lifted for the edits and then restored to its earlier state.
        rtbTranscript.ReadOnly = False
        While True
            Dim tokenIndex As Integer = textContent.IndexOf(targetToken, searchStart, StringComparison.OrdinalIgnoreCase)
            If tokenIndex < 0 Then Exit While

            Dim tokenEnd As Integer = tokenIndex + targetToken.Length
            ' Char.IsPunctuation is true for '*', so the asterisk is excluded explicitly;
            ' otherwise the loop would step past it.
            While tokenEnd < textContent.Length AndAlso Char.IsPunctuation(textContent(tokenEnd)) AndAlso textContent(tokenEnd) <> "*"c
                tokenEnd += 1
            End While

            If tokenEnd < textContent.Length AndAlso textContent(tokenEnd) = "*"c AndAlso
               IsValidBoundary(textContent, tokenIndex, targetToken.Length) Then
                rtbTranscript.Select(tokenEnd, 1)
                rtbTranscript.SelectedText = String.Empty

                ' The text is read again because the deletion shifts later characters. searchStart
                ' is still valid, since the removed asterisk lies at or beyond it.
                textContent = rtbTranscript.Text
                searchStart = tokenIndex + targetToken.Length
            Else
                ' A hit that is not flagged, or not a whole word, is skipped by its own length.
                searchStart = tokenIndex + targetToken.Length
            End If
        End While
        rtbTranscript.ReadOnly = wasReadOnly
        rtbTranscript.ResumeLayout()
    End Sub


    Private Sub UpdateVerifySpellingEnabled(entry As AuditEntry)
        If entry Is Nothing Then
            mnuVerifySpelling.Enabled = False
            Return
        End If

        Dim verificationToken As String = entry.TokenCore
        If String.IsNullOrWhiteSpace(verificationToken) Then
            verificationToken = NormalizeTokenForMatch(entry.Token)
        End If
        If String.IsNullOrWhiteSpace(verificationToken) Then
            mnuVerifySpelling.Enabled = False
            Return
        End If

        Dim tokenPattern As New Regex($"(?<!\w){Regex.Escape(verificationToken)}\p{{P}}*\*", RegexOptions.IgnoreCase)

        mnuVerifySpelling.Enabled = tokenPattern.IsMatch(rtbTranscript.Text)
    End Sub

    Private Sub VerifySelectedAuditItem()
        If lvAuditNotes.SelectedItems.Count = 0 Then
            Return
        End If

        Dim selectedItem As ListViewItem = lvAuditNotes.SelectedItems(0)
        Dim selectedEntry As AuditEntry = TryCast(selectedItem.Tag, AuditEntry)

        If selectedEntry IsNot Nothing Then
            VerifyToken(selectedEntry)

            ' The row is removed whether or not any asterisk was actually deleted.
            lvAuditNotes.Items.Remove(selectedItem)

            rtbTranscript.Focus()
        End If
    End Sub

    Private Sub cmsAuditNotes_Opening(sender As Object, e As CancelEventArgs) Handles cmsAuditNotes.Opening
        ' Refresh enabled state whenever the menu opens
        If lvAuditNotes.SelectedItems.Count = 0 Then
            ' Cancelling the event keeps the menu from appearing when no row is selected.
            e.Cancel = True
            Return
        End If

        ' Checks the row's displayed token, which is the first entry's raw Token, rather than the
        ' key used to merge rows.
        Dim selectedText As String = lvAuditNotes.SelectedItems(0).Text

        mnuVerifySpelling.Enabled = TokenIsFlagged(selectedText)
    End Sub

    ''' <summary>
    ''' True only when an occurrence, found case-insensitively, is followed directly by '*'. Unlike
    ''' VerifyToken, this check applies no word-boundary test and allows no punctuation in between.
    ''' For example, "teh,*" returns False for "teh".
    ''' </summary>
    Private Function TokenIsFlagged(token As String) As Boolean
        Dim txt As String = rtbTranscript.Text
        If String.IsNullOrWhiteSpace(txt) Then Return False

        Dim startIndex As Integer = txt.IndexOf(token, StringComparison.OrdinalIgnoreCase)

        While startIndex <> -1
            Dim checkIndex As Integer = startIndex + token.Length
            If checkIndex < txt.Length AndAlso txt(checkIndex) = "*"c Then
                Return True
            End If
            startIndex = txt.IndexOf(token, startIndex + token.Length, StringComparison.OrdinalIgnoreCase)
        End While

        Return False
    End Function

    Private Function GetSeverityImageIndex(severity As Form1.AuditReasonSeverity) As Integer
        Select Case severity
            Case Form1.AuditReasonSeverity.Ignore : Return IMG_IGNORE
            Case Form1.AuditReasonSeverity.Low : Return IMG_LOW
            Case Form1.AuditReasonSeverity.Medium : Return IMG_MEDIUM
            Case Form1.AuditReasonSeverity.High : Return IMG_HIGH
            ' Severities outside the four known values share the medium icon.
            Case Else : Return IMG_MEDIUM
        End Select
    End Function

    ''' <summary>
    ''' Switches the toggle image and the transcript's ReadOnly state together.
    ''' </summary>
    Private Sub cbAllowEditing_CheckedChanged(sender As Object, e As EventArgs) Handles cbAllowEditing.CheckedChanged

        If cbAllowEditing.Checked Then

            cbAllowEditing.ImageIndex = TOGGLE_ON

            rtbTranscript.ReadOnly = False

        Else

            cbAllowEditing.ImageIndex = TOGGLE_OFF

            rtbTranscript.ReadOnly = True

        End If

    End Sub

    Private Sub btnCopyToClipboard_Click(sender As Object, e As EventArgs) Handles btnCopyToClipboard.Click
        If String.IsNullOrWhiteSpace(rtbTranscript.Text) Then Exit Sub

        Try
            Dim clipboardPackage As New DataObject()
            ' Both RTF and plain Unicode text are placed on the clipboard, so each paste target
            ' can pick the format it supports. Passing True keeps the data on the clipboard after
            ' the application exits.
            clipboardPackage.SetData(DataFormats.Rtf, rtbTranscript.Rtf)
            clipboardPackage.SetData(DataFormats.UnicodeText, rtbTranscript.Text)

            Clipboard.SetDataObject(clipboardPackage, True)

            btnCopyToClipboard.Text = "Copied!"

            ' A one-shot timer restores the button caption after one second, then stops and
            ' disposes itself inside its own Tick handler.
            Dim revertTextTimer As New Timer With {.Interval = 1000}
            AddHandler revertTextTimer.Tick, Sub()
                                                 btnCopyToClipboard.Text = "Copy Transcript to Clipboard"
                                                 revertTextTimer.Stop()
                                                 revertTextTimer.Dispose()
                                             End Sub
            revertTextTimer.Start()

        Catch ex As Exception
            MessageBox.Show("Unable to copy transcript to clipboard.", "Clipboard Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub QuaraNoTranscriptViewer_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' Closing goes ahead silently when no file is attached or the RTF still equals the
        ' snapshot.
        If _thisFile Is Nothing OrElse String.Equals(rtbTranscript.Rtf, _OriginalRtf, StringComparison.Ordinal) Then
            Return
        End If

        Dim userChoice As MsgBoxResult =
            MsgBox("Transcript has been modified.  Do you want to update the server?",
                   MsgBoxStyle.YesNoCancel, "Transcrfipt Edited")

        If userChoice = MsgBoxResult.Cancel Then
            ' Cancel keeps the form open. No lets the close go ahead and discards the edits.
            e.Cancel = True
        ElseIf userChoice = MsgBoxResult.Yes Then
            ' Keep the window open until the save has finished
            e.Cancel = True
            ' The close is cancelled first and retried by BeginAsyncSaveAndClose only after a
            ' successful save.
            BeginAsyncSaveAndClose()
        End If

    End Sub

    ''' <summary>
    ''' Declared Async Sub, so errors must be caught here; a failed save only shows a message and
    ''' leaves the window open.
    ''' </summary>
    Private Async Sub BeginAsyncSaveAndClose()
        Try
            ' The edited RTF is stored under "BeautifiedRTF" in the metadata dictionary. The
            ' Metadata JSON string is then rebuilt so the upload carries the change.
            _thisfile.MetadataDictionary("BeautifiedRTF") = rtbTranscript.Rtf
            _thisfile.Metadata = JsonConvert.SerializeObject(_thisFile.MetadataDictionary)
            Dim success As Boolean = Await UpdateFileProperties(_thisFile, _thisFile.projectId, _thisFile.fileId)

            If success Then
                ' The snapshot is updated before Close, so the Closing handler sees no change and
                ' does not prompt again.
                _OriginalRtf = rtbTranscript.Rtf
                Close()
            Else
                MsgBox("Failed to update the server. The window will remain open.", MsgBoxStyle.Critical, "Save Failed")
            End If
        Catch ex As Exception
            MsgBox("An error occurred while saving. The window will remain open.", MsgBoxStyle.Critical,
                   "Save Failed")
        End Try
    End Sub

    ''' <summary>
    ''' Sends the file, converted to SendFile and serialized as JSON, in an authenticated PUT. It
    ''' returns True only for a success status code; any other status or exception yields False.
    ''' </summary>
    Private Async Function UpdateFileProperties(file As NFile, projectId As Integer, fileId As String) As Task(Of Boolean)
        Try
            Using thisClient As New HttpClient()
                thisClient.Timeout = TimeSpan.FromSeconds(300) ' Set timeout to 5 minutes (300 seconds)

                Dim castfile As SendFile = CType(file.CastAsSendFile(), SendFile)

                ' The bearer token comes from Form1.SavedToken and is set on this short-lived
                ' client only.
                thisClient.DefaultRequestHeaders.Authorization =
                    New AuthenticationHeaderValue("Bearer", Form1.SavedToken)


                Dim jsonContent As String
                Try
                    jsonContent = JsonConvert.SerializeObject(castfile)
                Catch ex As Exception
                    Throw
                End Try

                Dim albContent As New StringContent(jsonContent, Encoding.UTF8, "application/json")

                ' The URL is built from Form1's site and API path plus the project and file ids
                ' passed in.
                Using response As HttpResponseMessage = Await thisClient.PutAsync(
                        $"{Form1.SiteURL}{Form1.ApiPath}/projects/{projectId}/files/{fileId}/update", albContent)

                    If response.IsSuccessStatusCode Then
                        Return True
                    Else
                        Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                        Return False
                    End If
                End Using
            End Using

        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
