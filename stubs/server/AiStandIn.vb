' Stand-in for the AI API the Nexus client calls (POST /v1/audio/transcriptions, /v1/responses,
' /v1/chat/completions). Every answer is worked out from the request: the transcript from the
' uploaded audio, the transcript passes from the text sent, the imports from the pasted text.
Public Class AiStandIn
    ''' <summary>
    ''' The client sends long recordings as chunks named "name_chunk_NNN.mp3" that start every 600 s
    ''' (Form1.QuaraNoChunkStrideSeconds). Words are made per second of absolute time, so the 15 s
    ''' that neighbouring chunks share come out as the same words and can be stitched.
    ''' </summary>
    Public Const ChunkStrideSeconds As Integer = 600

    Private Shared ReadOnly Vocabulary As String() = (
        "the witness said that we had reviewed application report evidence hearing board counsel " &
        "question answer document page paragraph exhibit meeting date morning afternoon decision " &
        "order section schedule river road property survey boundary notice letter agreement " &
        "contract payment amount company office staff member panel record issue matter 3rd " &
        "21st (inaudible) Tremblay Okafor Halifax Moncton Lindqvist Fredericton merci oui yes no " &
        "after before during about around because however therefore also again only first second " &
        "would could should might will can did was were is are has have not never always often " &
        "this those these then there here when where which who what").Split(" "c)

    Private Shared ReadOnly Speakers As String() = {"THE CHAIR", "MR. OKAFOR", "MS. TREMBLAY", "THE WITNESS"}

    ''' <summary>A speaker label such as "MR. OKAFOR:" or "THE CHAIR:".</summary>
    Private Const LabelPattern As String = "[A-Z][A-Z'\.\-]*(?: [A-Z][A-Z'\.\-]*){0,3}:"

#Region "Transcription"
    Public Function Transcribe(parts As List(Of MultipartPart)) As JObject
        Dim file = parts.FirstOrDefault(Function(p) p.Name = "file")
        If file Is Nothing OrElse file.Data.Length = 0 Then Throw New ArgumentException("multipart part ""file"" with audio is required")
        Dim chunk = Regex.Match(If(file.FileName, ""), "_chunk_(\d+)\.[^.]+$")
        Dim startSecond As Long = If(chunk.Success, (CLng(chunk.Groups(1).Value) - 1) * ChunkStrideSeconds, 0)
        Dim seconds As Integer = Math.Max(1, CInt(Math.Floor(AudioSeconds(file.Data))))
        Return New JObject From {{"text", Words(startSecond, seconds)}}
    End Function

    ''' <summary>
    ''' Length of the audio: from the header of a WAV, from the first MPEG layer III frame's bit
    ''' rate for an MP3, or else from the byte count at 128 kbit/s.
    ''' </summary>
    Public Shared Function AudioSeconds(data As Byte()) As Double
        If data.Length >= 44 AndAlso Encoding.ASCII.GetString(data, 0, 4) = "RIFF" AndAlso Encoding.ASCII.GetString(data, 8, 4) = "WAVE" Then
            Dim pos As Integer = 12
            Dim byteRate As Integer = 0
            While pos + 8 <= data.Length
                Dim id As String = Encoding.ASCII.GetString(data, pos, 4)
                Dim size As Integer = BitConverter.ToInt32(data, pos + 4)
                If id = "fmt " Then byteRate = BitConverter.ToInt32(data, pos + 16)
                If id = "data" AndAlso byteRate > 0 Then Return Math.Min(size, data.Length - pos - 8) / byteRate
                pos += 8 + size + (size And 1)
            End While
        End If
        Dim offset As Integer = 0
        If data.Length > 10 AndAlso Encoding.ASCII.GetString(data, 0, 3) = "ID3" Then
            offset = 10 + ((CInt(data(6) And &H7F) << 21) Or (CInt(data(7) And &H7F) << 14) Or (CInt(data(8) And &H7F) << 7) Or CInt(data(9) And &H7F))
        End If
        Dim mpeg1 As Integer() = {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}
        Dim mpeg2 As Integer() = {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160}
        For i As Integer = offset To Math.Min(data.Length - 4, offset + 65536)
            If data(i) = &HFF AndAlso (data(i + 1) And &HE0) = &HE0 Then
                Dim version As Integer = (CInt(data(i + 1)) >> 3) And 3 ' 3 = MPEG-1, 2 = MPEG-2, 0 = MPEG-2.5
                Dim layer As Integer = (CInt(data(i + 1)) >> 1) And 3   ' 1 = layer III
                Dim rateIndex As Integer = CInt(data(i + 2)) >> 4
                If layer = 1 AndAlso version <> 1 AndAlso rateIndex > 0 AndAlso rateIndex < 15 Then
                    Dim kbps As Integer = If(version = 3, mpeg1(rateIndex), mpeg2(rateIndex))
                    Return (data.Length - i) * 8.0 / (kbps * 1000.0)
                End If
            End If
        Next
        Return data.Length * 8.0 / 128000.0
    End Function

    ''' <summary>
    ''' One word per second from startSecond on, each chosen by a hash of its second: sentences
    ''' end and speakers change at seconds the hash picks.
    ''' </summary>
    Public Shared Function Words(startSecond As Long, seconds As Integer) As String
        Dim sb As New StringBuilder()
        Dim capital As Boolean = True
        For t As Long = startSecond To startSecond + seconds - 1
            Dim h As Long = Mix(t)
            If h Mod 37 = 0 Then
                If sb.Length > 0 Then sb.Length -= 1 : sb.Append(vbLf)
                sb.Append(Speakers(CInt((h >> 8) Mod Speakers.Length))).Append(": ")
                capital = True
            End If
            Dim word As String = Vocabulary(CInt((h >> 4) Mod Vocabulary.Length))
            If capital Then word = Char.ToUpperInvariant(word(0)) & word.Substring(1)
            sb.Append(word)
            capital = (h Mod 9 = 0)
            If capital Then sb.Append(".")
            sb.Append(" ")
        Next
        Return sb.ToString().TrimEnd()
    End Function

    Private Shared Function Mix(t As Long) As Long
        Dim x As Long = (t * 2654435761L + 12345L) And &HFFFFFFFFL
        x = x Xor (x >> 15)
        x = (x * 1274126177L) And &HFFFFFFFFL
        Return x Xor (x >> 13)
    End Function
#End Region

#Region "Responses (transcript passes)"
    ''' <summary>
    ''' Answers a proofing, audit or markup pass over the transcript in the input. The pass is read
    ''' from the input's TASK section, or else from the instructions.
    ''' </summary>
    Public Function Respond(body As JObject) As JObject
        Dim instructions As String = If(CStr(body("instructions")), "")
        Dim input As String = InputText(body("input")).Replace(vbCrLf, vbLf)
        Dim sections = SplitSections(input)
        Dim transcript As String = If(Section(sections, "TRANSCRIPT"), If(Section(sections, "RAW TRANSCRIPT"), input))
        Dim task As String = If(Section(sections, "TASK"), "")
        Dim context As String = If(Section(sections, "PARTICIPANTS"), "") & vbLf & If(Section(sections, "SPELLING AUTHORITY"), "")

        Dim probe As String = If(task <> "", task, instructions)
        Dim text As String
        If Regex.IsMatch(probe, "audit", RegexOptions.IgnoreCase) Then
            text = Audit(transcript, context)
        ElseIf Regex.IsMatch(probe, "markup", RegexOptions.IgnoreCase) Then
            text = Markup(transcript)
        Else
            text = Proofread(transcript, If(Section(sections, "SPELLING AUTHORITY"), ""), If(Section(sections, "PARTICIPANTS"), ""))
        End If

        Dim id As String = NexusData.Sha256Hex(input & instructions).Substring(0, 24)
        Return New JObject From {
            {"id", "resp_" & id}, {"object", "response"}, {"created_at", DateTimeOffset.UtcNow.ToUnixTimeSeconds()},
            {"model", body("model")}, {"status", "completed"},
            {"output", New JArray(New JObject From {
                {"type", "message"}, {"id", "msg_" & id}, {"role", "assistant"}, {"status", "completed"},
                {"content", New JArray(New JObject From {{"type", "output_text"}, {"text", text}, {"annotations", New JArray()}})}
            })}
        }
    End Function

    Private Shared Function InputText(input As JToken) As String
        If input Is Nothing Then Return ""
        If input.Type = JTokenType.String Then Return CStr(input)
        ' A list of messages: their text, in order.
        Return String.Join(vbLf, input.SelectTokens("..text").Concat(input.SelectTokens("[*].content").Where(Function(c) c.Type = JTokenType.String)).Select(Function(x) CStr(x)))
    End Function

    ''' <summary>"### NAME ###" headings and the text under each.</summary>
    Private Shared Function SplitSections(input As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim heads = Regex.Matches(input, "^###\s*(.+?)\s*###[ \t]*$", RegexOptions.Multiline)
        For i As Integer = 0 To heads.Count - 1
            Dim start As Integer = heads(i).Index + heads(i).Length
            Dim finish As Integer = If(i + 1 < heads.Count, heads(i + 1).Index, input.Length)
            result(heads(i).Groups(1).Value) = input.Substring(start, finish - start).Trim(ControlChars.Lf, ControlChars.Cr, " "c)
        Next
        Return result
    End Function

    Private Shared Function Section(sections As Dictionary(Of String, String), name As String) As String
        Dim value As String = Nothing
        Return If(sections.TryGetValue(name, value), value, Nothing)
    End Function

    ''' <summary>
    ''' Cleanup: misspellings listed under "rewrite from" become the canonical spelling, lower-case
    ''' participant names get their capitals, repeated words go, speakers start their own lines and
    ''' sentences start with a capital.
    ''' </summary>
    Public Shared Function Proofread(transcript As String, spelling As String, participants As String) As String
        Dim text As String = transcript
        For Each m As Match In Regex.Matches(spelling, "canonical:\s*([^|\n]+?)\s*(?:\|[^\n]*?rewrite from:\s*([^|\n]+))?\s*$", RegexOptions.Multiline)
            If Not m.Groups(2).Success Then Continue For
            For Each wrong In m.Groups(2).Value.Split(","c).Select(Function(w) w.Trim()).Where(Function(w) w <> "")
                text = Regex.Replace(text, "\b" & Regex.Escape(wrong) & "\b", m.Groups(1).Value, RegexOptions.IgnoreCase)
            Next
        Next
        For Each m As Match In Regex.Matches(participants, "^-\s*([^|\n]+)", RegexOptions.Multiline)
            For Each word In Regex.Matches(m.Groups(1).Value, "[A-Z][\p{L}']{2,}").Cast(Of Match)().Select(Function(w) w.Value)
                text = Regex.Replace(text, "\b" & Regex.Escape(word.ToLowerInvariant()) & "\b", word)
            Next
        Next
        text = Regex.Replace(text, "\b(\w+)(?:\s+\1\b)+", "$1", RegexOptions.IgnoreCase)
        ' A label that already starts its line stays whole: "THE CHAIR:" is not split before "CHAIR:".
        text = Regex.Replace(text, "(?<!^[A-Z'\.\- ]*)[ \t]+(" & LabelPattern & ")(?=\s|$)", vbLf & "$1", RegexOptions.Multiline)
        Dim lines = text.Split(ControlChars.Lf).Select(Function(l) Regex.Replace(l, "[ \t]{2,}", " ").Trim()).Where(Function(l) l <> "")
        text = String.Join(vbLf, lines)
        Return Regex.Replace(text, "(^|[.?!]\s+|:\s+)([a-z])", Function(m) m.Groups(1).Value & m.Groups(2).Value.ToUpperInvariant(), RegexOptions.Multiline)
    End Function

    ''' <summary>
    ''' Flags capitalised words inside sentences that neither the participants nor the spelling
    ''' authority know: each gets an asterisk in the text and an AUDIT line in the notes. With none,
    ''' the longest word is flagged as a possible mishearing.
    ''' </summary>
    Public Shared Function Audit(transcript As String, context As String) As String
        Dim known As New HashSet(Of String)(Regex.Matches(context, "[\p{L}']+").Cast(Of Match)().Select(Function(m) m.Value.ToLowerInvariant()))
        Dim flagged As New List(Of String)
        For Each m As Match In Regex.Matches(transcript, "\b[A-Z][a-z']{2,}\b")
            Dim before As String = transcript.Substring(0, m.Index).TrimEnd(" "c, ControlChars.Tab)
            Dim startsSentence As Boolean = before = "" OrElse before.EndsWith(vbLf) OrElse ".?!:".Contains(before(before.Length - 1))
            If Not startsSentence AndAlso Not known.Contains(m.Value.ToLowerInvariant()) AndAlso Not flagged.Contains(m.Value) Then flagged.Add(m.Value)
        Next
        Dim notes As New List(Of String)
        For Each word In flagged.Take(25)
            notes.Add($"AUDIT|Token={word}|Reason=Proper noun not found in the participants or the spelling authority|Type=UnrecognizedProperNoun|Severity=Medium")
        Next
        If notes.Count = 0 Then
            Dim longest = Regex.Matches(transcript, "\b[\p{L}]{4,}\b").Cast(Of Match)().Select(Function(m) m.Value).OrderByDescending(Function(w) w.Length).FirstOrDefault()
            If longest Is Nothing Then Return transcript
            flagged.Add(longest)
            notes.Add($"AUDIT|Token={longest}|Reason=Longest word in the passage; check it against the audio|Type=PossibleMishearing|Severity=Low")
        End If
        Dim text As String = transcript
        For Each word In flagged.Take(25)
            text = Regex.Replace(text, "\b" & Regex.Escape(word) & "\b(?!\*)", word & "*")
        Next
        Return text.TrimEnd() & vbLf & vbLf & "=== AUDIT NOTES ===" & vbLf & String.Join(vbLf, notes)
    End Function

    ''' <summary>
    ''' Inserts the tokens the client's RTF builder reads: [[SPEAKER:label]] at the start of a line,
    ''' [[SUP:]] for ordinal suffixes, [[ITALIC:]] for parentheticals, [[LANG:fr-CA:]] for French words.
    ''' </summary>
    Public Shared Function Markup(transcript As String) As String
        Dim lines = transcript.Split(ControlChars.Lf).Select(
            Function(line)
                Dim l As String = Regex.Replace(line, "^(\s*)(" & LabelPattern & ")", "$1[[SPEAKER:$2]]")
                l = Regex.Replace(l, "\b(\d+)(st|nd|rd|th)\b", "$1[[SUP:$2]]")
                l = Regex.Replace(l, "\(([^()\[\]\n]+)\)", "[[ITALIC:($1)]]")
                Return Regex.Replace(l, "\b(merci|oui|bonjour|d'accord)\b", "[[LANG:fr-CA:$1]]", RegexOptions.IgnoreCase)
            End Function)
        Return String.Join(vbLf, lines)
    End Function
#End Region

#Region "Chat completions (participant and glossary imports)"
    ''' <summary>
    ''' Fills the schema named in the prompt (Participants or Entries) from its SOURCE TEXT.
    ''' </summary>
    Public Function ChatComplete(body As JObject) As JObject
        Dim messages = TryCast(body("messages"), JArray)
        If messages Is Nothing Then Throw New ArgumentException("messages is required")
        Dim prompt As String = String.Join(vbLf, messages.Where(Function(m) CStr(m("role")) = "user").Select(Function(m) CStr(m("content")))).Replace(vbCrLf, vbLf)
        Dim schemaAt As Integer = prompt.IndexOf("SCHEMA:")
        Dim sourceAt As Integer = prompt.IndexOf("SOURCE TEXT:")
        Dim schema As String = If(schemaAt >= 0 AndAlso sourceAt > schemaAt, prompt.Substring(schemaAt, sourceAt - schemaAt), "")
        Dim source As String = If(sourceAt >= 0, prompt.Substring(sourceAt + "SOURCE TEXT:".Length), prompt)

        Dim answer As JObject
        If schema.Contains("""Participants""") Then
            answer = ParticipantsFrom(source)
        ElseIf schema.Contains("""Entries""") Then
            answer = GlossaryFrom(source)
        Else
            answer = New JObject From {{"Warnings", New JArray("The prompt names no schema with Participants or Entries.")}}
        End If

        Return New JObject From {
            {"id", "chatcmpl-" & NexusData.Sha256Hex(prompt).Substring(0, 24)}, {"object", "chat.completion"},
            {"created", DateTimeOffset.UtcNow.ToUnixTimeSeconds()}, {"model", body("model")},
            {"choices", New JArray(New JObject From {
                {"index", 0},
                {"message", New JObject From {{"role", "assistant"}, {"content", answer.ToString(Formatting.None)}}},
                {"finish_reason", "stop"}
            })}
        }
    End Function

    ''' <summary>
    ''' One participant per line: "Name, Role, Notes…", with "(Party)" or "for Party", "of/from
    ''' Firm", an optional title (Mr., Dr., …), and a category from a "Category:" prefix or a
    ''' "Category:" heading line.
    ''' </summary>
    Public Shared Function ParticipantsFrom(source As String) As JObject
        Dim participants As New JArray()
        Dim warnings As New JArray()
        Dim heading As String = ""
        For Each raw In source.Split(ControlChars.Lf)
            Dim line As String = Regex.Replace(raw, "^\s*(?:[-*•]|\d+[.)])\s*", "").Trim()
            If line = "" Then Continue For
            If line.EndsWith(":") Then heading = line.TrimEnd(":"c).Trim() : Continue For
            Dim category As String = heading
            Dim prefixed = Regex.Match(line, "^([A-Za-z][A-Za-z ]{1,30}):\s*(.+)$")
            If prefixed.Success Then category = prefixed.Groups(1).Value.Trim() : line = prefixed.Groups(2).Value

            Dim party As String = "", firm As String = "", title As String = ""
            Dim m = Regex.Match(line, "\(([^)]*)\)")
            If m.Success Then party = m.Groups(1).Value.Trim() : line = line.Remove(m.Index, m.Length)
            m = Regex.Match(line, "\bfor\s+(?:the\s+)?([^,]+)", RegexOptions.IgnoreCase)
            If m.Success AndAlso party = "" Then party = m.Groups(1).Value.Trim() : line = line.Remove(m.Index, m.Length)
            m = Regex.Match(line, "\b(?:of|from)\s+([^,]+)", RegexOptions.IgnoreCase)
            If m.Success Then firm = m.Groups(1).Value.Trim() : line = line.Remove(m.Index, m.Length)
            Dim fields = line.Split(","c).Select(Function(f) f.Trim()).Where(Function(f) f <> "").ToList()
            If fields.Count = 0 OrElse Not Regex.IsMatch(fields(0), "\p{L}") Then
                warnings.Add($"Skipped a line with no name: {raw.Trim()}")
                Continue For
            End If
            Dim name As String = fields(0)
            m = Regex.Match(name, "^(Mr|Mrs|Ms|Dr|Hon|Prof)\.?\s+", RegexOptions.IgnoreCase)
            If m.Success Then title = m.Value.Trim() : name = name.Substring(m.Length)
            If category = "" Then
                category = "Other"
                warnings.Add($"No category given for {name}; filed under Other.")
            End If
            participants.Add(New JObject From {
                {"Id", NameGuid(category & "|" & name)}, {"Name", name}, {"Category", category}, {"Party", party},
                {"Role", If(fields.Count > 1, fields(1), "")}, {"Title", title}, {"Firm", firm},
                {"Notes", String.Join("; ", fields.Skip(2))}, {"IsActive", True}, {"Appeared", True}
            })
        Next
        If participants.Count = 0 Then warnings.Add("No participants could be identified in the source text.")
        Return New JObject From {{"Participants", participants}, {"Warnings", warnings}}
    End Function

    ''' <summary>
    ''' One entry per line: "(not X or Y)" gives misspellings, "(aka X)" or "also called X" gives
    ''' aliases, any other parenthesis becomes the note, and the rest is the canonical spelling.
    ''' </summary>
    Public Shared Function GlossaryFrom(source As String) As JObject
        Dim entries As New JArray()
        Dim warnings As New JArray()
        Dim splitList = Function(s As String) New JArray(Regex.Split(s, ",|\bor\b").Select(Function(x) x.Trim(" "c, "'"c, """"c)).Where(Function(x) x <> ""))
        For Each raw In source.Split(ControlChars.Lf)
            Dim line As String = Regex.Replace(raw, "^\s*(?:[-*•]|\d+[.)])\s*", "").Trim()
            If line = "" Then Continue For
            Dim misspellings As New JArray(), aliases As New JArray(), notes As New List(Of String)
            For Each m As Match In Regex.Matches(line, "\((?:definitely\s+)?not\s+([^)]*)\)", RegexOptions.IgnoreCase)
                For Each x In splitList(m.Groups(1).Value) : misspellings.Add(x) : Next
            Next
            line = Regex.Replace(line, "\((?:definitely\s+)?not\s+[^)]*\)", "", RegexOptions.IgnoreCase)
            For Each m As Match In Regex.Matches(line, "\(?\b(?:aka|a\.k\.a\.|also called|short form)[:\s]+([^)]*)\)?", RegexOptions.IgnoreCase)
                For Each x In splitList(m.Groups(1).Value) : aliases.Add(x) : Next
            Next
            line = Regex.Replace(line, "\(?\b(?:aka|a\.k\.a\.|also called|short form)[:\s]+[^)]*\)?", "", RegexOptions.IgnoreCase)
            For Each m As Match In Regex.Matches(line, "\(([^)]*)\)")
                notes.Add(m.Groups(1).Value.Trim())
            Next
            line = Regex.Replace(line, "\([^)]*\)", "")
            Dim canonical As String = line.Trim(" "c, ","c, ";"c, "-"c, "–"c, "—"c, ControlChars.Tab)
            If canonical = "" Then
                warnings.Add($"Skipped a line with no spelling: {raw.Trim()}")
                Continue For
            End If
            entries.Add(New JObject From {
                {"Canonical", canonical}, {"Aliases", aliases}, {"CommonMisspellings", misspellings},
                {"Notes", String.Join("; ", notes)}, {"Active", True}
            })
        Next
        If entries.Count = 0 Then warnings.Add("The source text is empty or holds no usable spellings.")
        Return New JObject From {{"Entries", entries}, {"Warnings", warnings}}
    End Function

    Private Shared Function NameGuid(text As String) As String
        Dim hash = NexusData.Sha256Hex(text)
        Return New Guid(Enumerable.Range(0, 16).Select(Function(i) Convert.ToByte(hash.Substring(i * 2, 2), 16)).ToArray()).ToString()
    End Function
#End Region
End Class
