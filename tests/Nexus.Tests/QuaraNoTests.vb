Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Nexus
Imports NexusServer

Public Class QuaraNoTests
    ''' <summary>
    ''' Includes both Static and Instance so the reflection helpers can reach private members of
    ''' either kind. MenuItem needs Static to read the shared ToolStripManager.toolstrips field.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static

    Shared Sub New()
        ' The client runs Application.StartupPath\ffmpeg.exe; under the test host that is the host's
        ' folder, so the ffmpeg.exe built beside Nexus.exe is copied there.
        Dim target = Path.Combine(Application.StartupPath, "ffmpeg.exe")
        ' The copy is made only when no ffmpeg.exe is there yet, so a folder that already has one
        ' keeps it.
        If Not File.Exists(target) Then File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Form1).Assembly.Location), "ffmpeg.exe"), target)
        ' Sets the client's AiApiUrl setting to Server.SiteUrl before any test builds a client, so
        ' QUARANO requests go to that address.
        Global.My.MySettings.Default("AiApiUrl") = Server.SiteUrl
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Takes the first method that has this name and this argument count, so overloads with the
    ''' same count are not told apart. An array meant as a single argument must be wrapped in CObj;
    ''' otherwise VB treats it as the ParamArray itself and spreads its elements.
    ''' </summary>
    Private Shared Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethods(Hidden).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length).Invoke(target, args)
    End Function

    ''' <summary>
    ''' Returns Nothing when FindControls yields no match, so a call chained on the result then
    ''' throws NullReferenceException.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(root As Control, Optional pred As Func(Of T, Boolean) = Nothing) As T
        Return FindControls(root, pred).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Holds the first exception raised inside a Steps action; later ones are dropped so the first
    ''' cause is the one reported. xUnit creates a new instance for each test, so the field starts
    ''' as Nothing each time.
    ''' </summary>
    Private failure As Exception

    ''' <summary>
    ''' Runs the steps on a modal dialog once its own message loop runs. A failing step is kept for
    ''' the test to report and closes the dialog, so the test still ends.
    ''' </summary>
    Private Sub Steps(f As Form, act As Action)
        ' BeginInvoke queues the action on the form, so it runs only once ShowDialog's loop is
        ' pumping, while the test's own call that opened the dialog is still blocked.
        f.BeginInvoke(Sub()
                          Try
                              act()
                          Catch ex As Exception
                              If failure Is Nothing Then failure = ex
                              f.Close()
                          End Try
                      End Sub)
    End Sub

    Private Shared Function OpenForm(Of T As Form)() As T
        ' Application.OpenForms lists only forms that are open now, so a closed viewer or progress
        ' form is not returned.
        Return Application.OpenForms.OfType(Of T).FirstOrDefault()
    End Function

    ''' <summary>A sine tone of the given length made by ffmpeg, in a file with a name of its own.</summary>
    Private Shared Function Sine(seconds As Integer, ext As String) As String
        ' Eight hex characters of a new GUID make each name distinct, for example
        ' quarano-30s-1a2b3c4d.wav, so repeated runs do not reuse a file.
        Dim file = Path.Combine(Path.GetTempPath(), $"quarano-{seconds}s-{Guid.NewGuid().ToString("N").Substring(0, 8)}.{ext}")
        ' The lavfi sine source gives a 440 Hz tone, mono at 8 kHz. The extension of the output
        ' path picks the container, so wav and mp3 come from the same command. ffmpeg is started
        ' by bare name.
        Using p = Process.Start(New ProcessStartInfo("ffmpeg", $"-hide_banner -loglevel error -f lavfi -i sine=frequency=440:duration={seconds} -ac 1 -ar 8000 -b:a 32k ""{file}""") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
        Return file
    End Function

    Private Shared Function Api(client As Form1) As HttpClient
        ' The trailing slash matters: a relative path such as projects/1/files is resolved under
        ' the API path only when the base URI ends in '/'. Without it, the last segment of ApiPath
        ' would be replaced.
        Dim http As New HttpClient With {.BaseAddress = New Uri(client.SiteURL & client.ApiPath & "/")}
        ' Takes the token the client holds at this moment, so it must follow LogIn. Callers
        ' dispose the returned HttpClient.
        http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", client.SavedToken)
        Return http
    End Function

    ''' <summary>Signs in as admin and opens the hearing's tab; returns its Audio list.</summary>
    Private Shared Function OpenAudioList(client As Form1) As ListView
        LogIn(client, "admin", "Admin#2026")
        ' The first tab is the job list that appears after sign-in.
        Pump(Function() client.Tabs_Container.TabPages.Count > 0)
        Dim label = Find(Of Label)(client.Tabs_Container.TabPages(0), Function(l) l.Text = "Okafor v. Halifax Port Authority")
        ' Calls the protected OnDoubleClick so the label's DoubleClick handlers run as on a real
        ' double-click; the job then opens in a second tab.
        GetType(Control).GetMethod("OnDoubleClick", Hidden).Invoke(label, {EventArgs.Empty})
        Pump(Function() client.Tabs_Container.TabPages.Count > 1)
        ' Reads from the tab that is selected after the job opens, and returns Nothing when that
        ' tab has no ListView named Audio.
        Return Find(Of ListView)(client.Tabs_Container.SelectedTab, Function(l) l.Name = "Audio")
    End Function

    ''' <summary>Puts the audio file into the Audio section on the server and refreshes the list.</summary>
    Private Shared Function Upload(client As Form1, lv As ListView, file As String) As String
        Using http = Api(client), form As New MultipartFormDataContent()
            ' The part is named "file" and carries the bare file name. Discard and ServerMetadata
            ' later match physical_file_name against this same name.
            form.Add(New ByteArrayContent(IO.File.ReadAllBytes(file)), "file", Path.GetFileName(file))
            ' Blocks on Result until the upload answers; any non-success status fails the test
            ' here.
            Assert.True(http.PostAsync("projects/1/sections/Audio/files", form).Result.IsSuccessStatusCode)
        End Using
        client.RefreshControl(lv)
        ' Waiting for the row by name means the later menu clicks can select it.
        Pump(Function() lv.Items.Cast(Of ListViewItem).Any(Function(i) i.Text = Path.GetFileName(file)))
        Return Path.GetFileName(file)
    End Function

    ''' <summary>Right-clicks the control (on the named row of a list) as a user does and returns the menu entry with the given text.</summary>
    Private Shared Function MenuItem(target As Control, row As String, text As String) As ToolStripItem
        ' lv is Nothing for a control that is not a list. Such callers pass Nothing for row,
        ' because selecting a row would throw.
        Dim lv = TryCast(target, ListView)
        If row IsNot Nothing Then
            lv.SelectedItems.Clear()
            ' Clearing the selection first leaves only the named row selected.
            lv.Items.Cast(Of ListViewItem).First(Function(i) i.Text = row).Selected = True
        End If
        ' The right-button event is raised as OnMouseUp on a ListView and as OnMouseClick on any
        ' other control. The point (5, 5) is inside the control.
        GetType(Control).GetMethod(If(lv Is Nothing, "OnMouseClick", "OnMouseUp"), Hidden).Invoke(target, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
        ' ToolStripManager keeps a private shared list of weak references to ToolStrips. Reading
        ' it finds the menu just shown without any reference to it.
        Dim strips = CType(GetType(ToolStripManager).GetField("toolstrips", Hidden).GetValue(Nothing), List(Of WeakReference))
        ' Collected references give Nothing from TryCast and are skipped. The last visible menu is
        ' taken as the one just opened.
        Dim menu = strips.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Last(Function(m) m IsNot Nothing AndAlso m.Visible)
        ' The popup is closed before returning, and its items can still be clicked afterwards.
        menu.Close()
        ' Returns Nothing when no entry has exactly this text.
        Return menu.Items.Cast(Of ToolStripItem).FirstOrDefault(Function(i) i.Text = text)
    End Function

    ''' <summary>Deletes the uploaded file and purges it from the recycle bin, so other tests see the seeded project.</summary>
    Private Shared Sub Discard(client As Form1, name As String)
        Using http = Api(client)
            Dim files = JArray.Parse(http.GetStringAsync("projects/1/files").Result)
            ' First throws if no listed file has this name, so a missing upload fails here.
            Dim id = CStr(files.Cast(Of JObject).First(Function(f) CStr(f("physical_file_name")) = name)("fileId"))
            http.DeleteAsync($"projects/1/files/{id}").Wait()
            ' The first delete leaves the file in the recycle bin, so the same id is purged there
            ' as well.
            http.DeleteAsync($"recycleBin/{id}/permanent").Wait()
        End Using
        ' The temp sine file has the same name as the upload, because Upload sent Path.GetFileName
        ' of it.
        File.Delete(Path.Combine(Path.GetTempPath(), name))
    End Sub

    Private Shared Function ServerMetadata(client As Form1, name As String) As JObject
        Using http = Api(client)
            Dim files = JArray.Parse(http.GetStringAsync("projects/1/files").Result)
            ' The metadata value is itself a JSON string inside the file record, so it is parsed a
            ' second time.
            Return JObject.Parse(CStr(files.Cast(Of JObject).First(Function(f) CStr(f("physical_file_name")) = name)("metadata")))
        End Using
    End Function

    ''' <summary>Runs QUARANO on the row through its menu entry and waits for the transcript viewer.</summary>
    Private Shared Function RunQuaraNo(lv As ListView, row As String, audioPrep As Integer) As QuaraNoTranscriptViewer
        ' ToList copies the forms first because closing them changes OpenForms during the loop.
        ' Closing old viewers means OpenForm later finds only the ones this run opens.
        For Each old In Application.OpenForms.OfType(Of Form).Where(Function(f) TypeOf f Is QuaraNoTranscriptViewer OrElse TypeOf f Is QuaraNoProgressForm).ToList()
            old.Close()
        Next
        ' Answers the settings dialog by picking the audio-prep choice by index and then pressing
        ' OK.
        OnDialog = Sub(f)
                       Dim config = DirectCast(f, QuaraNoConfigDialog)
                       config.cmbAudioPrep.SelectedIndex = audioPrep
                       config.btnOK.PerformClick()
                   End Sub
        ' Counting messages first lets the wait also end on any new message box, so a failed run
        ' returns early rather than waiting out the 180 limit.
        Dim shown = Messages.Count
        MenuItem(lv, row, "Send to QUARANO (Rough Draft)").PerformClick()
        Pump(Function() OpenForm(Of QuaraNoTranscriptViewer)() IsNot Nothing OrElse Messages.Count > shown, 180)
        ' Returns Nothing when a message, not the viewer, ended the wait.
        Return OpenForm(Of QuaraNoTranscriptViewer)()
    End Function

    ''' <summary>The words of a transcript, lower case, without speaker labels and repeats.</summary>
    Private Shared Function Words(text As String) As String
        ' Labels become spaces so the words on either side of a speaker change don't run together.
        text = Regex.Replace(text, "(THE CHAIR|MR\. OKAFOR|MS\. TREMBLAY|THE WITNESS):", " ")
        ' Letters and digits of any script make up words, so punctuation and asterisks drop out.
        Dim list = Regex.Matches(text.ToLowerInvariant(), "[\p{L}\p{Nd}]+").Cast(Of Match).Select(Function(m) m.Value).ToList()
        ' Only back-to-back repeats are removed: "the the cat the" becomes "the cat the". A seam
        ' that says a word twice therefore still compares equal.
        Return String.Join(" ", list.Where(Function(w, i) i = 0 OrElse list(i - 1) <> w))
    End Function
#End Region

    <Fact>
    Public Sub SendToQuaraNoOnShortAudioThenViewAndEditTheTranscript()
        Using client = StartClient()
            Dim lv = OpenAudioList(client)
            Dim name = Upload(client, lv, Sine(30, "wav"))
            Try
                ' Cancel in the settings dialog ends the job before anything runs.
                Dim running = Application.OpenForms.OfType(Of QuaraNoProgressForm).Count()
                OnDialog = Sub(f) DirectCast(f, QuaraNoConfigDialog).btnCancel.PerformClick()
                MenuItem(lv, name, "Send to QUARANO (Rough Draft)").PerformClick()
                ' A condition that is never true just keeps the loop running for the limit of 1,
                ' giving a job started by the click time to show its progress form.
                Pump(Function() False, 1)
                Assert.Equal(running, Application.OpenForms.OfType(Of QuaraNoProgressForm).Count())

                ' Index 1 is the second audio-prep choice; the long-audio test uses 0.
                Dim viewer = RunQuaraNo(lv, name, 1)
                ' When the viewer is missing, the failure text shows every message box and the
                ' status bar's first item.
                Assert.True(viewer IsNot Nothing, String.Join("|", Messages) & client.Status_Main.Items(0).Text)
                Dim progress = OpenForm(Of QuaraNoProgressForm)()
                ' ChrW(&H2713) is the check-mark character; every task row must show it.
                Assert.All(progress.TaskListView.Items.Cast(Of ListViewItem), Sub(i) Assert.Equal(ChrW(&H2713), i.Text))
                Dim auditRows = viewer.lvAuditNotes.Items.Count
                Assert.NotEqual(0, auditRows)
                Dim meta = ServerMetadata(client, name)
                ' The server keeps the rough draft only as archived, and stores RTF output and
                ' audit text without the notes heading.
                Assert.True(CBool(meta("QuaraNo")("roughDraftArchived")))
                Assert.Null(meta("QuaraNo")("roughDraft"))
                Assert.StartsWith("{\rtf1", CStr(meta("BeautifiedRTF")))
                Assert.DoesNotContain("=== AUDIT NOTES ===", CStr(meta("AuditPlain")))
                viewer.Close()

                ' View Transcript: the audit list jumps to a flagged word, Verify Spelling clears its
                ' asterisk, and closing saves the edit after the question is answered Yes.
                Dim token As String = Nothing, selected As String = Nothing, rows As Integer, editable As Boolean, verifyEnabled As Boolean, copied As String = Nothing
                ' The viewer is modal, so its checks run through Steps. They fill the locals
                ' above, which are asserted once View Transcript returns.
                OnDialog = Sub(f) Steps(f, Sub()
                    Dim v = DirectCast(f, QuaraNoTranscriptViewer)
                    rows = v.lvAuditNotes.Items.Count
                    v.cbAllowEditing.Checked = True
                    editable = Not v.rtbTranscript.ReadOnly
                    Dim row = v.lvAuditNotes.Items(0)
                    token = CType(row.Tag, AuditEntry).TokenCore
                    row.Selected = True
                    ' Activating the row selects its flagged token in the transcript, which is
                    ' read back just after.
                    GetType(ListView).GetMethod("OnItemActivate", Hidden).Invoke(v.lvAuditNotes, {EventArgs.Empty})
                    selected = v.rtbTranscript.SelectedText
                    ' A right-click on the row opens the audit menu, as a user opens it.
                    Dim spot = row.Bounds.Location + New Size(2, 2)
                    ' The mouse-down comes first, so the row under the point is the one the menu
                    ' acts on; Show then opens the menu at the same spot.
                    GetType(Control).GetMethod("OnMouseDown", Hidden).Invoke(v.lvAuditNotes, {New MouseEventArgs(MouseButtons.Right, 1, spot.X, spot.Y, 0)})
                    v.cmsAuditNotes.Show(v.lvAuditNotes, spot)
                    verifyEnabled = v.mnuVerifySpelling.Enabled
                    v.mnuVerifySpelling.PerformClick()
                    v.cmsAuditNotes.Close()
                    v.btnCopyToClipboard.PerformClick()
                    copied = v.btnCopyToClipboard.Text
                    ' Queued before Close, because closing asks whether to save the modified
                    ' transcript.
                    Answers.Enqueue(DialogResult.Yes)
                    v.Close()
                End Sub)
                MenuItem(lv, name, "View Transcript").PerformClick()
                Assert.Null(failure)
                Assert.Equal(auditRows, rows)
                Assert.True(editable)
                ' The selection includes the asterisk that marks a flagged token, so Okafr would
                ' select as Okafr*.
                Assert.Equal(token & "*", selected)
                Assert.True(verifyEnabled)
                Assert.Equal("Copied!", copied)
                Assert.Contains(Messages, Function(m) m.Contains("Transcript has been modified"))
                Dim saved = CStr(ServerMetadata(client, name)("BeautifiedRTF"))
                Assert.Contains(token, saved)
                ' Verify Spelling removed the asterisk in the saved RTF, while the word itself
                ' stays.
                Assert.DoesNotContain(token & "*", saved)
            Finally
                ' Runs even when an assertion fails, so the seeded project is left as the other
                ' tests expect.
                Discard(client, name)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SendToQuaraNoOnLongAudioTranscribesInStitchedChunks()
        Using client = StartClient()
            Dim lv = OpenAudioList(client)
            ' At 630 s, the chunk plan gives 0+615 and 600+30: two chunks sharing 15 s, so the run
            ' must split and stitch.
            Dim name = Upload(client, lv, Sine(630, "mp3"))
            Try
                Dim viewer = RunQuaraNo(lv, name, 0)
                Assert.True(viewer IsNot Nothing, String.Join("|", Messages) & client.Status_Main.Items(0).Text)
                ' The stand-in says one word per second of the recording, the same words for the same
                ' seconds, so a good stitch reads as the whole recording said once.
                Dim audited = Regex.Replace(CStr(ServerMetadata(client, name)("AuditPlain")), "\*", "")
                Assert.Equal(Words(AiStandIn.Words(0, 630)), Words(audited))
                viewer.Close()
            Finally
                Discard(client, name)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ChunksCoverTheRecordingAndStitchingDropsOnlyTheOverlap()
        Using client As New Form1()
            ' 1230.5 s gives chunks that start every 600 s and last 615 s, the last one cut to
            ' what remains: 1230.5 − 1200 = 30.5.
            Dim plan = CType(Invoke(client, "BuildQuaraNoTranscriptionChunks", "/tmp/day.mp3", 1230.5), IList).Cast(Of Object).ToList()
            Assert.Equal({"0+615", "600+615", "1200+30.5"}, plan.Select(Function(c) $"{c.StartSeconds}+{c.DurationSeconds}"))
            ' Chunk files take the source name with a 1-based, three-digit suffix, so the third
            ' chunk is day_chunk_003.mp3.
            Assert.EndsWith("day_chunk_003.mp3", CStr(plan(2).Path))
            ' A recording of zero seconds yields an empty plan.
            Assert.Empty(CType(Invoke(client, "BuildQuaraNoTranscriptionChunks", "/tmp/day.mp3", 0.0), IList))

            ' Neighbouring chunks share 15 s: the shared words are said once; a blank chunk is skipped.
            Dim merged = CStr(Invoke(client, "MergeQuaraNoChunkTranscripts", CObj({AiStandIn.Words(0, 615), " ", AiStandIn.Words(600, 30)})))
            Assert.Equal(Words(AiStandIn.Words(0, 630)), Words(merged))
            ' Fewer than 8 shared words is no overlap: nothing is cut and a blank line marks the seam.
            Assert.Equal("a b c d" & Environment.NewLine & Environment.NewLine & "c d e",
                         Invoke(client, "MergeQuaraNoChunkTranscripts", CObj({"a b c d", "c d e"})))
        End Using
    End Sub

    <Fact>
    Public Sub AuditNotesParseAndMarkupTokensBecomeRtf()
        Using client As New Form1()
            ' Keys match regardless of case. A line with no token, or one not starting with
            ' AUDIT|, gives no entry. A Reason with no '=' is empty, and unknown Type or Severity
            ' values fall back to Other and Medium.
            Dim notes = CType(Invoke(client, "ParseAuditNotes",
                "AUDIT|token=Okafr*|Reason=Not in the list|Type=unrecognizedpropernoun|Severity=HIGH" & vbCrLf &
                "AUDIT|Reason=no token" & vbLf & "Note: AUDIT|Token=x" & vbLf & "AUDIT|Token=(exhibit)*|Type=Bogus|Severity=Bogus|Reason"), List(Of AuditEntry))
            ' TokenCore drops the asterisk and the surrounding parentheses, so (exhibit)* gives
            ' exhibit.
            Assert.Equal({"Okafr*|Okafr|Not in the list|UnrecognizedProperNoun|High", "(exhibit)*|exhibit||Other|Medium"},
                         notes.Select(Function(n) $"{n.Token}|{n.TokenCore}|{n.Reason}|{n.Type}|{n.Severity}"))

            ' QuaraNo_FormatToRtf returns a Task, which is read through Result.
            Dim rtf = Function(text As String, bold As Boolean) CType(Invoke(client, "QuaraNo_FormatToRtf", text, bold), Task(Of String)).Result
            ' Every output opens with this header: Courier New, with \fs24 being 12 pt in RTF
            ' half-points.
            Dim head = "{\rtf1\ansi\deflang4105{\fonttbl{\f0 Courier New;}}\f0\fs24" & Environment.NewLine
            ' Each line starts with \tab and ends with \par, and the blank middle line is dropped.
            ' Braces and backslashes in the text are escaped, and SUP, SUB and ITALIC markers
            ' become RTF groups. LANG switches \lang for a known culture and leaves zz-ZZ text
            ' plain.
            Assert.Equal(head & "\tab \b THE CHAIR:\b0  \{a\} \\b the 21\super st\nosupersub  day\par" &
                         "\tab \i (inaudible)\i0  H\sub 2\nosupersub O \lang3084 merci\lang4105  zz\par}",
                         rtf("[[SPEAKER:THE CHAIR:]] {a} \b the 21[[SUP:st]] day" & vbCrLf & "  " & vbCrLf & "[[ITALIC:(inaudible)]] H[[SUB:2]]O [[LANG:fr-CA:merci]] [[LANG:zz-ZZ:zz]]", True))
            ' With bold False, the speaker label stays plain text.
            Assert.Equal(head & "\tab THE CHAIR: yes\par}", rtf("[[SPEAKER:THE CHAIR:]] yes", False))
        End Using
    End Sub

    <Fact>
    Public Sub ImportsFillTheEditorsWhichRefuseBlankNamesAndTerms()
        Using client = StartClient()
            ' Only its side effect is needed: signing in and opening the hearing tab.
            OpenAudioList(client)
            Dim tab = client.Tabs_Container.SelectedTab
            Dim preview As String = Nothing, imported As New List(Of String)
            ' One handler serves every dialog that opens. The text source dialog gets glossary or
            ' participant text depending on its title, the participant preview is read and
            ' accepted, and any other dialog is the editor itself.
            OnDialog = Sub(f)
                           If TypeOf f Is TextImportDialog Then
                               Dim d = DirectCast(f, TextImportDialog)
                               d.txtSource.Text = If(d.Text.Contains("Glossary"), "Okafor (not Okafer or Okafur)" & vbLf & "HPA (aka Halifax Port Authority)",
                                                     "Panel:" & vbLf & "Luc Tremblay, Chair" & vbLf & "Counsel:" & vbLf & "Ms. Grace Okafor, Counsel (Applicant)")
                               d.btnOK.PerformClick()
                           ElseIf TypeOf f Is ParticipantImportPreviewDialog Then
                               preview = DirectCast(f, ParticipantImportPreviewDialog).txtPreview.Text
                               DirectCast(f, ParticipantImportPreviewDialog).btnOK.PerformClick()
                           Else
                               ' The editor is modal, so its steps run through Steps.
                               Steps(f, Sub()
                                   Dim list = Find(Of ListBox)(f)
                                   Find(Of Button)(f, Function(b) b.Text = "Import").PerformClick()
                                   ' Waiting for the Unsaved changes label means the import has
                                   ' filled the list.
                                   Pump(Function() Find(Of Label)(f, Function(l) l.Text = "Unsaved changes.") IsNot Nothing, 30)
                                   imported.AddRange(list.Items.Cast(Of Object).Select(Function(i) list.GetItemText(i)))
                                   ' A new entry without a name or term keeps the editor from saving; closing discards.
                                   Find(Of Button)(f, Function(b) b.Text = "Add").PerformClick()
                                   Find(Of Button)(f, Function(b) b.Text = "Save").PerformClick()
                                   ' Answers Yes to the discard question that Cancel raises.
                                   Answers.Enqueue(DialogResult.Yes)
                                   Find(Of Button)(f, Function(b) b.Text = "Cancel").PerformClick()
                               End Sub)
                           End If
                       End Sub
            ' The participants menu is opened on the panel holding the participant label, hence
            ' Parent.
            MenuItem(Find(Of Label)(tab, Function(l) l.Text.StartsWith("Luc Tremblay")).Parent, Nothing, "Manage participants…").PerformClick()
            MenuItem(Find(Of ListView)(tab, Function(l) l.Name = "Glossary"), Nothing, "Manage glossary…").PerformClick()
            Assert.Null(failure)
            Assert.Contains("Grace Okafor — Counsel", preview)
            Assert.Equal({"Luc Tremblay — Panel", "Grace Okafor — Counsel (Applicant)", "Halifax Port Authority", "Okafor", "HPA"}, imported)
            ' Each editor must show exactly one validation message, caused by the blank entry that
            ' Add created.
            Assert.Equal({"Validation: Each participant must have a Name before saving.", "Validation: Each glossary entry must have a Term."},
                         Messages.Where(Function(m) m.StartsWith("Validation")))
        End Using
    End Sub

    <Fact>
    Public Sub PromptEditorChecksRequiredPromptsAndTheSpeakerTokenBeforeSaving()
        Using client = StartClient()
            LogIn(client, "admin", "Admin#2026")
            client.OpenSettingsMenu()
            OnDialog = Sub(f) Steps(f, Sub()
                Dim list = Find(Of ListBox)(f), box = Find(Of TextBox)(f), save = Find(Of Button)(f, Function(b) b.Text = "Save")
                Pump(Function() list.Items.Count > 0)
                ' An edit takes effect by selecting the item, setting the text, then raising
                ' OnValidated, in that order.
                Dim edit = Sub(label As String, text As String)
                               list.SelectedItem = list.Items.Cast(Of PromptEditorItem).First(Function(i) i.Label.StartsWith(label))
                               box.Text = text
                               GetType(Control).GetMethod("OnValidated", Hidden).Invoke(box, {EventArgs.Empty})
                           End Sub
                ' The first save fails because Phase II is blank, the second because Phase IV
                ' lacks the speaker token, and the third succeeds.
                edit("Phase II ", " ")
                edit("Phase IV ", "Format the transcript as RTF.")
                save.PerformClick()
                edit("Phase II ", "Audit the transcript, edited.")
                save.PerformClick()
                edit("Phase IV ", "Format the transcript as RTF. {{SPEAKER_FORMATTING_RULES}}")
                save.PerformClick()
                ' Waits for the successful save to hide the editor.
                Pump(Function() Not f.Visible)
            End Sub)
            Find(Of Button)(client.Tabs_Container.SelectedTab, Function(b) b.Name = "btn_SystemPrompts").PerformClick()
            Assert.Null(failure)
            ' Exactly these two messages appear, one for each failed save, and none for the save
            ' that succeeds.
            Assert.Equal({": Phase II – Auditing cannot be empty.", ": Phase IV – RTF Formatting must contain {{SPEAKER_FORMATTING_RULES}}."}, Messages)
            Using http = Api(client)
                ' value_json is a JSON string inside the response, so it is parsed a second time.
                Dim prompts = JObject.Parse(CStr(JObject.Parse(http.GetStringAsync("vars/SystemPrompts").Result)("value_json")))("Prompts")
                Assert.Equal("Audit the transcript, edited.", CStr(prompts("PhaseII_Auditing")))
            End Using
        End Using
    End Sub
End Class
