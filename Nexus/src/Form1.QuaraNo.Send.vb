' Turns a stored audio file into a formatted transcript in two stages that share the form's state.
' SendToQuaraNo_RoughDraft gathers settings through a dialog, resolves the prompt set, downloads
' and optionally preprocesses the audio, transcribes it, and saves the rough draft under the
' "QuaraNo" metadata key. Only when that save succeeds does it await SendToQuaraNo_FullProcess,
' which reads the draft back from nf.MetadataDictionary and chains cleanup, entity correction,
' audit, markup and RTF passes, each consuming the previous output. Both methods report to the
' ProgressUI form created in the first stage, using the task keys registered there.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Nexus
Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Intermediate results are written into nf.MetadataDictionary as they are produced, but they
    ''' reach nf.Metadata and the server only after the RTF pass succeeds. Missing or unparseable
    ''' metadata, or a blank result from IA, IB or RTF formatting, ends the run early. A blank
    ''' result from audit or markup falls back to that pass's input instead. Any other exception
    ''' becomes a status message.
    ''' </summary>
    Private Async Function SendToQuaraNo_FullProcess(nf As NFile, lv As ListView) As Task

        Try
            If nf.MetadataDictionary.ContainsKey("QuaraNo") = False Then
                TimedMessage(Status_Main, "QUARANO: No QUARANO metadata found.", 8000)
                Exit Function
            End If

            Dim quaraNo_Object As JObject
            Try
                ' The stored value is converted to text before parsing, so it must be JSON object
                ' text; anything else lands in the Catch and ends the run.
                quaraNo_Object = JObject.Parse(nf.MetadataDictionary("QuaraNo").ToString())
            Catch ex As Exception
                TimedMessage(Status_Main, "QUARANO: Unable to parse QuaraNo metadata.", 8000)
                Exit Function
            End Try

            ' The indexer returns Nothing only when the property is absent; a present JSON null or
            ' empty string passes this check and reaches phase IA as empty or "" text.
            If quaraNo_Object("roughDraft") Is Nothing Then
                TimedMessage(Status_Main, "QUARANO: No rough draft found.", 8000)
                Exit Function
            End If

            Dim roughDraft As String = quaraNo_Object("roughDraft").ToString()

            ' Without a "Notes" entry the passes get an empty logbook and speaker bolding stays
            ' off; with one, the logbook text becomes context for phases IA and IB and its
            ' SpeakerBolding flag later controls RTF formatting.
            Dim logbook As String = ""
            Dim boldSpeakerNames As Boolean = False

            ReportProgress("phase_ia", "Cleaning up transcript", "Analyzing speaker log", False, False)
            If nf.MetadataDictionary.ContainsKey("Notes") Then
                ' Malformed Notes JSON throws here and is reported by the outer Catch as a status
                ' message.
                Dim logbookObj As LogBookSend = JsonConvert.DeserializeObject(Of LogBookSend)(nf.MetadataDictionary("Notes").ToString)
                logbook = Me.LogBookToText(logbookObj, True)
                boldSpeakerNames = logbookObj.SpeakerBolding
            End If

            Dim cardiPIA As String = Await QuaraNo_BeautyPass_IA(nf, roughDraft, logbook)
            If String.IsNullOrWhiteSpace(cardiPIA) Then
                ReportProgress("phase_ia", "", "Phase IA returned nothing.", False, True)
                Exit Function
            End If

            nf.MetadataDictionary("BeautyPlain_IA") = cardiPIA
            ReportProgress("phase_ia", "", "Transcript cleanup complete", True, False)

            ReportProgress("phase_ib", "Correcting names and terms", "Resolving entities and glossary terms", False, False)
            ' Phase IB works on the IA output, not the rough draft, so each pass builds on the
            ' previous correction.
            Dim cardiPIB As String = Await QuaraNo_BeautyPass_IB(nf, cardiPIA, logbook)
            If String.IsNullOrWhiteSpace(cardiPIB) Then
                ReportProgress("phase_ib", "", "Phase IB returned nothing.", False, True)
                Exit Function
            End If

            ' No need to save BeautyPlain_IB; we store it in BeautyPlain instead:
            nf.MetadataDictionary("BeautyPlain") = cardiPIB
            ReportProgress("phase_ib", "", "Names and terms corrected", True, False)

            ' --- QuaraNo: PASS II - Audit Pass (normalized outputs) ---
            TimedMessage(Status_Main, "QUARANO: Reviewing for issues (Phase II)...", 5000)
            ReportProgress("audit", "Reviewing for issues", "Flagging uncertain terms", False, False)

            ' The audit result object carries both the corrected text and separate notes; the
            ' notes travel on to metadata and the viewer, while only the text feeds the markup
            ' pass.
            Dim auditResults As AuditPassResult = Await QuaraNo_AuditPass_Plain(nf, cardiPIB)

            ' An empty audited text is replaced by the IB output so markup always has input; for
            ' example, a blank audit reply means MarkupPlain starts from the same text as
            ' BeautyPlain.
            If String.IsNullOrWhiteSpace(auditResults.AuditedText) Then
                auditResults.AuditedText = cardiPIB
            End If

            ' store audit results in metadata
            nf.MetadataDictionary("AuditPlain") = auditResults.AuditedText
            nf.MetadataDictionary("AuditNotes") = auditResults.AuditNotes

            ReportProgress("audit", "", "Issue review complete", True, False)

            ' --- QuaraNo: PASS III - Markup Pass ---
            TimedMessage(Status_Main, "QUARANO: Formatting intent pass (Phase III)...", 5000)
            ReportProgress("markup", "Formatting transcript", "Applying semantic markup", False, False)

            Dim firstPassResult As String = Await QuaraNo_MarkupPass_Plain(nf, auditResults.AuditedText)
            ' Same fallback rule as the audit: blank markup output passes the audited text through
            ' unchanged to RTF formatting.
            If String.IsNullOrWhiteSpace(firstPassResult) Then firstPassResult = auditResults.AuditedText
            nf.MetadataDictionary("MarkupPlain") = firstPassResult
            ReportProgress("markup", "", "Transcript formatting prepared", True, False)

            ' --- Formatting Pass: Convert markup to RTF ---
            TimedMessage(Status_Main, "QUARANO: Saving final version...", 5000)
            ReportProgress("save_final", "Saving final version", "Generating RTF output", False, False)

            ' The RTF pass receives the markup text and the logbook's bolding flag; an empty reply
            ' stops here, before anything is serialized or saved.
            Dim rtfResult As String = Await QuaraNo_FormatToRtf(firstPassResult, boldSpeakerNames)

            If String.IsNullOrWhiteSpace(rtfResult) Then
                ReportProgress("save_final", "", "Final formatting returned nothing.", False, True)
                TimedMessage(Status_Main, "QUARANO: Phase IV returned nothing.", 8000)
                Return
            End If

            nf.MetadataDictionary("BeautifiedRTF") = rtfResult
            ' Trimming runs after the last metadata key is written and before serialization, so
            ' whatever it removes is left out of the saved JSON.
            TrimQuaraNoWorkingMetadata(nf)

            ' --- Save to file properties ---
            nf.Metadata = JsonConvert.SerializeObject(nf.MetadataDictionary)

            ' UpdateFileProperties receives the record along with its project and file ids; its
            ' Boolean result picks between showing the result and the fallback path.
            If Await UpdateFileProperties(nf, nf.projectId, nf.fileId) Then

                ReportProgress("save_final", "", "Final version saved", True, False)
                ProgressUI.OperationCompleted(True)

                ' --- display result ---
                Dim newViewer = New QuaraNoTranscriptViewer(nf)
                newViewer.Text = "RichText View (Audited)"

                newViewer.SetAuditNotes(auditResults.AuditNotes)

                ' If the generated RTF cannot be loaded, the viewer is cleared, retitled, and
                ' shows the plain audited text instead, so the user still sees a result.
                Try
                    newViewer.LoadRTF(rtfResult)
                Catch ex As Exception
                    newViewer.Text = "RichText View (Plaintext - Audited)"
                    newViewer.Clear()
                    newViewer.LoadTxt(auditResults.AuditedText)
                End Try

                newViewer.Show()

            Else

                ' On a failed save the RTF still exists only in memory, so it is shown and offered
                ' for local saving before the method returns.
                ReportProgress("save_final", "", "Could not save final output", False, True)
                ProgressUI.OperationCompleted(False)
                TimedMessage(Status_Main, "QUARANO: Could not save QUARANO output.", 8000)

                ' Let tech/admin inspect the returned rich text rather than losing it entirely.
                ShowQuaraNoTranscriptResult(nf, rtfResult, auditResults.AuditedText, auditResults.AuditNotes)
                OfferLocalQuaraNoRtfSave(nf, rtfResult)
            End If

        Catch ex As Exception
            TimedMessage(Status_Main, "QUARANO Exception: " & ex.Message, 10000)
        End Try
    End Function

    ''' <summary>
    ''' Collects the run settings, stores them back into the form fields for the next run, then
    ''' produces and saves the rough draft. It continues into the full process only when that save
    ''' succeeds. Temporary audio files are deleted in the Finally block on every exit path,
    ''' including Exit Function.
    ''' </summary>
    Private Async Function SendToQuaraNo_RoughDraft(nf As NFile, listView As ListView) As Task
        ' These defaults are the starting values passed to ResolveLanguageRouting; the dialog is
        ' then seeded with whatever they hold.
        Dim resolvedLanguage As LanguageIdCodes = LanguageIdCodes.English
        Dim resolvedLanguageMode As QuaraNoLanguageMode = QuaraNoLanguageMode.UnilingualDominant
        ResolveLanguageRouting(nf, resolvedLanguage, resolvedLanguageMode)

        ' Maps the stored preset onto the dialog's modes: preprocessing off gives None, Light
        ' gives Light, Aggressive gives Enhanced, and any other preset gives None.
        Dim audioPrepChoice As QuaraNoConfigDialog.AudioPrepModes = If(
            useAudioPreprocessing,
            If(audioPreprocessingMethod = AudioPrepPreset.Light,
               QuaraNoConfigDialog.AudioPrepModes.Light,
               If(audioPreprocessingMethod = AudioPrepPreset.Aggressive,
                  QuaraNoConfigDialog.AudioPrepModes.Enhanced,
                  QuaraNoConfigDialog.AudioPrepModes.None)),
            QuaraNoConfigDialog.AudioPrepModes.None
        )

        Dim chunkingStrategy As ChunkingStrategies = CardiChunkingStrategy

        Using configDialog As New QuaraNoConfigDialog(audioPrepChoice, chunkingStrategy, resolvedLanguage, resolvedLanguageMode)
            If configDialog.ShowDialog() = DialogResult.OK Then
                audioPrepChoice = configDialog.AudioPrepMode
                chunkingStrategy = configDialog.ChunkingStrategy
                resolvedLanguage = configDialog.PrimaryLanguage
                resolvedLanguageMode = configDialog.LanguageMode
            Else
                ' Cancelling returns before a progress form is created or anything is downloaded,
                ' so there is nothing to clean up.
                Exit Function
            End If
        End Using

        ' Reverse mapping of the dialog choice. None turns preprocessing off and still stores
        ' Light as the method (Case Else), so on the next run the off flag alone makes the dialog
        ' show None again.
        useAudioPreprocessing = (audioPrepChoice <> QuaraNoConfigDialog.AudioPrepModes.None)

        Select Case audioPrepChoice
            Case QuaraNoConfigDialog.AudioPrepModes.Light
                audioPreprocessingMethod = AudioPrepPreset.Light
            Case QuaraNoConfigDialog.AudioPrepModes.Enhanced
                audioPreprocessingMethod = AudioPrepPreset.Aggressive
            Case Else
                audioPreprocessingMethod = AudioPrepPreset.Light
        End Select

        ' The chosen chunking strategy is kept in the form field as the default for the next run.
        CardiChunkingStrategy = chunkingStrategy

        Dim localFilePath As String = Nothing
        Dim transcriptionPath As String = Nothing

        Try
            ' Exit Try jumps to Finally with both paths still Nothing, so nothing is deleted.
            If nf Is Nothing Then Exit Try

            ' Every key passed to ReportProgress in this file must be one of the keys registered
            ' below for its row to update.
            ProgressUI = New QuaraNoProgressForm()

            ' InitializeTasks expects (key, friendly name)
            ProgressUI.InitializeTasks(
                New KeyValuePair(Of String, String)() {
                    New KeyValuePair(Of String, String)("prep_audio", "Pre-processing audio"),
                    New KeyValuePair(Of String, String)("transcribe", "Transcribing audio"),
                    New KeyValuePair(Of String, String)("save_rough", "Saving draft"),
                    New KeyValuePair(Of String, String)("phase_ia", "Cleaning up transcript"),
                    New KeyValuePair(Of String, String)("phase_ib", "Correcting names and terms"),
                    New KeyValuePair(Of String, String)("audit", "Reviewing for issues"),
                    New KeyValuePair(Of String, String)("markup", "Formatting transcript"),
                    New KeyValuePair(Of String, String)("save_final", "Saving final version")
                }
            )

            ProgressUI.Show()

            ' Prefer bundle prompts if present
            promptsForJob = Nothing
            Try
                ' Any failure while fetching or copying the bundle is swallowed by the empty
                ' Catch; promptsForJob stays Nothing unless a valid bundle was assigned first.
                Dim pvBundle As GlobalVariable = Await FetchVarA("SystemPrompts", GetType(SystemPromptsBundle))
                If pvBundle IsNot Nothing AndAlso pvBundle.ValueJson IsNot Nothing Then
                    Dim bundle As SystemPromptsBundle = TryCast(pvBundle.ValueJson, SystemPromptsBundle)
                    If IsValidPrompts(bundle) Then promptsForJob = bundle.Prompts
                End If
                ' A valid bundle is kept as the last known good values, the backstop below for a
                ' later run whose fetch fails.
                If promptsForJob IsNot Nothing Then
                    With promptsForJob
                        LKGV_Transcription_EN_UnilingualConfirmed = .Transcription_EN_UnilingualConfirmed
                        LKGV_Transcription_EN_UnilingualDominant = .Transcription_EN_UnilingualDominant
                        LKGV_Transcription_EN_BilingualActive = .Transcription_EN_BilingualActive
                        LKGV_Transcription_FR_UnilingualConfirmed = .Transcription_FR_UnilingualConfirmed
                        LKGV_Transcription_FR_UnilingualDominant = .Transcription_FR_UnilingualDominant
                        LKGV_Transcription_FR_BilingualActive = .Transcription_FR_BilingualActive
                        LKGV_BeautyPass_IA = .PhaseIA_Cleanup
                        LKGV_BeautyPass_IB = .PhaseIB_Entities
                        LKGV_BeautyPass = .PhaseI_Proofing
                        LKGV_AuditPass = .PhaseII_Auditing
                        LKGV_MarkupPass = .PhaseIII_Markup
                        LKGV_FormattingPass = .PhaseIV_RtfFormatting
                    End With
                End If
            Catch
            End Try

            ' Fallback to per-variable getters (liveKernel backstop)
            If promptsForJob Is Nothing Then
                ' Without a valid bundle, the job uses the last-known-good fields, which hold the
                ' values copied from the most recent valid bundle or else their initial values.
                promptsForJob = New PromptSet With {
                .Transcription_EN_UnilingualConfirmed = LKGV_Transcription_EN_UnilingualConfirmed,
                .Transcription_EN_UnilingualDominant = LKGV_Transcription_EN_UnilingualDominant,
                .Transcription_EN_BilingualActive = LKGV_Transcription_EN_BilingualActive,
                .Transcription_FR_UnilingualConfirmed = LKGV_Transcription_FR_UnilingualConfirmed,
                .Transcription_FR_UnilingualDominant = LKGV_Transcription_FR_UnilingualDominant,
                .Transcription_FR_BilingualActive = LKGV_Transcription_FR_BilingualActive,
                .PhaseIA_Cleanup = LKGV_BeautyPass_IA,
                .PhaseIB_Entities = LKGV_BeautyPass_IB,
                .PhaseI_Proofing = LKGV_BeautyPass,
                .PhaseII_Auditing = LKGV_AuditPass,
                .PhaseIII_Markup = LKGV_MarkupPass,
                .PhaseIV_RtfFormatting = LKGV_FormattingPass
            }
            End If

            ' --- download file ---
            localFilePath = Path.Combine(Path.GetTempPath(), nf.physical_file_name)
            ' The temp file is named after the record's physical file name, so runs on the same
            ' file reuse and overwrite the same path.
            Await DownloadFile(nf.projectId, nf.fileId, localFilePath)

            ' --- audio preprocessing (optional) ---
            transcriptionPath = Nothing

            If useAudioPreprocessing Then
                ReportProgress("prep_audio", "Preparing audio for transcription", "Applying audio enhancements", False, False)

                ' The download is checked only on the preprocessing path; Exit Try still runs
                ' Finally to remove any partial files.
                If Not File.Exists(localFilePath) Then
                    TimedMessage(Status_Main, "QUARANO: Download failed.", 6000)
                    Exit Try
                End If

                ' The preprocessed copy sits next to the download with a "_prep.mp3" suffix, for
                ' example talk.wav becomes talk_prep.mp3 in the temp folder.
                transcriptionPath = Path.Combine(
                Path.GetDirectoryName(localFilePath),
                Path.GetFileNameWithoutExtension(localFilePath) & "_prep.mp3")

                Try
                    PreprocessAudioForTranscription(localFilePath, transcriptionPath, audioPreprocessingMethod, 120)
                Catch ex As Exception
                    TimedMessage(Status_Main, "QUARANO: Audio preprocessing failed. See logs.", 6000)
                    ReportProgress("prep_audio", "", "Audio preprocessing failed.", False, True)
                    ' Exit Function inside Try still runs Finally, so both the download and any
                    ' partial _prep file are deleted.
                    Exit Function
                End Try
            Else
                ReportProgress("prep_audio", "Preparing audio for transcription", "Using original audio", False, False)
                ' Without preprocessing, both path variables point to the same downloaded file,
                ' which the cleanup loop deletes once.
                transcriptionPath = localFilePath
            End If

            If useAudioPreprocessing Then
                ReportProgress("prep_audio", "", "Audio ready.", True, False)
            Else
                ReportProgress("prep_audio", "", "Skipped.", True, False)
            End If

            ' --- pick transcription prompt by MODE (not separate language booleans) ---
            Dim transcriptionPrompt As String = Nothing

            ' The mode picks the prompt family and the language picks the variant: French selects
            ' the FR prompt and every other language selects EN. For example, BilingualActive with
            ' French uses Transcription_FR_BilingualActive.
            Select Case resolvedLanguageMode
                Case QuaraNoLanguageMode.UnilingualConfirmed
                    transcriptionPrompt = If(resolvedLanguage = LanguageIdCodes.French,
                    promptsForJob.Transcription_FR_UnilingualConfirmed,
                    promptsForJob.Transcription_EN_UnilingualConfirmed)

                Case QuaraNoLanguageMode.UnilingualDominant
                    transcriptionPrompt = If(resolvedLanguage = LanguageIdCodes.French,
                    promptsForJob.Transcription_FR_UnilingualDominant,
                    promptsForJob.Transcription_EN_UnilingualDominant)

                Case QuaraNoLanguageMode.BilingualActive
                    transcriptionPrompt = If(resolvedLanguage = LanguageIdCodes.French,
                    promptsForJob.Transcription_FR_BilingualActive,
                    promptsForJob.Transcription_EN_BilingualActive)

                Case Else
                    Throw New ApplicationException("Unknown transcription language mode.")
            End Select

            ' A blank prompt, such as an empty last-known-good value, throws into the outer Catch
            ' instead of sending an empty instruction.
            If String.IsNullOrWhiteSpace(transcriptionPrompt) Then
                Throw New ApplicationException("No transcription prompt resolved.")
            End If

            ' --- selected transcription mode ---
            ReportProgress("transcribe", "Transcribing audio", "Generating raw transcription", False, False)

            ' --- client-side chunked transcription ---
            Dim roughTranscript As String = Await Me.QuaraNo_TranscribeWithClientChunking(
            transcriptionPath,
            transcriptionPrompt
        )

            ' Only Nothing stops the run; an empty transcript is still saved as the rough draft
            ' and then reaches the later passes.
            If roughTranscript Is Nothing Then
                ReportProgress("transcribe", "", "No transcript returned.", False, True)
                Exit Try
            End If

            ReportProgress("transcribe", "", "Raw transcript ready.", True, False)

            ' --- save to nexus metadata (full rough draft) ---
            ReportProgress("save_rough", "Saving draft", "Storing rough draft in metadata", False, False)

            ' Existing metadata is kept and only the "QuaraNo" key is replaced, so a rerun
            ' overwrites the previous rough draft. Metadata that is not valid JSON throws here and
            ' ends the run through the outer Catch.
            Dim metadata As JObject = If(
            String.IsNullOrWhiteSpace(nf.Metadata),
            New JObject(),
            JObject.Parse(nf.Metadata)
        )

            ' The rough-draft record stores a UTC round-trip ("o") timestamp alongside fixed model
            ' and status labels.
            Dim quaraNoObject As New JObject
            quaraNoObject("roughDraft") = roughTranscript
            quaraNoObject("timestamp") = DateTime.UtcNow.ToString("o")
            quaraNoObject("model") = "gpt-transcribe"
            quaraNoObject("status") = "completed"

            metadata("QuaraNo") = quaraNoObject
            nf.Metadata = metadata.ToString(Formatting.None)

            ' The full process is awaited before the list refresh, so the refresh happens after
            ' the final save attempt rather than after the rough draft alone.
            If Await UpdateFileProperties(nf, nf.projectId, nf.fileId) Then
                ReportProgress("save_rough", "", "Draft saved to metadata", True, False)

                ' Continue to Stage 2 (Notes/chrono/beautify/etc)
                Await SendToQuaraNo_FullProcess(nf, listView)
                RefreshControl(listView)
            Else
                ReportProgress("save_rough", "", "Failed to save draft to metadata", False, True)
            End If

        Catch ex As Exception
            TimedMessage(Status_Main, $"QUARANO Error: {ex.Message}", 10000)
        Finally
            ' Both temp paths are tried independently, with delete errors ignored; File.Delete
            ' does not throw for a path that no longer exists, so the repeated path when
            ' preprocessing is off does no harm.
            For Each tempPath As String In {localFilePath, transcriptionPath}
                If Not String.IsNullOrEmpty(tempPath) Then
                    Try
                        File.Delete(tempPath)
                    Catch
                    End Try
                End If
            Next
        End Try
    End Function

End Class
End Namespace
