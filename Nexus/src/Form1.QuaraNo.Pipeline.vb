' Sends a transcript through two model passes over an HTTP "responses" endpoint and turns
' token-marked plain text into an RTF document. It also adds a confirmed spelling to a project
' from a file list's context menu. Both passes fetch the project details and build participant and
' glossary context from the metadata. They pick a job-specific prompt when one is set and post the
' same request shape with the shared API key and base URL from settings. The audit pass splits its
' reply into transcript and notes. The markup pass returns the extracted text. The RTF formatter
' escapes each line and expands the markup tokens into RTF control words.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

Namespace Nexus
Partial Public Class Form1

    Private Async Function QuaraNo_AuditPass_Plain(
        nf As NFile,
        beautifiedPlain As String
    ) As Task(Of AuditPassResult)

        ' These defaults make every failure path return the input transcript unchanged with an
        ' empty notes list, so callers never receive Nothing from this pass.
        Dim result As New AuditPassResult
        result.AuditedText = beautifiedPlain
        result.AuditNotes = New List(Of AuditEntry)

        Try

            Dim prompt As String
            Dim projectParticipantsText As String = ""
            Dim projectGlossaryText As String = ""

            ' If the details or their metadata are missing, both contexts stay empty strings and
            ' the PARTICIPANTS and SPELLING AUTHORITY sections are sent blank.
            Dim detailsProject As Project =
                Await FetchProjectDetails(nf.projectId)

            If detailsProject IsNot Nothing AndAlso detailsProject.metadata IsNot Nothing Then
                projectParticipantsText = BuildCardiParticipantsContext(detailsProject.metadata.Participants)
                projectGlossaryText = BuildCardiGlossaryContext(detailsProject.metadata.Glossary)
            End If

            ' The job's audit prompt is used only when it is non-blank; otherwise the built-in
            ' prompt is chosen by the diarization flag.
            If promptsForJob IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(promptsForJob.PhaseII_Auditing) Then

                prompt = promptsForJob.PhaseII_Auditing

            Else

                prompt = If(USE_DIARIZATION, LKGV_AuditPass_D, LKGV_AuditPass)

            End If

            Dim userPrompt As String =
        $"### PARTICIPANTS ###
{projectParticipantsText}

### SPELLING AUTHORITY ###
{projectGlossaryText}

### TRANSCRIPT ###
{beautifiedPlain}

### TASK ###
Return the SAME transcript, unchanged, except for appending asterisks (*) where appropriate.
If an Audit Notes epilogue is required, include it exactly as specified.
Do not output anything other than the transcript text and optional epilogue."

            ' "instructions" carries the system prompt and "input" carries the assembled
            ' transcript request; the body is serialized by JObject.ToString() below.
            Dim requestData As New JObject() From {
            {"model", "gpt-5.6-terra"},
            {"instructions", prompt},
            {"input", userPrompt}
        }

            ' A new client is created and disposed on each call. Its 10-minute timeout replaces
            ' the 100-second HttpClient default.
            Using client As New HttpClient()

                client.Timeout = TimeSpan.FromMinutes(10)
                client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", OPENAI_API_KEY)

                Dim content As New StringContent(requestData.ToString(), Encoding.UTF8, "application/json")
                Dim response = Await client.PostAsync(My.Settings.AiApiUrl & "/v1/responses", content)

                Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                ' On a non-success status, the code shows the status code for 10 seconds and
                ' returns the defaults, leaving the transcript unaudited.
                If Not response.IsSuccessStatusCode Then
                    TimedMessage(Status_Main, $"QUARANO AuditPass failed: {response.StatusCode}", 10000)
                    Return result
                End If

                Dim responseObj As JObject = JObject.Parse(jsonResponse)

                Dim outputText As String = ""

                ' The code walks every output item and every content part, concatenating the text
                ' of parts typed "output_text" and skipping other parts. If no such part exists,
                ' outputText stays empty and the else branch sets AuditedText to an empty string
                ' rather than the input.
                If responseObj("output") IsNot Nothing Then

                    For Each item As JToken In responseObj("output")

                        If item("content") IsNot Nothing Then

                            For Each part As JToken In item("content")

                                If part("type") IsNot Nothing AndAlso part("type").ToString() = "output_text" Then
                                    outputText &= part("text").ToString()
                                End If
                            Next
                        End If
                    Next
                End If

                ' Check for epilogue delimiter
                If outputText.Contains("=== AUDIT NOTES ===") Then
                    ' Only the first delimiter counts. For "ABC\n=== AUDIT NOTES ===\n- x", the
                    ' index is 4, so the transcript is "ABC\n" trimmed to "ABC". The notes start
                    ' at 4 + 19 = 23 and are trimmed to "- x".
                    Dim delimiterIndex As Integer = outputText.IndexOf("=== AUDIT NOTES ===")

                    ' Extract transcript (everything before delimiter)
                    result.AuditedText = outputText.Substring(0, delimiterIndex).TrimEnd()

                    ' Extract audit notes (everything after delimiter)
                    Dim notesSection As String = outputText.Substring(delimiterIndex + "=== AUDIT NOTES ===".Length).Trim()

                    ' Parse audit notes into AuditEntry objects
                    result.AuditNotes = ParseAuditNotes(notesSection)

                Else
                    ' No epilogue - entire response is the audited transcript
                    result.AuditedText = outputText
                End If

                Return result

            End Using

        Catch ex As Exception

            ' This covers network errors, the timeout, and JSON parse failures alike. The result
            ' still holds the input text and no notes.
            TimedMessage(Status_Main, "QUARANO AuditPass Exception: " & ex.Message, 10000)
            Return result

        End Try

    End Function


    ''' <summary>
    ''' Builds context and sends the request just like the audit pass. It has no diarization variant
    ''' of the fallback prompt, and it returns Nothing on any failure, so callers must check before
    ''' formatting.
    ''' </summary>
    Private Async Function QuaraNo_MarkupPass_Plain(
        nf As NFile,
        auditedPlain As String
    ) As Task(Of String)

        Try

            Dim prompt As String
            Dim projectParticipantsText As String = ""
            Dim projectGlossaryText As String = ""

            Dim detailsProject As Project =
                Await FetchProjectDetails(nf.projectId)

            If detailsProject IsNot Nothing AndAlso detailsProject.metadata IsNot Nothing Then
                projectParticipantsText = BuildCardiParticipantsContext(detailsProject.metadata.Participants)
                projectGlossaryText = BuildCardiGlossaryContext(detailsProject.metadata.Glossary)
            End If

            If promptsForJob IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(promptsForJob.PhaseIII_Markup) Then

                prompt = promptsForJob.PhaseIII_Markup

            Else

                prompt = LKGV_MarkupPass

            End If

            Dim userPrompt As String =
            "### PARTICIPANTS ###
" & projectParticipantsText & "

### SPELLING AUTHORITY ###
" & projectGlossaryText & "

### TRANSCRIPT ###
" & auditedPlain & "

### TASK ###
Return the SAME transcript, unchanged, except for inserting explicit semantic markup tokens where appropriate.
Do not correct wording.
Do not remove or add text.
Do not explain your choices.
Do not output anything other than the transcript text."

            Dim requestData As New JObject() From {
            {"model", "gpt-5.6-terra"},
            {"instructions", prompt},
            {"input", userPrompt}
        }

            Using client As New HttpClient()

                client.Timeout = TimeSpan.FromMinutes(10)
                client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", OPENAI_API_KEY)

                Dim content As New StringContent(requestData.ToString(), Encoding.UTF8, "application/json")
                Dim response = Await client.PostAsync(My.Settings.AiApiUrl & "/v1/responses", content)

                Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                If Not response.IsSuccessStatusCode Then
                    TimedMessage(Status_Main, $"QUARANO MarkupPass failed: {response.StatusCode}", 10000)
                    Return Nothing
                End If

                Dim responseObj As JObject = JObject.Parse(jsonResponse)

                ' Reading the output text is left to ExtractResponsesOutputText instead of the
                ' inline loop used by the audit pass.
                Return ExtractResponsesOutputText(responseObj)

            End Using

        Catch ex As Exception

            TimedMessage(Status_Main, "QUARANO MarkupPass Exception: " & ex.Message, 10000)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' The method contains no Await, so it runs synchronously and returns a completed task. The
    ''' header declares ANSI, a default language LCID, and a single Courier New font f0 at fs24
    ''' (half-points, so 12 pt).
    ''' </summary>
    Private Async Function QuaraNo_FormatToRtf(
        plainText As String,
        speakerBolding As Boolean
    ) As Task(Of String)

        Dim rtf As New StringBuilder()

        rtf.Append("{\rtf1")
        rtf.Append("\ansi")
        rtf.Append("\deflang")
        rtf.Append(QuaraNo_DefaultRtfLanguageLcid)
        rtf.Append("{\fonttbl{\f0 Courier New;}}")
        rtf.Append("\f0\fs24")
        rtf.AppendLine()

        ' CRLF is normalized to LF before splitting. A lone CR is not a separator, and blank or
        ' whitespace-only lines are skipped, so each paragraph comes from a non-blank line.
        Dim lines() As String =
            plainText.Replace(vbCrLf, vbLf).Split({vbLf}, StringSplitOptions.None)

        For Each line In lines

            If String.IsNullOrWhiteSpace(line) Then Continue For

            Dim rtfLine As String = line
            ' Backslashes are escaped before braces. For "a{b" this order gives "a\{b"; the
            ' reverse order would double the brace escape's backslash into "a\\{b", which leaves a
            ' literal backslash and an unescaped brace.
            rtfLine = rtfLine.Replace("\", "\\")
            rtfLine = rtfLine.Replace("{", "\{")
            rtfLine = rtfLine.Replace("}", "\}")

            ' SPEAKER text is wrapped in \b…\b0 only when bolding is on; otherwise the identity
            ' lambda keeps the text as is. The trailing spaces end each control word so it does
            ' not merge with the following text.
            rtfLine =
                ReplaceToken(rtfLine, "SPEAKER", If(speakerBolding, Function(t) "\b " & t & "\b0 ", Function(t) t))

            rtfLine =
                ReplaceToken(rtfLine, "ITALIC", Function(t) "\i " & t & "\i0 ")

            ' SUP and SUB both close with \nosupersub, which resets either raised or lowered text
            ' to the baseline.
            rtfLine =
                ReplaceToken(rtfLine, "SUP", Function(t) "\super " & t & "\nosupersub ")

            rtfLine =
                ReplaceToken(rtfLine, "SUB", Function(t) "\sub " & t & "\nosupersub ")

            rtfLine = ReplaceLanguageTokens(rtfLine)

            ' Each kept line becomes a tab-indented paragraph ended by \par.
            rtf.Append("\tab ")
            rtf.Append(rtfLine)
            rtf.Append("\par")

        Next

        ' This brace closes the group opened by {\rtf1.
        rtf.Append("}")

        Return rtf.ToString()

    End Function

    ''' <summary>
    ''' The ContextMenuStrip's Tag supplies the ListView. The project and its id are then read from
    ''' that ListView's own TagData, not from the menu's.
    ''' </summary>
    Private Async Sub AddSpelling_Click(sender As Object, e As EventArgs)

        Dim ownerMenu As ContextMenuStrip = CType(CType(sender, ToolStripMenuItem).Owner, ContextMenuStrip)

        ' Retrieve TagData
        Dim nTagData As TagData = CType(ownerMenu.Tag, TagData)

        ' Retrieve belonging ListView
        Dim fileListView As ListView = nTagData.ListView

        Dim Spelling_Add_Form As New SpellingBox(False)

        If Spelling_Add_Form.ShowDialog() = DialogResult.OK Then

            Dim tempSpelling As String = Spelling_Add_Form.Spelling

            ' If the dialog returns OK with an empty spelling, nothing is added and no server call
            ' is made.
            If Not String.IsNullOrEmpty(tempSpelling) Then

                ' Create new Spellings object
                Dim Spellings = New Spellings() With {
                .Spelling = tempSpelling,
                .Confirmed = True,
                .SubmittedBy = Me.MyUserID,
                .SubmittedAt = Now.ToUniversalTime()
                }

                ' Retrieve project
                Dim updatedProject As Project = CType(fileListView.Tag, TagData).project
                Dim updatedProjectId As Integer = CType(fileListView.Tag, TagData).projectId
                updatedProject.metadata.SpellingList.Add(Spellings)

                ' Update Project metadata cache
                nTagData = EditTagData(nTagData, "project", updatedProject)

                ' Update Project metadata on server
                If Await UpdateProject(updatedProject, updatedProjectId) Then
                    ' Update Tag in ListView
                    fileListView.Tag = nTagData

                    ' Update ListView graphic display
                    RefreshControl(fileListView)
                Else
                    ' On failure, the ListView's Tag and display are left as they were, and the
                    ' message shows for 10 seconds.
                    TimedMessage(Status_Main, "Spelling List was not updated.", 10000)
                End If

            End If
        End If


    End Sub



End Class
End Namespace
