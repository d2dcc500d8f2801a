' Helpers for the QUARANO transcript pipeline: ffmpeg audio cleanup, duration probing and
' overlapping chunk extraction, merging chunk transcripts, flattening diarized JSON, parsing audit
' notes, rewriting RTF tokens, choosing the instruction language, building participant and
' glossary prompt text, archiving working metadata and offering a local save. Audio usually flows
' from GetAudioDurationSeconds into BuildQuaraNoTranscriptionChunks, then into
' ExtractAudioChunkForTranscription once per planned chunk, and the chunk transcripts come back
' together in MergeQuaraNoChunkTranscripts. Every ffmpeg call goes through GetFfmpegPath. The form
' state shared here is LastsaveLocation, ProgressUI and the QuaraNo chunking and RTF language
' constants.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.IO.Pipes
Imports System.Linq
Imports System.Net.Http.Formatting
Imports System.Runtime.InteropServices
Imports System.Security.Policy
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.AxHost
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports Microsoft.VisualBasic.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NR = Nexus.Form1

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Audio Downloading"

#End Region

#Region "QUARANO"
    ''' <summary>
    ''' Asks before opening a save dialog and writes the RTF text exactly as given. The suggested
    ''' name comes from the file's physical name, so "hearing.mp3" becomes "hearing_QUARANO.rtf".
    ''' Failures are reported in a message box and never rethrown, so the caller cannot tell whether
    ''' a copy was written.
    ''' </summary>
    Private Sub OfferLocalQuaraNoRtfSave(nf As NFile, beautifiedRTF As String)
        If MessageBox.Show(
            "QUARANO completed the transcript, but Nexus could not save the final output to the server." & Environment.NewLine & Environment.NewLine &
            "The transcript has been opened for review. Do you want to save a local RTF copy now?",
            "QUARANO Server Save Failed",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning) <> DialogResult.Yes Then
            ' Both "No" and closing the message box end here without showing the save dialog.
            Return
        End If

        Using sfd As New SaveFileDialog()
            Dim suggestedBase As String = "QUARANO Transcript"
            ' With no NFile or a blank physical name, the suggestion is "QUARANO
            ' Transcript_QUARANO.rtf".
            If nf IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nf.physical_file_name) Then
                suggestedBase = Path.GetFileNameWithoutExtension(nf.physical_file_name)
            End If

            sfd.FileName = suggestedBase & "_QUARANO.rtf"
            sfd.InitialDirectory = LastsaveLocation
            sfd.Filter = "Rich Text Format (*.rtf)|*.rtf|All Files (*.*)|*.*"
            sfd.DefaultExt = "rtf"
            sfd.AddExtension = True
            ' The folder is remembered through LastsaveLocation, so the dialog is not asked to
            ' restore the process's current directory.
            sfd.RestoreDirectory = False

            If sfd.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' The folder is stored before the write, so the next dialog opens there even
                    ' when this write fails.
                    LastsaveLocation = Path.GetDirectoryName(sfd.FileName)
                    ' UTF-8 is written without a byte-order mark so the file begins with the "{\rtf" header.
                    File.WriteAllText(sfd.FileName, beautifiedRTF, New UTF8Encoding(False))

                    MessageBox.Show("The QUARANO transcript was saved locally.",
                                    "Local Save Complete",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Nexus could not save the local RTF file:" & Environment.NewLine & ex.Message,
                                    "Local Save Failed",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Removes the intermediate plain-text entries and marks the rough draft inside the QuaraNo
    ''' JSON as archived. It returns early with no NFile, no dictionary, no QuaraNo entry or
    ''' unparsable QuaraNo text. In that last case only the three plain-text entries are gone.
    ''' </summary>
    Private Sub TrimQuaraNoWorkingMetadata(nf As NFile)
        If nf Is Nothing OrElse nf.MetadataDictionary Is Nothing Then Return

        nf.MetadataDictionary.Remove("BeautyPlain_IA")
        nf.MetadataDictionary.Remove("BeautyPlain")
        nf.MetadataDictionary.Remove("MarkupPlain")

        If Not nf.MetadataDictionary.ContainsKey("QuaraNo") Then Return

        Dim objQuaraNo As JObject = Nothing
        Try
            ' The QuaraNo entry is parsed from its string form. If it cannot be parsed, it is left
            ' untouched.
            objQuaraNo = JObject.Parse(nf.MetadataDictionary("QuaraNo").ToString())
        Catch
            ' A parse failure is swallowed on purpose, so bad QuaraNo text never stops
            ' finalization.
            objQuaraNo = Nothing
        End Try

        If objQuaraNo Is Nothing Then Return

        ' JObject.Remove on an absent property does nothing, so a second call succeeds. It keeps
        ' roughDraftArchived true but overwrites finalizedTimestamp with the new time.
        objQuaraNo.Remove("roughDraft")
        objQuaraNo("roughDraftArchived") = True
        ' The "o" format gives an ISO 8601 round-trip string, and because the time is UTC it ends
        ' in "Z".
        objQuaraNo("finalizedTimestamp") = DateTime.UtcNow.ToString("o")

        ' The entry is stored back as a JObject. The Parse above reads it through ToString, which
        ' yields JSON, so a later call still works.
        nf.MetadataDictionary("QuaraNo") = objQuaraNo
    End Sub

    ''' <summary>
    ''' Both ByRef outputs are set to English and BilingualActive first. Missing, blank or
    ''' unrecognized Language metadata therefore returns that pair, and only a recognized percentage
    ''' pattern changes it.
    ''' </summary>
    Private Sub ResolveLanguageRouting(nf As NFile,
                                   ByRef instructionLanguage As LanguageIdCodes,
                                   ByRef languageMode As QuaraNoLanguageMode)
        instructionLanguage = LanguageIdCodes.English
        languageMode = QuaraNoLanguageMode.BilingualActive

        If nf Is Nothing OrElse nf.MetadataDictionary Is Nothing Then Return
        If Not nf.MetadataDictionary.ContainsKey("Language") Then Return

        Dim rawLanguage As String = nf.MetadataDictionary("Language")?.ToString().Trim()
        If String.IsNullOrWhiteSpace(rawLanguage) Then Return

        ' The value is upper-cased because the regex below only lists "EN" and "FR", so "85% fr"
        ' still matches.
        Dim normalized As String = rawLanguage.ToUpperInvariant()

        ' Preserve the current drop-down behaviour for mixed 50/50 files
        If normalized.Contains("50/50") OrElse normalized.Contains("E/F") Then
            instructionLanguage = LanguageIdCodes.English
            languageMode = QuaraNoLanguageMode.BilingualActive
            Return
        End If

        ' Accept values like:
        ' 100% EN
        ' 85% EN
        ' 80% FR
        Dim languageMatch = Regex.Match(normalized, "(\d+)%\s*(EN|FR)")
        If languageMatch.Success Then
            Dim percentage As Integer = Integer.Parse(languageMatch.Groups(1).Value)
            Dim dominant As String = languageMatch.Groups(2).Value

            instructionLanguage = If(dominant = "FR", LanguageIdCodes.French, LanguageIdCodes.English)

            If percentage = 100 Then
                languageMode = QuaraNoLanguageMode.UnilingualConfirmed
            ElseIf percentage >= 70 Then
                languageMode = QuaraNoLanguageMode.UnilingualDominant
            Else
                languageMode = QuaraNoLanguageMode.BilingualActive
            End If

            Return
        End If

        ' Fall back to existing bilingual behaviour if the pattern is unexpected
        instructionLanguage = LanguageIdCodes.English
        languageMode = QuaraNoLanguageMode.BilingualActive
    End Sub

    ''' <summary>
    ''' Builds the plain-text participants block for a prompt. A null sequence, or one with no
    ''' active non-null entries, gives "Participants: (none)". Each active participant becomes one
    ''' line such as "- Name | role: witness | party: respondent | did not appear". A blank field is
    ''' omitted, and inactive participants never appear.
    ''' </summary>
    Private Function BuildCardiParticipantsContext(participants As IEnumerable(Of Participant)) As String
        If participants Is Nothing Then
            Return "Participants: (none)"
        End If

        Dim active = participants.Where(Function(p) p IsNot Nothing AndAlso p.IsActive).ToList()

        If active.Count = 0 Then
            Return "Participants: (none)"
        End If

        Dim sb As New StringBuilder()
        sb.AppendLine("Participants:")

        For Each participant In active
            sb.Append("- ")
            sb.Append(participant.Name)

            If Not String.IsNullOrWhiteSpace(participant.Category) Then
                sb.Append(" | category: ").Append(participant.Category)
            End If

            If Not String.IsNullOrWhiteSpace(participant.Role) Then
                sb.Append(" | role: ").Append(participant.Role)
            End If

            If Not String.IsNullOrWhiteSpace(participant.Party) Then
                sb.Append(" | party: ").Append(participant.Party)
            End If

            If Not String.IsNullOrWhiteSpace(participant.Firm) Then
                sb.Append(" | firm: ").Append(participant.Firm)
            End If

            ' The marker is added only when Appeared is false, so a participant who appeared
            ' carries no extra text.
            If Not participant.Appeared Then
                sb.Append(" | did not appear")
            End If

            sb.AppendLine()
        Next

        ' TrimEnd drops the last line break, so the block ends on the final participant line.
        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Builds the spelling-authority block in the same shape as the participants block. Each active
    ''' entry reads "- canonical: X | aliases: A, B | rewrite from: C". The alias and misspelling
    ''' parts appear only when their lists are non-null and non-empty. No usable entries give
    ''' "Spelling Authority: (none)".
    ''' </summary>
    Private Function BuildCardiGlossaryContext(entries As IEnumerable(Of GlossaryEntry)) As String
        If entries Is Nothing Then
            Return "Spelling Authority: (none)"
        End If

        Dim active = entries.Where(Function(e) e IsNot Nothing AndAlso e.Active).ToList()

        If active.Count = 0 Then
            Return "Spelling Authority: (none)"
        End If

        Dim sb As New StringBuilder()
        sb.AppendLine("Spelling Authority:")

        For Each entry In active
            sb.Append("- canonical: ").Append(entry.Canonical)

            If entry.Aliases IsNot Nothing AndAlso entry.Aliases.Count > 0 Then
                sb.Append(" | aliases: ")
                sb.Append(String.Join(", ", entry.Aliases))
            End If

            If entry.CommonMisspellings IsNot Nothing AndAlso entry.CommonMisspellings.Count > 0 Then
                sb.Append(" | rewrite from: ")
                sb.Append(String.Join(", ", entry.CommonMisspellings))
            End If

            sb.AppendLine()
        Next

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Expects ffmpeg.exe next to the application executable. A missing file throws
    ''' FileNotFoundException carrying the path, before any process starts.
    ''' </summary>
    Private Function GetFfmpegPath() As String
        Dim ffmpegPath As String = Path.Combine(Application.StartupPath, "ffmpeg.exe")

        If Not File.Exists(ffmpegPath) Then
            Throw New FileNotFoundException("ffmpeg.exe not found in ClickOnce data directory.", ffmpegPath)
        End If

        Return ffmpegPath
    End Function

    ''' <summary>
    ''' Produces a mono 16 kHz, 64 kbps MP3 after filtering. The result is either True or an
    ''' exception for a missing input, an unknown preset, a timeout, a nonzero exit or a missing
    ''' output, so False is never returned.
    ''' </summary>
    Private Function PreprocessAudioForTranscription(inputAudioPath As String,
                                                 outputAudioPath As String,
                                                 Optional preset As AudioPrepPreset = AudioPrepPreset.Light,
                                                 Optional timeoutSeconds As Integer = 120) As Boolean
        If Not File.Exists(inputAudioPath) Then
            Throw New FileNotFoundException("Input audio file not found.", inputAudioPath)
        End If

        Dim ffmpegPath As String = GetFfmpegPath()
        ' The output path needs a directory part. CreateDirectory then makes the folder when it is
        ' missing.
        Dim outputDir As String = Path.GetDirectoryName(outputAudioPath)

        Directory.CreateDirectory(outputDir)

        Dim filterChain As String
        Select Case preset
            ' Light keeps 100 Hz to 8 kHz, compresses 3:1 above -24 dB, then normalizes to -16
            ' LUFS integrated with a loudness range of 11 and a true peak of -1.5 dB.
            Case AudioPrepPreset.Light
                filterChain =
                "highpass=f=100," &
                "lowpass=f=8000," &
                "acompressor=threshold=-24dB:ratio=3:attack=5:release=50," &
                "loudnorm=I=-16:LRA=11:TP=-1.5"

            ' Aggressive starts compressing earlier and harder (6:1 above -30 dB) with a longer
            ' release, and narrows the loudness range to 7.
            Case AudioPrepPreset.Aggressive
                filterChain =
                "highpass=f=100," &
                "lowpass=f=8000," &
                "acompressor=threshold=-30dB:ratio=6:attack=5:release=80," &
                "loudnorm=I=-16:LRA=7:TP=-1.5"

            ' Guards against integer values cast to AudioPrepPreset that match no case.
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(preset))
        End Select

        ' -y overwrites an existing output. "-loglevel error" keeps stderr down to error lines,
        ' and those lines become the failure message below.
        Dim arguments As String =
        "-y -hide_banner -loglevel error " &
        $"-i ""{inputAudioPath}"" " &
        $"-af ""{filterChain}"" " &
        "-ac 1 -ar 16000 -c:a libmp3lame -b:a 64k " &
        $"""{outputAudioPath}"""

        Dim psi As New ProcessStartInfo() With {
            .FileName = ffmpegPath,
            .Arguments = arguments,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True,
            .RedirectStandardOutput = True
        }

        Using proc As New Process()
            Dim stderrBuilder As New StringBuilder()

            proc.StartInfo = psi
            ' Stderr is read asynchronously into the builder while the process runs, so error text
            ' is collected without blocking the wait.
            AddHandler proc.ErrorDataReceived,
            Sub(sender, e)
                If e.Data IsNot Nothing Then
                    stderrBuilder.AppendLine(e.Data)
                End If
            End Sub

            proc.Start()
            proc.BeginErrorReadLine()

            ' The timeout is converted to milliseconds, 120 s by default. A Kill failure is
            ' ignored because the process may already have exited, and the timeout is reported
            ' either way.
            If Not proc.WaitForExit(timeoutSeconds * 1000) Then
                Try
                    proc.Kill()
                Catch
                End Try
                Throw New TimeoutException("ffmpeg audio preprocessing timed out.")
            End If

            ' The parameterless wait after a successful timed wait lets the asynchronous stderr
            ' handler finish, so stderrBuilder is complete before it is read.
            proc.WaitForExit()

            If proc.ExitCode <> 0 Then
                Throw New ApplicationException("ffmpeg audio preprocessing failed:" & Environment.NewLine & stderrBuilder.ToString())
            End If
        End Using

        ' A zero exit code alone is not taken as proof that the file exists.
        If Not File.Exists(outputAudioPath) Then
            Throw New IOException("Preprocessed audio file was not created.")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs ffmpeg with an input and no output only to read the "Duration:" line it prints. The
    ''' exit code is never checked. For example, "Duration: 01:02:03.50" gives 3600 + 120 + 3.5 =
    ''' 3723.5 seconds.
    ''' </summary>
    Private Function GetAudioDurationSeconds(audioPath As String) As Double
        If Not File.Exists(audioPath) Then
            Throw New FileNotFoundException("Input audio file not found.", audioPath)
        End If

        Dim ffmpegPath As String = GetFfmpegPath()
        Dim psi As New ProcessStartInfo() With {
            .FileName = ffmpegPath,
            .Arguments = $"-hide_banner -i ""{audioPath}""",
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True,
            .RedirectStandardOutput = True
        }

        Using proc As New Process()
            proc.StartInfo = psi
            proc.Start()

            Dim stderr As String = proc.StandardError.ReadToEnd()
            Dim stdout As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()

            ' Both streams are searched because the banner may appear in either. A "Duration: N/A"
            ' line does not match the pattern and leads to the exception below.
            Dim durationMatch As Match = Regex.Match(
            stderr & Environment.NewLine & stdout,
            "Duration:\s*(\d{2}):(\d{2}):(\d{2}(?:\.\d+)?)",
            RegexOptions.IgnoreCase)

            If Not durationMatch.Success Then
                Throw New ApplicationException("Unable to determine audio duration from ffmpeg output.")
            End If

            ' Invariant culture makes "03.50" parse with a dot decimal whatever the user's
            ' regional settings.
            Dim hours As Double = Double.Parse(durationMatch.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
            Dim minutes As Double = Double.Parse(durationMatch.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)
            Dim seconds As Double = Double.Parse(durationMatch.Groups(3).Value, Globalization.CultureInfo.InvariantCulture)

            Return (hours * 3600) + (minutes * 60) + seconds
        End Using
    End Function

    ''' <summary>
    ''' Formats seconds with at most three decimals, a dot and no trailing zeros. For example, 90.5
    ''' gives "90.5", 12.34567 gives "12.346" and 600 gives "600".
    ''' </summary>
    Private Function FormatFfmpegSeconds(seconds As Double) As String
        Return seconds.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Cuts one chunk and re-encodes it with the same mono 16 kHz, 64 kbps MP3 settings as
    ''' preprocessing, under a fixed 120-second timeout. Putting -ss before -i seeks the input, and
    ''' -t limits the length read from that point.
    ''' </summary>
    Private Sub ExtractAudioChunkForTranscription(inputAudioPath As String,
                                              outputAudioPath As String,
                                              startSeconds As Double,
                                              durationSeconds As Double)
        Dim ffmpegPath As String = GetFfmpegPath()
        ' BuildQuaraNoTranscriptionChunks only plans paths, so the chunk's temp folder is first
        ' created here.
        Directory.CreateDirectory(Path.GetDirectoryName(outputAudioPath))

        Dim arguments As String =
        "-y -hide_banner -loglevel error " &
        $"-ss {FormatFfmpegSeconds(startSeconds)} " &
        $"-i ""{inputAudioPath}"" " &
        $"-t {FormatFfmpegSeconds(durationSeconds)} " &
        "-ac 1 -ar 16000 -c:a libmp3lame -b:a 64k " &
        $"""{outputAudioPath}"""

        Dim psi As New ProcessStartInfo() With {
        .FileName = ffmpegPath,
        .Arguments = arguments,
        .UseShellExecute = False,
        .CreateNoWindow = True,
        .RedirectStandardError = True,
        .RedirectStandardOutput = True
    }

        Using proc As New Process()
            Dim stderrBuilder As New StringBuilder()

            proc.StartInfo = psi
            AddHandler proc.ErrorDataReceived,
            Sub(sender, e)
                If e.Data IsNot Nothing Then
                    stderrBuilder.AppendLine(e.Data)
                End If
            End Sub

            proc.Start()
            proc.BeginErrorReadLine()

            If Not proc.WaitForExit(120000) Then
                Try
                    proc.Kill()
                Catch
                End Try
                Throw New TimeoutException("ffmpeg chunk extraction timed out.")
            End If

            If proc.ExitCode <> 0 Then
                Throw New ApplicationException("ffmpeg chunk extraction failed:" & Environment.NewLine & stderrBuilder.ToString())
            End If
        End Using

        If Not File.Exists(outputAudioPath) Then
            Throw New IOException("Audio chunk was not created.")
        End If
    End Sub

    ''' <summary>
    ''' Plans chunks without creating files. Each start advances by the stride while each chunk
    ''' lasts up to the limit, so a stride shorter than the limit makes neighbours overlap by the
    ''' difference, and the last chunk is clipped to the remaining audio. For instance, a limit of
    ''' 600 and a stride of 540 would split 1300 seconds into 0 (600 s), 540 (600 s) and 1080 (220
    ''' s). A total of zero gives an empty list.
    ''' </summary>
    Private Function BuildQuaraNoTranscriptionChunks(audioPath As String, totalDurationSeconds As Double) As List(Of QuaraNoTranscriptionChunk)
        Dim chunks As New List(Of QuaraNoTranscriptionChunk)()
        ' The GUID in "N" form (32 hex digits, no dashes) gives each call its own folder, so runs
        ' on files with the same name do not collide.
        Dim chunkRoot As String = Path.Combine(Path.GetTempPath(), "QuaraNoChunks_" & Guid.NewGuid().ToString("N"))
        Dim startSeconds As Double = 0.0R
        Dim index As Integer = 0

        While startSeconds < totalDurationSeconds
            Dim remaining As Double = totalDurationSeconds - startSeconds
            Dim chunkDuration As Double = Math.Min(QuaraNoDirectTranscriptionLimitSeconds, remaining)
            ' Stops the loop if the limit is not positive, since remaining is always above zero
            ' inside it.
            If chunkDuration <= 0 Then Exit While

            Dim chunkPath As String =
            Path.Combine(chunkRoot, $"{Path.GetFileNameWithoutExtension(audioPath)}_chunk_{index + 1:000}.mp3")

            chunks.Add(New QuaraNoTranscriptionChunk() With {
            .Index = index,
            .StartSeconds = startSeconds,
            .DurationSeconds = chunkDuration,
            .Path = chunkPath
        })

            startSeconds += QuaraNoChunkStrideSeconds
            index += 1
        End While

        Return chunks
    End Function

    ''' <summary>
    ''' Folds the transcripts left to right, so each new chunk is joined onto everything merged so
    ''' far. Null and blank transcripts are skipped, and input with none gives "".
    ''' </summary>
    Private Function MergeQuaraNoChunkTranscripts(transcripts As IEnumerable(Of String)) As String
        Dim merged As String = ""

        For Each transcript In transcripts
            Dim trimmed As String = If(transcript, "").Trim()
            If String.IsNullOrWhiteSpace(trimmed) Then Continue For

            If String.IsNullOrWhiteSpace(merged) Then
                merged = trimmed
            Else
                merged = MergeTranscriptPair(merged, trimmed)
            End If
        Next

        Return merged.Trim()
    End Function

    ''' <summary>
    ''' The overlap count is a character offset in nextText just past the last shared word, and only
    ''' the text after it is appended, with one space. Punctuation after that word, such as ".
    ''' Then", is kept. With no overlap found, a blank line separates the two parts so the join
    ''' remains visible.
    ''' </summary>
    Private Function MergeTranscriptPair(existingText As String, nextText As String) As String
        Dim overlapCharCount As Integer = FindBestTranscriptOverlap(existingText, nextText)

        If overlapCharCount > 0 Then
            Return existingText.TrimEnd() & " " & nextText.Substring(overlapCharCount).TrimStart()
        End If

        Return existingText.TrimEnd() & Environment.NewLine & Environment.NewLine & nextText.TrimStart()
    End Function

    ''' <summary>
    ''' Looks for the longest run of words that ends existingText and also starts nextText. It tries
    ''' run lengths from min(120, both token counts) down to 8, so the first match is the longest.
    ''' Words are compared lower-cased and without punctuation. For example, if both sides share
    ''' "the witness is excused thank you very much", the run of 8 matches and the result is the end
    ''' offset of "much" in nextText. Fewer than 8 shared words give 0.
    ''' </summary>
    Private Function FindBestTranscriptOverlap(existingText As String, nextText As String) As Integer
        Dim leftTokens As List(Of Tuple(Of String, Integer)) = GetTranscriptOverlapTokens(existingText)
        Dim rightTokens As List(Of Tuple(Of String, Integer)) = GetTranscriptOverlapTokens(nextText)
        Dim maxTokens As Integer = Math.Min(120, Math.Min(leftTokens.Count, rightTokens.Count))

        For tokenCount As Integer = maxTokens To 8 Step -1
            Dim matches As Boolean = True
            ' The left run is taken from the end of existingText's tokens, and the right run from
            ' the start of nextText's tokens.
            Dim leftStart As Integer = leftTokens.Count - tokenCount

            For i As Integer = 0 To tokenCount - 1
                If leftTokens(leftStart + i).Item1 <> rightTokens(i).Item1 Then
                    matches = False
                    Exit For
                End If
            Next

            If matches Then
                Return rightTokens(tokenCount - 1).Item2
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Each token is a run of Unicode letters or decimal digits, lower-cased, paired with the index
    ''' just past its end. "Hello, World" gives ("hello", 5) and ("world", 12), and "don't" splits
    ''' into "don" and "t".
    ''' </summary>
    Private Function GetTranscriptOverlapTokens(value As String) As List(Of Tuple(Of String, Integer))
        Dim tokens As New List(Of Tuple(Of String, Integer))()
        If String.IsNullOrWhiteSpace(value) Then Return tokens

        For Each tokenMatch As Match In Regex.Matches(value, "[\p{L}\p{Nd}]+")
            tokens.Add(Tuple.Create(tokenMatch.Value.ToLowerInvariant(), tokenMatch.Index + tokenMatch.Length))
        Next

        Return tokens
    End Function

    ''' <summary>
    ''' Text that does not begin with "{" is returned as is, and so is JSON without "segments".
    ''' Otherwise each segment becomes "SPEAKER:  text", with two spaces after the colon. A missing
    ''' speaker reads "UNKNOWN", and segments with empty text are dropped. Malformed JSON that
    ''' starts with "{" makes JObject.Parse throw.
    ''' </summary>
    Private Function FlattenDiarizedTranscript(diarizedJson As String) As String
        If Not diarizedJson.TrimStart().StartsWith("{") Then
            Return diarizedJson
        End If

        Dim sb As New StringBuilder()
        Dim parsed As JObject = JObject.Parse(diarizedJson)
        Dim segments As JToken = parsed("segments")

        If segments Is Nothing Then
            Return diarizedJson
        End If

        For Each segment In segments
            Dim speaker As String = If(segment("speaker") IsNot Nothing, segment("speaker").ToString(), "UNKNOWN")
            Dim segmentText As String = If(segment("text") IsNot Nothing, segment("text").ToString().Trim(), "")
            If segmentText = "" Then Continue For
            sb.AppendLine($"{speaker}:  {segmentText}")
        Next

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Reads only lines that start with "AUDIT|" (case-sensitive). Fields are "key=value" pairs
    ''' split on "|", and keys ignore case. A later duplicate key overwrites an earlier one, and a
    ''' part with no "=" or a leading "=" is ignored. An entry is added only when a Token field
    ''' exists. For example, "AUDIT|Token=Montreal.*|Reason=check" gives TokenCore "Montreal", Type
    ''' Other and Severity Medium.
    ''' </summary>
    Private Function ParseAuditNotes(notesBlock As String) As List(Of AuditEntry)
        Dim entries As New List(Of AuditEntry)

        ' Splitting on both CRLF and LF handles either line ending, and blank lines are dropped.
        Dim lines = notesBlock.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each line In lines
            If line.StartsWith("AUDIT|") Then
                Dim parts = line.Substring(6).Split("|"c)

                Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each part In parts
                    Dim idx = part.IndexOf("="c)
                    If idx > 0 Then
                        Dim key = part.Substring(0, idx).Trim()
                        ' Only the first "=" splits a part, so a value may itself contain "=".
                        Dim value = part.Substring(idx + 1).Trim()
                        fields(key) = value
                    End If
                Next

                If fields.ContainsKey("Token") Then

                    Dim entry As New AuditEntry With {
                    .Token = fields("Token"),
                    .TokenCore = NormalizeAuditTokenCore(fields("Token")),
                    .Reason = If(fields.ContainsKey("Reason"), fields("Reason"), ""),
                    .Type = ParseAuditType(fields),
                    .Severity = ParseAuditSeverity(fields)
                }

                    entries.Add(entry)
                End If
            End If
        Next

        Return entries
    End Function
    ''' <summary>
    ''' Matches the Type field to an enum name, ignoring case. A missing or unparsable value gives
    ''' Other.
    ''' </summary>
    Private Function ParseAuditType(fields As Dictionary(Of String, String)) As Form1.AuditType
        Dim raw As Form1.AuditType

        If fields.ContainsKey("Type") Then
            If [Enum].TryParse(Of Form1.AuditType)(fields("Type"), True, raw) Then
                Return raw
            End If
        End If

        Return AuditType.Other
    End Function
    ''' <summary>
    ''' Parses the Severity field the same way as Type, and a missing or unparsable value gives
    ''' Medium.
    ''' </summary>
    Private Function ParseAuditSeverity(fields As Dictionary(Of String, String)) As Form1.AuditReasonSeverity
        Dim raw As Form1.AuditReasonSeverity

        If fields.ContainsKey("Severity") Then
            If [Enum].TryParse(Of Form1.AuditReasonSeverity)(fields("Severity"), True, raw) Then
                Return raw
            End If
        End If

        Return AuditReasonSeverity.Medium
    End Function
    ''' <summary>
    ''' Trailing asterisks are removed before the punctuation trim, so order matters. "(word)*"
    ''' becomes "word", but "word*." becomes "word*" because the asterisk is not at the end when
    ''' TrimEnd runs. Null or blank input is returned unchanged.
    ''' </summary>
    Private Function NormalizeAuditTokenCore(token As String) As String
        If String.IsNullOrWhiteSpace(token) Then
            Return token
        End If

        Return token.TrimEnd("*"c).Trim(" "c, ControlChars.Tab, "."c, ","c, ";"c, ":"c, ")"c, "]"c, "}"c, "("c, "["c, "{"c, """"c, "'"c)
    End Function
    ''' <summary>
    ''' Joins, in document order and with no separator, the "text" of every content item typed
    ''' "output_text" under every element of "output". Any other content type is skipped, and a
    ''' missing "output" gives "".
    ''' </summary>
    Private Function ExtractResponsesOutputText(parsed As Newtonsoft.Json.Linq.JObject) As String
        Dim txt As String = ""

        If parsed Is Nothing OrElse parsed("output") Is Nothing Then Return txt

        For Each item In parsed("output")
            If item("content") Is Nothing Then Continue For
            For Each content In item("content")
                If content("type") IsNot Nothing AndAlso content("type").ToString() = "output_text" Then
                    ' A missing "text" yields Nothing, which the string concatenation treats as
                    ' empty.
                    txt &= content("text")?.ToString()
                End If
            Next
        Next

        Return txt
    End Function
    ''' <summary>
    ''' Replaces each "[[NAME: value]]" with formatter(value). tokenName is placed into the regex as
    ''' written, so regex characters in it act as pattern syntax. The lazy group stops at the first
    ''' "]]", and "." does not cross line breaks, so a token must sit on one line.
    ''' </summary>
    Private Function ReplaceToken(input As String, tokenName As String, formatter As Func(Of String, String)) As String
        Dim pattern As String = "\[\[" & tokenName & ":\s*(.*?)\]\]"

        Return Regex.Replace(input, pattern, Function(m)
                                                  Dim value As String = m.Groups(1).Value
                                                  Return formatter(value)
                                              End Function)
    End Function
    ''' <summary>
    ''' Matches tokens such as "[[LANG:fr-CA: bonjour]]". The tag is 2–3 letters followed by
    ''' optional hyphenated subtags, and each match is handed to FormatLanguageSpan.
    ''' </summary>
    Private Function ReplaceLanguageTokens(input As String) As String
        Dim pattern As String = "\[\[LANG:\s*([A-Za-z]{2,3}(?:-[A-Za-z0-9]{2,8})*):\s*(.*?)\]\]"

        Return Regex.Replace(input, pattern,
        Function(m)
            Dim languageTag As String = m.Groups(1).Value
            Dim phrase As String = m.Groups(2).Value

            Return FormatLanguageSpan(languageTag, phrase)
        End Function)
    End Function
    ''' <summary>
    ''' Wraps the phrase in an RTF language switch and then switches back to the default LCID. The
    ''' trailing space ends each control word. For example, fr-CA (LCID 3084) gives "\lang3084
    ''' bonjour\lang" followed by the default LCID and a space. An unknown tag returns the phrase
    ''' alone, without its token markers.
    ''' </summary>
    Private Function FormatLanguageSpan(languageTag As String, innerText As String) As String
        Try
            Dim ci As CultureInfo = CultureInfo.GetCultureInfo(languageTag)
            Dim lcid As Integer = ci.LCID

            Return "\lang" & lcid.ToString(CultureInfo.InvariantCulture) & " " &
                innerText &
                "\lang" & QuaraNo_DefaultRtfLanguageLcid.ToString(CultureInfo.InvariantCulture) & " "

        Catch ex As CultureNotFoundException
            ' Unknown tag — do not fabricate styling
            Return innerText
        End Try
    End Function
    ''' <summary>
    ''' Sends the step to ProgressUI using detail, and does nothing when ProgressUI is Nothing.
    ''' isError takes priority over isComplete, and with neither set the step is started.
    ''' </summary>
    Private Sub ReportProgress(stepKey As String, msg As String, detail As String, Optional isComplete As Boolean = False, Optional isError As Boolean = False)
        If ProgressUI Is Nothing Then
            Return
        End If

        If isError Then
            ProgressUI.FailTask(stepKey, detail)
        ElseIf isComplete Then
            ProgressUI.CompleteTask(stepKey, detail)
        Else
            ProgressUI.StartTask(stepKey, detail)
        End If
    End Sub
#End Region
End Class
End Namespace
