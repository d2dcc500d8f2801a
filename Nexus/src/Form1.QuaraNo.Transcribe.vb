' Transcribes an audio file through a remote transcription endpoint, cutting long recordings into
' client-side chunks, and runs a proofing pass that rewrites a raw transcript using project
' context. The chunked path measures the duration and sends short audio straight through. Longer
' audio becomes chunk descriptors; each chunk is extracted to its own file, sent through the same
' single-file method, and the results are merged before the chunk files and their emptied folder
' are removed. The proofing pass gathers participants and glossary text, picks rules, posts a
' sectioned prompt and joins the returned text parts. Failures are shown to the user and come back
' as Nothing.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Xml
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns the merged transcript, or Nothing as soon as any chunk comes back blank, and throws
    ''' when no chunks are built. The merge uses the order of the chunk list.
    ''' </summary>
    Private Async Function QuaraNo_TranscribeWithClientChunking(audioPath As String, transcriptionPrompt As String) As Task(Of String)

        ' Get audio duration first
        Dim durationSeconds As Double = GetAudioDurationSeconds(audioPath)
        ' If audio is within OpenAI/API limit, transcribe directly
        If durationSeconds <= QuaraNoDirectTranscriptionLimitSeconds Then
            ' This early return comes before the Try, so the direct path does no chunk cleanup.
            Return Await QuaraNo_Transcribe(audioPath, transcriptionPrompt)

        End If
        Dim chunks As List(Of QuaraNoTranscriptionChunk) = BuildQuaraNoTranscriptionChunks(audioPath, durationSeconds)

        ' An empty chunk list would otherwise merge nothing and look like a silent transcription.
        If chunks.Count = 0 Then
            Throw New ApplicationException("No transcription chunks were created.")

        End If

        ReportProgress("transcribe", "Transcribing audio", $"Splitting audio into {chunks.Count} chunks", False, False)

        ' The Finally block attempts cleanup whether the loop completes, returns early on a blank
        ' chunk, or throws during extraction or upload.
        Try

            For Each chunk In chunks
                ReportProgress("transcribe", "Transcribing audio", $"Preparing chunk {chunk.Index + 1} of {chunks.Count}", False, False)

                ' Each chunk file is extracted just before its upload. Files from earlier chunks
                ' stay on disk until the Finally block.
                ExtractAudioChunkForTranscription(audioPath, chunk.Path, chunk.StartSeconds, chunk.DurationSeconds)
                ReportProgress("transcribe", "Transcribing audio", $"Transcribing chunk {chunk.Index + 1} of {chunks.Count}", False, False)

                chunk.Transcript = Await QuaraNo_Transcribe(chunk.Path, transcriptionPrompt)

                ' A blank chunk aborts the whole job instead of merging a transcript with a gap.
                ' QuaraNo_Transcribe returns Nothing after its own error box, so upload failures
                ' also end here.
                If String.IsNullOrWhiteSpace(chunk.Transcript) Then

                    Return Nothing

                End If

            Next

            ReportProgress("transcribe", "Transcribing audio", "Merging chunk transcripts", False, False)

            Return MergeQuaraNoChunkTranscripts(chunks.Select(Function(c) c.Transcript))

        Finally

            For Each chunk In chunks

                Try

                    ' Each delete has its own Try, so one locked file does not stop deletion of
                    ' the rest.
                    If Not String.IsNullOrWhiteSpace(chunk.Path) AndAlso System.IO.File.Exists(chunk.Path) Then
                        System.IO.File.Delete(chunk.Path)

                    End If


                Catch
                End Try

            Next

            Try
                ' The folder comes from the first chunk's path, which assumes every chunk file
                ' sits in that same folder.
                Dim chunkDirectoryPath As String = chunks.FirstOrDefault()?.Path

                If Not String.IsNullOrWhiteSpace(chunkDirectoryPath) Then
                    Dim chunkDirectory As String = System.IO.Path.GetDirectoryName(chunkDirectoryPath)

                    ' The folder is deleted only when it is empty, so any other entries in it are
                    ' left in place.
                    If Directory.Exists(chunkDirectory) AndAlso Not Directory.EnumerateFileSystemEntries(chunkDirectory).Any() Then
                        Directory.Delete(chunkDirectory)

                    End If

                End If


            Catch
            End Try

        End Try

    End Function

    ''' <summary>
    ''' Posts one file as multipart form data and returns the "text" property of the JSON reply. A
    ''' non-success status throws with the response body as its message. That, and any other
    ''' exception, shows a critical message box and yields Nothing.
    ''' </summary>
    Private Async Function QuaraNo_Transcribe(audioPath As String, transcriptionPrompt As String) As Task(Of String)

        Dim returnString As String
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(QuaraNoChunkStrideSeconds)
                client.DefaultRequestHeaders.Authorization =
                    New AuthenticationHeaderValue("Bearer", OPENAI_API_KEY)
                Using content As New MultipartFormDataContent()

                    ' Prepare the file content
                    Dim fileBytes As Byte() = File.ReadAllBytes(audioPath)
                    Dim fileContent As New ByteArrayContent(fileBytes)
                    ' The part is always labelled audio/wav, whatever the file's extension.
                    fileContent.Headers.ContentType = MediaTypeHeaderValue.Parse("audio/wav")
                    content.Add(fileContent, "file", System.IO.Path.GetFileName(audioPath))
                    content.Add(New StringContent("gpt-transcribe"), "model")
                    content.Add(New StringContent("json"), "response_format")
                    content.Add(New StringContent("transcription"), "task")

                    ' Balanced and MaxCoverage send server-side VAD settings as a JSON string.
                    ' MaxCoverage uses a lower threshold (0.3 vs 0.35) and longer prefix padding
                    ' (500 vs 400 ms). MaxQuality sends no chunking_strategy field, and neither
                    ' does any other value, since there is no Case Else.
                    Select Case CardiChunkingStrategy

                        Case ChunkingStrategies.Balanced

                            content.Add(New StringContent("{""type"":""server_vad"",""prefix_padding_ms"":400,""silence_duration_ms"":1500,""threshold"":0.35}"), "chunking_strategy")

                        Case ChunkingStrategies.MaxCoverage

                            content.Add(New StringContent("{""type"":""server_vad"",""prefix_padding_ms"":500,""silence_duration_ms"":1500,""threshold"":0.3}"), "chunking_strategy")

                        Case ChunkingStrategies.MaxQuality
                            'Automatic Chunking, no args

                    End Select

                    ' Add the prompt
                    content.Add(New StringContent(transcriptionPrompt), "prompt")
                    Dim response As HttpResponseMessage = Await client.PostAsync(My.Settings.AiApiUrl & "/v1/audio/transcriptions", content)
                    If Not response.IsSuccessStatusCode Then
                        Dim msg As String = Await response.Content.ReadAsStringAsync()
                        Throw New ApplicationException(msg)

                    End If
                    ' Parse the JSON response
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                    Dim json As Newtonsoft.Json.Linq.JObject = JObject.Parse(responseBody)
                    ' The null-conditional yields Nothing when the reply has no "text" property,
                    ' with no error shown.
                    returnString = json("text")?.ToString()


                End Using

            End Using

        Catch ex As Exception

            MsgBox("QUARANO: Exception in transcription:" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Transcription Error")

            Return Nothing

        End Try

        Return returnString
    End Function

    ''' <summary>
    ''' Returns the joined output text, or Nothing on a non-success status or any exception. Both
    ''' are reported on the status bar for 10 seconds.
    ''' </summary>
    Private Async Function QuaraNo_BeautyPass_Plain(
                                        nf As NFile,
                                        rawTranscript As String,
                                        logsPlain As String
                                    ) As Task(Of String)

        Try

            Dim participantsText As String = ""

            Dim glossaryText As String = ""

            ' Pull project metadata when available.

            Dim project As Project = Await FetchProjectDetails(nf.projectId)

            ' A missing project or metadata leaves both context strings empty, but their section
            ' headings are still sent.
            If project IsNot Nothing Then

                If project.metadata IsNot Nothing Then

                    participantsText = BuildCardiParticipantsContext(project.metadata.Participants)

                    glossaryText = BuildCardiGlossaryContext(project.metadata.Glossary)

                End If


            End If


            Dim sourceTranscript As String

            ' With diarization on, the transcript is flattened first and the diarized default
            ' rules are used.
            If USE_DIARIZATION Then

                sourceTranscript = FlattenDiarizedTranscript(rawTranscript)

            Else

                sourceTranscript = rawTranscript

            End If

            Dim systemRules As String

            If USE_DIARIZATION Then

                ' A non-blank job-specific PhaseI_Proofing prompt overrides the built-in default
                ' in both branches.
                systemRules = If((promptsForJob IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(promptsForJob.PhaseI_Proofing)), promptsForJob.PhaseI_Proofing, LKGV_BeautyPass_D)

            Else

                systemRules = If((promptsForJob IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(promptsForJob.PhaseI_Proofing)), promptsForJob.PhaseI_Proofing, LKGV_BeautyPass)

            End If


            ' The prompt has fixed sections: participants, spelling authority, raw transcript,
            ' speaker log, then the task line asking for plain text only.
            Dim prompt As String =
                    "### PARTICIPANTS ###" & vbCrLf &
                    participantsText & vbCrLf & vbCrLf &
        "### SPELLING AUTHORITY ###" & vbCrLf &
                    glossaryText & vbCrLf & vbCrLf &
            "### RAW TRANSCRIPT ###" & vbCrLf &
                    sourceTranscript & vbCrLf & vbCrLf &
            "### SPEAKER LOG ###" & vbCrLf &
                    logsPlain & vbCrLf & vbCrLf &
            "### TASK ###" & vbCrLf &
            "Return ONLY the corrected transcript in plain text (no RTF, no markdown)."

            ' The rules go in "instructions" and the assembled prompt in "input".
            Dim bodyRTF As New JObject From {
                {"model", "gpt-5.6-terra"},
                {"instructions", systemRules},
                {"input", prompt}
                }

            Using client As New HttpClient()

                client.Timeout = TimeSpan.FromMinutes(10)

                client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", OPENAI_API_KEY)

                Dim c As New StringContent(bodyRTF.ToString(), Encoding.UTF8, "application/json")

                Dim rResponse As HttpResponseMessage = Await client.PostAsync(My.Settings.AiApiUrl & "/v1/responses", c)

                Dim rString As String = Await rResponse.Content.ReadAsStringAsync()

                If Not rResponse.IsSuccessStatusCode Then

                    TimedMessage(Status_Main, $"QUARANO BeautyPlain failed: {rResponse.StatusCode}", 10_000)

                    Return Nothing

                End If

                Dim jRes As JObject = JObject.Parse(rString)

                Dim cardiResponsePlain As String = ""

                ' A reply without "output" throws here and ends in the Catch. Items without a
                ' content array are skipped, and only "output_text" parts are appended, in order,
                ' with no separator.
                For Each o As JToken In jRes("output")

                    If TryCast(o("content"), JArray) Is Nothing Then Continue For

                    For Each content As JToken In o("content")

                        If content("type") IsNot Nothing AndAlso content("type").ToString() = "output_text" Then

                            cardiResponsePlain &= content("text").ToString()

                        End If

                    Next

                Next

                ' An empty string here means the call succeeded but contained no output text,
                ' which differs from the Nothing returned on failure.
                Return cardiResponsePlain

            End Using


        Catch ex As Exception

            TimedMessage(Status_Main, "QUARANO BeautyPlain Exception: " & ex.Message, 10_000)

            Return Nothing

        End Try

    End Function

End Class
End Namespace
