' Cleans a transcript through a remote text-generation endpoint in up to two passes, IA then IB,
' each returning plain text. The two-phase method and the single-phase IA and IB methods all
' follow the same steps. Each fetches project metadata, turns participants and glossary into
' context strings, and picks a job-specific prompt or falls back to a stored default. Each then
' hands everything to the shared request method. In the two-phase path the IA output becomes the
' IB input. Errors and non-success responses show a ten-second status message and reach the caller
' as Nothing rather than as an exception.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Text

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' =====================================
    '  QUARANO Two-Phase Beauty Pass (string-based)
    '  Raw transcript (string) -> IA cleanup -> IB cleanup (string)
    ' =====================================
    Private Async Function QuaraNo_BeautyPass_TwoPhase(nf As NFile, rawTranscript As String, logsPlain As String) As Task(Of String)

        Try
            ' If the project or its metadata is missing, both context strings stay empty, and the
            ' passes still run with blank PARTICIPANTS and SPELLING AUTHORITY sections.
            Dim projMeta As Project = Await FetchProjectDetails(nf.projectId)
            Dim participantsContext As String = ""
            Dim glossaryContext As String = ""

            If projMeta IsNot Nothing AndAlso projMeta.metadata IsNot Nothing Then
                participantsContext = BuildCardiParticipantsContext(projMeta.metadata.Participants)
                glossaryContext = BuildCardiGlossaryContext(projMeta.metadata.Glossary)
            End If

            Dim baseAfterPrompt As String
            ' The job-level IA prompt is used only when it is non-blank; Nothing, empty or
            ' whitespace falls back to the default IA constant.
            baseAfterPrompt =
                If(promptsForJob IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(promptsForJob.PhaseIA_Cleanup),
                   promptsForJob.PhaseIA_Cleanup,
                   LKGV_BeautyPass_IA)

            ' Same fallback rule for IB, keyed on the entities prompt field rather than the
            ' cleanup field.
            Dim ibAfterPrompt As String =
                If(promptsForJob IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(promptsForJob.PhaseIB_Entities),
                   promptsForJob.PhaseIB_Entities,
                   LKGV_BeautyPass_IB)

            Dim iaCleaned As String = Await ExecuteQuaraNoResponsesPass(
                baseAfterPrompt,
                rawTranscript,
                logsPlain,
                participantsContext,
                glossaryContext,
                "BeautyPass IA"
            )

            ' A blank IA result stops the chain so IB is never sent an empty transcript. This
            ' covers Nothing from a failed call, and an empty string when the response held no
            ' output_text parts.
            If String.IsNullOrWhiteSpace(iaCleaned) Then
                Return Nothing
            End If

            ' IB reads the IA output, not the raw transcript, with the same logs and context
            ' strings.
            Dim ibCleaned As String = Await ExecuteQuaraNoResponsesPass(
                ibAfterPrompt,
                iaCleaned,
                logsPlain,
                participantsContext,
                glossaryContext,
                "BeautyPass IB"
            )

            ' An empty or whitespace IB result is turned into Nothing, so callers of the two-phase
            ' method only need to test for Nothing.
            If String.IsNullOrWhiteSpace(ibCleaned) Then
                Return Nothing
            End If

            Return ibCleaned

        Catch ex As Exception
            ' Also catches failures from the metadata fetch, which happens outside the pass
            ' method's own handler.
            TimedMessage(Status_Main, "QUARANO BeautyPass TwoPhase Exception: " & ex.Message, 10000)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sends one cleanup pass as a single POST. Returns the concatenated text of the response's
    ''' output_text parts, an empty string when none are present, or Nothing on an HTTP failure or
    ''' any exception.
    ''' </summary>
    Private Async Function ExecuteQuaraNoResponsesPass(
        systemPrompt As String,
        transcriptBody As String,
        logsPlain As String,
        cardiContext As String,
        glossaryContext As String,
        phaseLabel As String) As Task(Of String)

        ' The section order is participants, spelling authority, transcript, speaker log, then the
        ' task line. The same layout is used for both phases; only the transcript body and system
        ' prompt differ.
        Try
            ' Assemble the effective user prompt from metadata, system instructions, and source transcript
            Dim userPrompt As String =
                            "### PARTICIPANTS ###" & vbCrLf &
                            cardiContext & vbCrLf & vbCrLf &
                            "### SPELLING AUTHORITY ###" & vbCrLf &
                            glossaryContext & vbCrLf & vbCrLf &
                            "### RAW TRANSCRIPT ###" & vbCrLf &
                            transcriptBody & vbCrLf & vbCrLf &
                            "### SPEAKER LOG ###" & vbCrLf &
                            logsPlain & vbCrLf & vbCrLf &
                            "### TASK ###" & vbCrLf &
                            "Return ONLY the corrected transcript in plain text (no RTF, no markdown)."

            ' Only a label equal to "BeautyPass IB", ignoring case, switches to the second model
            ' string. The label therefore picks the model as well as the status text, and any
            ' other label, including blank, uses the first.
            Dim taskModel As String = "gpt-5.6-terra"

            ' Use Sol mode for the IB pass
            If Not String.IsNullOrWhiteSpace(phaseLabel) AndAlso phaseLabel.Equals("BeautyPass IB", StringComparison.OrdinalIgnoreCase) Then
                taskModel = "gpt-5.6-sol"
            End If

            ' The system prompt travels as "instructions" and the assembled text as "input".
            Dim payload As New JObject From {
                {"model", taskModel},
                {"instructions", systemPrompt},
                {"input", userPrompt}
            }

            ' A new client is created and disposed for each pass.
            Using client As New HttpClient()
                ' A request running past ten minutes throws, and the handler below turns that into
                ' a status message and Nothing.
                client.Timeout = TimeSpan.FromMinutes(10)
                client.DefaultRequestHeaders.Authorization =
                    New AuthenticationHeaderValue("Bearer", OPENAI_API_KEY)

                Dim contentHttp As New StringContent(payload.ToString(), Encoding.UTF8, "application/json")
                Dim response As HttpResponseMessage =
                    Await client.PostAsync(My.Settings.AiApiUrl & "/v1/responses",
                                           contentHttp)

                Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                ' On a non-success status, only the status code is shown; the body read above is
                ' discarded.
                If Not response.IsSuccessStatusCode Then
                    TimedMessage(Status_Main,
                                 $"QUARANO {phaseLabel} failed: {response.StatusCode}",
                                 10000)
                    Return Nothing
                End If

                ' A body that is not a JSON object makes Parse throw, which lands in the exception
                ' handler.
                Dim root As JObject = JObject.Parse(jsonResponse)
                Dim aggregated As String = ""

                ' Walks every output item, then every content part, appending only parts typed
                ' output_text, in order and with no separator. For example, parts "Hello " and
                ' "world." give "Hello world.", while a reasoning-type item without content is
                ' skipped.
                If root("output") IsNot Nothing Then
                    For Each item In root("output")
                        If item("content") IsNot Nothing Then
                            For Each [sub] In item("content")
                                If [sub]("type") IsNot Nothing AndAlso [sub]("type").ToString() = "output_text" Then
                                    aggregated &= [sub]("text").ToString()
                                End If
                            Next
                        End If
                    Next
                End If

                ' This can be an empty string when the response held no matching parts; callers
                ' decide whether that counts as failure.
                Return aggregated
            End Using

        Catch ex As Exception
            TimedMessage(Status_Main,
                         $"QUARANO {phaseLabel} Exception: {ex.Message}",
                         10000)
            Return Nothing
        End Try
    End Function


    ' =====================================
    '  QUARANO Phase IA: Primary Cleanup (string-based)
    '  Raw transcript (string) -> Cleaned transcript (string)
    ' =====================================
    Private Async Function QuaraNo_BeautyPass_IA(nf As NFile,
                                                  rawTranscript As String,
                                                  logsPlain As String) As Task(Of String)

        Try
            ' Same metadata and context building as the two-phase method, repeated so IA can run
            ' on its own.
            Dim projMeta As Project = Await FetchProjectDetails(nf.projectId)
            Dim participantsContext As String = ""
            Dim glossaryContext As String = ""

            If projMeta IsNot Nothing AndAlso projMeta.metadata IsNot Nothing Then
                participantsContext = BuildCardiParticipantsContext(projMeta.metadata.Participants)
                glossaryContext = BuildCardiGlossaryContext(projMeta.metadata.Glossary)
            End If

            Dim iaAfterPrompt As String =
            If(promptsForJob IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(promptsForJob.PhaseIA_Cleanup),
               promptsForJob.PhaseIA_Cleanup,
               LKGV_BeautyPass_IA)

            Dim iaCleaned As String = Await ExecuteQuaraNoResponsesPass(
            iaAfterPrompt,
            rawTranscript,
            logsPlain,
            participantsContext,
            glossaryContext,
            "BeautyPass IA"
        )

            ' Returned as is, including an empty string, without the blank check the two-phase
            ' method applies.
            Return iaCleaned

        Catch ex As Exception
            TimedMessage(Status_Main, "QUARANO BeautyPass IA Exception: " & ex.Message, 10000)
            Return Nothing
        End Try
    End Function

    ' =====================================
    '  QUARANO Phase IB: second cleanup pass (string-based)
    '  IA-cleaned transcript + prompt -> cleaned transcript
    ' =====================================
    Private Async Function QuaraNo_BeautyPass_IB(nf As NFile,
                                                  phaseIATranscript As String,
                                                  logsPlain As String) As Task(Of String)

        Try
            ' Builds the same context again, so running IA and then IB separately fetches project
            ' details twice.
            Dim projMeta As Project = Await FetchProjectDetails(nf.projectId)
            Dim participantsContext As String = ""
            Dim glossaryContext As String = ""

            If projMeta IsNot Nothing AndAlso projMeta.metadata IsNot Nothing Then
                participantsContext = BuildCardiParticipantsContext(projMeta.metadata.Participants)
                glossaryContext = BuildCardiGlossaryContext(projMeta.metadata.Glossary)
            End If

            Dim ibAfterPrompt As String =
            If(promptsForJob IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(promptsForJob.PhaseIB_Entities),
               promptsForJob.PhaseIB_Entities,
               LKGV_BeautyPass_IB)

            ' The label passed here selects the second model inside the pass method.
            Dim ibCleaned As String = Await ExecuteQuaraNoResponsesPass(
            ibAfterPrompt,
            phaseIATranscript,
            logsPlain,
            participantsContext,
            glossaryContext,
            "BeautyPass IB"
        )

            ' Like the IA method, an empty result passes through unchanged rather than becoming
            ' Nothing.
            Return ibCleaned

        Catch ex As Exception
            TimedMessage(Status_Main, "QUARANO BeautyPass IB Exception: " & ex.Message, 10000)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
