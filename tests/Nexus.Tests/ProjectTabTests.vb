Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports Nexus
Imports NexusServer

''' <summary>Project tabs, their files and panels, the project menus and New Project, driven as a user would.</summary>
Public Class ProjectTabTests
    ''' <summary>
    ''' Calls a non-public On… handler by reflection, choosing the overload whose single parameter
    ''' is exactly the type of e. This lets a test fire clicks, drags and mouse events without real
    ''' input. A name or argument type that matches nothing makes GetMethod return Nothing, and
    ''' Invoke then throws.
    ''' </summary>
    Private Shared Sub Raise(c As Object, method As String, e As EventArgs)
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    Private Shared Sub RightClick(c As Control, Optional method As String = "OnMouseUp")
        ' A single right-button press at point (5,5) in client coordinates goes to OnMouseUp
        ' unless the caller names another handler; the tree and info panels are driven through
        ' OnMouseClick.
        Raise(c, method, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
    End Sub

    ''' <summary>The context menu shown last (the client shows them at the cursor and keeps no reference).</summary>
    Private Shared Function ShownMenu() As ContextMenuStrip
        ' Takes the last visible context menu. When only one menu is open, that is the one just
        ' shown; with none open, Last throws.
        Return ShownMenus().Last
    End Function

    Private Shared Function ShownMenus() As List(Of ContextMenuStrip)
        ' Reads ToolStripManager's private static list of weak references to every tool strip.
        ' Collected targets and strips that are not context menus become Nothing and are dropped,
        ' and only visible menus are kept.
        Dim strips = CType(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
        Return strips.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Where(Function(m) m IsNot Nothing AndAlso m.Visible).ToList()
    End Function

    ''' <summary>Opens a job row's own menu as a right-click on it does.</summary>
    Private Shared Function RowMenu(row As Control) As ContextMenuStrip
        ' The internal SetSourceControl makes the menu's SourceControl the row, as a real
        ' right-click would. The menu is then shown at the row's top-left corner.
        GetType(ContextMenuStrip).GetMethod("SetSourceControl", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(row.ContextMenuStrip, {row})
        row.ContextMenuStrip.Show(row, Point.Empty)
        Return row.ContextMenuStrip
    End Function

    ''' <summary>A stand-in server of this class's own, so the projects and files made here stay out of other tests.</summary>
    Private Shared ReadOnly own As New Lazy(Of StandInServer)(Function()
                                                                  ' Built and started on the first use of own.Value,
                                                                  ' then shared by every test in this class; it is a
                                                                  ' separate instance from the harness's Server.
                                                                  Dim s As New StandInServer(0, Nothing)
                                                                  s.Start()
                                                                  Return s
                                                              End Function)

    ''' <summary>
    ''' StartClient waits for the app token from the harness's server. SiteURL is then pointed at
    ''' this class's server before LogIn, so the sign-in and every later call go there. Compact is
    ''' set before sign-in so the job list is first drawn in that style. The last wait ensures the
    ''' job list tab exists before the caller looks at it.
    ''' </summary>
    Private Shared Function SignIn(user As String, password As String, Optional compact As Boolean = False) As Form1
        Dim client = StartClient()
        client.SiteURL = own.Value.SiteUrl
        If compact Then client.JobListStyle = Form1.JobListStyles.Compact
        LogIn(client, user, password)
        Pump(Function() client.Tabs_Container.TabPages.Count > 0)
        Return client
    End Function

    ''' <summary>
    ''' Returns menu items only; separators and other item kinds are skipped.
    ''' </summary>
    Private Shared Function Items(menu As ToolStrip) As String()
        Return menu.Items.OfType(Of ToolStripMenuItem).Select(Function(i) i.Text).ToArray()
    End Function

    ''' <summary>
    ''' Walks the submenus by exact text, and First throws on a missing entry. After the click the
    ''' menu is closed and the queue pumped once, so work the click posted runs before the next
    ''' step.
    ''' </summary>
    Private Shared Sub Choose(menu As ContextMenuStrip, ParamArray path() As String)
        Dim item = menu.Items.OfType(Of ToolStripMenuItem).First(Function(i) i.Text = path(0))
        For Each p In path.Skip(1)
            item = item.DropDownItems.OfType(Of ToolStripMenuItem).First(Function(i) i.Text = p)
        Next
        item.PerformClick()
        menu.Close()
        Application.DoEvents()
    End Sub

    ''' <summary>Answers the next Open/Save file dialog with path.</summary>
    Private Shared Sub AnswerFileDialog(path As String)
        ' The harness hands the next modal form that is not a message box to OnDialog. The combo
        ' is matched by exact type and DropDown style, so derived combo boxes are passed over.
        ' OnDialog stays set until replaced or until the next StartClient, so it also answers any
        ' later dialog.
        OnDialog = Sub(f)
                       FindControls(Of ComboBox)(f, Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).First.Text = path
                       FindControls(Of Button)(f, Function(b) b.Text = "Open" OrElse b.Text = "Save").First.PerformClick()
                   End Sub
    End Sub

    Private Shared Function Tab(client As Form1) As TabPage
        ' A project opened by OpenClassic ends up as the selected tab, so this returns that
        ' project's page.
        Return client.Tabs_Container.SelectedTab
    End Function

    Private Shared Function Section(client As Form1, title As String) As ListView
        ' Section lists are named after their section title; Single throws if the tab holds no
        ' list of that name, or more than one.
        Return FindControls(Of ListView)(Tab(client), Function(l) l.Name = title).Single
    End Function

    Private Shared Function Names(lv As ListView) As String()
        Return lv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    Private Shared Function Status(client As Form1) As String
        ' Joins every status item's text with "|", so a single Contains can find a message in any
        ' panel.
        Return String.Join("|", client.Status_Main.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
    End Function

    ''' <summary>
    ''' Tab 0 is the job list. Waits for a label with the project's name, double-clicks the first
    ''' one, then waits until the selected tab's trimmed text equals the name.
    ''' </summary>
    Private Shared Function OpenClassic(client As Form1, projectName As String) As TabPage
        Dim jobs = client.Tabs_Container.TabPages(0)
        Pump(Function() FindControls(Of Label)(jobs, Function(l) l.Text = projectName).Any)
        Raise(FindControls(Of Label)(jobs, Function(l) l.Text = projectName).First, "OnDoubleClick", EventArgs.Empty)
        Pump(Function() Tab(client).Text.Trim = projectName)
        Return Tab(client)
    End Function

    ''' <summary>
    ''' Goes around the client. It sends the client's saved token as a Bearer header to SiteURL
    ''' &amp; ApiPath &amp; path, so the test reads and writes the same server state the client
    ''' sees. It blocks on Result, and the body is parsed whatever the status code, so a reply that
    ''' is not JSON makes JToken.Parse throw.
    ''' </summary>
    Private Shared Function ServerJson(client As Form1, path As String, Optional method As String = "GET", Optional body As JToken = Nothing) As JToken
        Using http As New HttpClient()
            http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", client.SavedToken)
            Dim req As New HttpRequestMessage(New HttpMethod(method), client.SiteURL & client.ApiPath & path)
            If body IsNot Nothing Then req.Content = New StringContent(body.ToString(), System.Text.Encoding.UTF8, "application/json")
            Dim text = http.SendAsync(req).Result.Content.ReadAsStringAsync().Result
            Return JToken.Parse(text)
        End Using
    End Function

    Private Shared Function Metadata(client As Form1, projectId As Integer) As JObject
        ' The project's metadata field holds JSON text inside the JSON reply, so it is read as a
        ' string and parsed a second time.
        Return JObject.Parse(CStr(ServerJson(client, $"/projects/{projectId}")("metadata")))
    End Function

    <Fact>
    Public Sub ProjectTabsOpenFromBothViewsWithTheirLayoutsAndRefresh()
        ' The built-in layout's section headers, in the order FindControls meets the HeaderPanels,
        ' depth first.
        Dim sections = {"Hearing Info", "Participants", "Information", "Audio", "Documents", "Documentation", "Files", "Spellings", "Glossary"}
        Using client = SignIn("admin", "Admin#2026")
            ' A project without a named layout gets the built-in one, every section kind (the job list's Refresh menu brings it in).
            OwnProject(client, New JObject)
            Assert.Equal(sections, FindControls(Of HeaderPanel)(Tab(client)).Select(Function(h) h.HeaderText).ToArray())

            Dim okafor = OpenClassic(client, "Okafor v. Halifax Port Authority")
            Assert.Equal({"hearing-day1.wav"}, Names(Section(client, "Audio")))
            Assert.Contains("draft-transcript.txt", Names(Section(client, "Transcripts")))
            Assert.Contains("exhibit-list.txt", Names(Section(client, "Exhibits")))
            Assert.Contains("Okafor", Names(Section(client, "Spellings")))
            Assert.Contains("Halifax Port Authority", Names(Section(client, "Glossary")))
            Assert.Contains(FindControls(Of Label)(okafor), Function(l) l.Text = "File Number: MRB-2026-0142")
            Assert.Contains(FindControls(Of Label)(okafor), Function(l) l.Text.StartsWith("Luc Tremblay"))
            ' Three tabs: the job list, the project OwnProject opened and this one.
            Assert.Equal(3, client.Tabs_Container.TabPages.Count)
            ' The timer leaves a tab alone for a minute after it opens (the start interval).
            Assert.True(CType(okafor.Tag, Form1.TagData).NextRefresh > Now.AddSeconds(50))

            ' Refresh from the tab's right-click menu and from the timer both re-read the files.
            Dim audio = Section(client, "Audio")
            audio.Items.Clear()
            Dim strip = client.Tabs_Container
            ' Right-clicks inside the selected tab's header, 5 pixels in from the top-left of its
            ' rectangle.
            Raise(strip, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, strip.GetTabRect(strip.SelectedIndex).X + 5, strip.GetTabRect(strip.SelectedIndex).Y + 5, 0))
            Choose(ShownMenu(), "Refresh")
            Pump(Function() audio.Items.Count = 1)
            Assert.Equal(1, audio.Items.Count)
            audio.Items.Clear()
            ' The tag is replaced with NextRefresh one second in the past, so the next timer tick
            ' finds the tab due. Pump then allows up to 12 seconds for that tick.
            okafor.Tag = client.EditTagData(okafor.Tag, "NextRefresh", Now.AddSeconds(-1))
            Pump(Function() audio.Items.Count = 1, 12)
            Assert.Equal(1, audio.Items.Count)
        End Using

        Using client = SignIn("user", "User#2026", True)
            ' The compact job list is made of grids. A left-button cell mouse-up on row 0, with a
            ' visible current cell, opens that row's project.
            Dim grid = FindControls(Of DataGridView)(client.Tabs_Container.TabPages(0), Function(g) g.Rows.Count > 0).First
            grid.CurrentCell = grid.Rows(0).Cells.Cast(Of DataGridViewCell).First(Function(c) c.Visible)
            Raise(grid, "OnCellMouseUp", New DataGridViewCellMouseEventArgs(0, 0, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)))
            ' Waits for a second tab and for one of its lists to fill, since the page can appear
            ' before its files arrive.
            Pump(Function() client.Tabs_Container.TabPages.Count > 1 AndAlso FindControls(Of ListView)(Tab(client)).Any(Function(l) l.Items.Count > 0))
            Dim audio = Section(client, "Audio")
            Assert.Equal({"hearing-day1.wav"}, Names(audio))
            ' Without the Assigned To column, a click sorts by the clicked column's own position.
            Raise(audio, "OnColumnClick", New ColumnClickEventArgs(1))
            ' The assertion confirms the sorter's primary column is 1, the column that was
            ' clicked.
            Assert.Equal(1, DirectCast(audio.ListViewItemSorter, ListViewItemComparer).PrimaryColumn)
            ' A User sees an AudioVideo file only when assigned to it; other sections show every file.
            Dim other = JToken.Parse("{""fileId"":""x"",""physical_file_name"":""other.wav"",""metadata"":""{\""SectionName\"":\""Audio\"",\""assignedTo\"":[2]}""}").ToObject(Of NFile)
            ' Make_LVI returns Nothing for a file the list must not show.
            Assert.Null(client.Make_LVI(other, audio, New List(Of User)))
            Dim mine = JToken.Parse("{""fileId"":""y"",""physical_file_name"":""mine.wav"",""metadata"":""{\""SectionName\"":\""Audio\"",\""assignedTo\"":[3]}""}").ToObject(Of NFile)
            Assert.NotNull(client.Make_LVI(mine, audio, New List(Of User)))
            ' The same file is accepted into Transcripts, where assignment does not filter.
            Assert.NotNull(client.Make_LVI(other, Section(client, "Transcripts"), New List(Of User)))
        End Using
    End Sub

    <Fact>
    Public Sub FilesUploadByHeaderButtonMenuAndDropWithinTheRules()
        ' A fresh temp folder per run keeps files from earlier runs out of the way.
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "projecttab-" & Guid.NewGuid.ToString("N"))).FullName
        Dim files = {"up-button.txt", "up-menu.txt", "up-drop.txt"}.Select(Function(n) Path.Combine(dir, n)).ToArray()
        For Each f In files
            File.WriteAllText(f, "uploaded " & f)
        Next
        Dim big = Path.Combine(dir, "too-big.bin")
        Using fs = File.Create(big)
            ' 500 × 1024 × 1024 + 1 = 524,288,001 bytes, one byte over the 500MB limit the status
            ' message names. SetLength sizes the file without writing content.
            fs.SetLength(500L * 1024 * 1024 + 1)
        End Using
        Using client = SignIn("admin", "Admin#2026")
            OpenClassic(client, "Okafor v. Halifax Port Authority")
            Dim lv = Section(client, "Transcripts")
            AnswerFileDialog(files(0))
            ' The last button in the Transcripts header panel is the one pressed for upload; the
            ' queued file dialog answers it.
            FindControls(Of Button)(FindControls(Of HeaderPanel)(Tab(client), Function(h) h.HeaderText = "Transcripts").Single).Last.PerformClick()
            Pump(Function() Names(lv).Contains("up-button.txt"))
            Assert.Contains("up-button.txt", Names(lv))
            ' The upload progress bar reads 100 once the upload finishes.
            Assert.Equal(100, CType(client.Status_Main.Items("tspb_Upload"), TextOverlayToolStripProgressBar).Value)

            RightClick(lv)
            AnswerFileDialog(files(1))
            ' The dialog answer is set before Choose because the file dialog opens only when
            ' Upload is clicked.
            Choose(ShownMenu(), "Upload")
            Pump(Function() Names(lv).Contains("up-menu.txt"))
            Assert.Contains("up-menu.txt", Names(lv))

            ' One drop carries a valid file and the oversize one. The valid file is uploaded, and
            ' the oversize file is refused with a status message.
            Raise(lv, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {files(2), big}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Pump(Function() Names(lv).Contains("up-drop.txt"))
            Assert.Contains("up-drop.txt", Names(lv))
            Assert.DoesNotContain("too-big.bin", Names(lv))
            Assert.Contains("File too-big.bin exceeds the maximum allowed size of 500MB.", Status(client))
            ' A dropped folder is passed over.
            Raise(lv, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {dir}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Assert.DoesNotContain(Path.GetFileName(dir), Names(lv))
        End Using
        ' The 500MB file is removed as soon as it is no longer needed; the small files and the
        ' folder stay.
        File.Delete(big)
        Using client = SignIn("user", "User#2026")
            OpenClassic(client, "Okafor v. Halifax Port Authority")
            ' For a User, each section pairs with the drag effect expected from OnDragEnter. Only
            ' Transcripts takes files, and its menu should offer Upload exactly when the drop is
            ' allowed.
            For Each kv In {("Audio", DragDropEffects.None), ("Exhibits", DragDropEffects.None), ("Transcripts", DragDropEffects.Copy)}
                ' Copy is offered as the allowed effect and the effect starts at None, so any
                ' change comes from the handler.
                Dim drag As New DragEventArgs(New DataObject(DataFormats.FileDrop, {files(0)}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.None)
                Raise(Section(client, kv.Item1), "OnDragEnter", drag)
                Assert.Equal(kv.Item2, drag.Effect)
                RightClick(Section(client, kv.Item1))
                Assert.Equal(kv.Item2 = DragDropEffects.Copy, Items(ShownMenu()).Contains("Upload"))
                ' The menu is closed so the next round's ShownMenu finds the new one.
                ShownMenu().Close()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes a file of that name to the temp folder, drops it on the section and waits for its
    ''' row. Single throws if two rows share the name, so callers pass names carrying the run's tag.
    ''' </summary>
    Private Shared Function Drop(client As Form1, title As String, name As String) As ListViewItem
        Dim lv = Section(client, title)
        Dim file = Path.Combine(Path.GetTempPath(), name)
        IO.File.WriteAllText(file, "content of " & name)
        Raise(lv, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Pump(Function() Names(lv).Contains(name))
        Return lv.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = name)
    End Function

    ''' <summary>
    ''' Only this item stays selected, so the right-click menu and OnItemActivate act on it alone.
    ''' </summary>
    Private Shared Function Pick(item As ListViewItem) As ContextMenuStrip
        item.ListView.SelectedItems.Clear()
        item.Selected = True
        RightClick(item.ListView)
        Return ShownMenu()
    End Function

    ''' <summary>
    ''' Columns(column) looks the header up by its key, and the subitem at that header's index is
    ''' returned.
    ''' </summary>
    Private Shared Function Cell(lv As ListView, name As String, column As String) As String
        Dim item = lv.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = name)
        Return item.SubItems(lv.Columns(column).Index).Text
    End Function

    <Fact>
    Public Sub FilesSaveOpenEditSortCopyNotesAndDelete()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "projecttab-" & Guid.NewGuid.ToString("N"))).FullName
        ' A six-character random tag makes this run's file names and property texts
        ' distinguishable from any others in the lists.
        Dim tag = Guid.NewGuid.ToString("N").Substring(0, 6)
        Using client = SignIn("admin", "Admin#2026")
            client.DefaultSaveLocation = dir
            client.UseProjectSubfolders = True
            ' The project subfolder DefaultSaveLocation should receive when UseProjectSubfolders
            ' is on.
            Dim folder = Path.Combine(dir, "(Maritime Review Board) Okafor v. Halifax Port Authority (ID 1)")
            OpenClassic(client, "Okafor v. Halifax Port Authority")
            Dim transcripts = Section(client, "Transcripts")
            Dim draft = transcripts.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "draft-transcript.txt")
            ' Double-click/Enter by DoubleClickAction.
            client.DoubleClickAction = "Save"
            Dim menu = Pick(draft)
            ' Pick leaves exactly one menu open. It is closed before activation, while the draft
            ' stays selected.
            Assert.Equal({menu}, ShownMenus())
            menu.Close()
            ' Activation acts on the selected item through DoubleClickAction; "Save" writes to the
            ' project subfolder without a dialog.
            Raise(transcripts, "OnItemActivate", EventArgs.Empty)
            Pump(Function() File.Exists(Path.Combine(folder, "draft-transcript.txt")))
            Assert.StartsWith("THE CHAIR: Good morning.", File.ReadAllText(Path.Combine(folder, "draft-transcript.txt")))
            client.DoubleClickAction = "SaveAs"
            ' With "SaveAs", activation opens a file dialog, answered here with a path in the temp
            ' folder.
            AnswerFileDialog(Path.Combine(dir, "activated.txt"))
            Raise(transcripts, "OnItemActivate", EventArgs.Empty)
            Pump(Function() File.Exists(Path.Combine(dir, "activated.txt")))
            Assert.True(File.Exists(Path.Combine(dir, "activated.txt")))
            ' Right-click Save and Save As...
            Dim exhibits = Section(client, "Exhibits")
            Choose(Pick(exhibits.Items(0)), "Save")
            Pump(Function() File.Exists(Path.Combine(folder, "exhibit-list.txt")))
            Assert.StartsWith("Exhibit 1:", File.ReadAllText(Path.Combine(folder, "exhibit-list.txt")))
            AnswerFileDialog(Path.Combine(dir, "menu-save-as.txt"))
            Choose(Pick(exhibits.Items(0)), "Save As...")
            Pump(Function() File.Exists(Path.Combine(dir, "menu-save-as.txt")))
            Assert.True(File.Exists(Path.Combine(dir, "menu-save-as.txt")))

            ' Properties of each section kind, saved and shown again.
            Dim audio = Section(client, "Audio")
            ' Audio files open AV_FileProperties, and saving it should update the row's
            ' Classification column.
            OnDialog = Sub(f)
                           Dim av = DirectCast(f, AV_FileProperties)
                           av.txt_Classification.Text = "Class " & tag
                           av.btn_Save.PerformClick()
                       End Sub
            ' Drops a fresh file and opens its Properties in one step.
            Choose(Pick(Drop(client, "Audio", $"notes-{tag}.wav")), "Properties")
            Pump(Function() Cell(audio, $"notes-{tag}.wav", "Classification") = "Class " & tag)
            Assert.Equal("Class " & tag, Cell(audio, $"notes-{tag}.wav", "Classification"))
            OnDialog = Sub(f)
                           DirectCast(f, Document_FileProperties).rtb_notes.Text = "Comment " & tag
                           DirectCast(f, Document_FileProperties).btn_Save.PerformClick()
                       End Sub
            Choose(Pick(Drop(client, "Transcripts", $"doc-{tag}.txt")), "Properties")
            Pump(Function() Cell(transcripts, $"doc-{tag}.txt", "Comments").StartsWith("Comment " & tag))
            Assert.StartsWith("Comment " & tag, Cell(transcripts, $"doc-{tag}.txt", "Comments"))
            OnDialog = Sub(f)
                           DirectCast(f, Documentation_FileProperties).rtb_Desc.Text = "Described " & tag
                           DirectCast(f, Documentation_FileProperties).btn_Save.PerformClick()
                       End Sub
            Choose(Pick(exhibits.Items(0)), "Properties")
            Pump(Function() Cell(exhibits, "exhibit-list.txt", "Description").StartsWith("Described " & tag))
            Assert.StartsWith("Described " & tag, Cell(exhibits, "exhibit-list.txt", "Description"))

            ' Column sorting: a click on the sorted column reverses it, a click on another sorts by it.
            Raise(transcripts, "OnColumnClick", New ColumnClickEventArgs(0))
            Assert.Equal(Names(transcripts).OrderByDescending(Function(n) n, StringComparer.CurrentCultureIgnoreCase), Names(transcripts))
            Raise(transcripts, "OnColumnClick", New ColumnClickEventArgs(0))
            Assert.Equal(Names(transcripts).OrderBy(Function(n) n, StringComparer.CurrentCultureIgnoreCase), Names(transcripts))
            Raise(transcripts, "OnColumnClick", New ColumnClickEventArgs(1))
            Assert.Equal({$"doc-{tag}.txt", "draft-transcript.txt"}, Names(transcripts).Where(Function(n) n.StartsWith("d")))

            ' Notes copied as RTF, with and without time codes.
            Dim wav = DirectCast(audio.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = $"notes-{tag}.wav").Tag, Form1.TagData).file
            ' Notes are a JSON document stored as a string inside the file's metadata.
            Dim notes = "{""SpeakerBolding"":true,""Logs"":[{""TimeInText"":""10:00:01"",""SpeakerIdText"":""THE CHAIR"",""LogText"":""Good morning""}]}"
            ' Writes the notes straight to the server, so the list learns of them only through
            ' RefreshControl.
            ServerJson(client, $"/projects/1/files/{wav.fileId}/update", "PUT", New JObject From {{"metadata", New JObject From {{"SectionName", "Audio"}, {"Notes", notes}}}})
            client.RefreshControl(audio)
            Pump(Function() Cell(audio, $"notes-{tag}.wav", "Notes").Contains("Good morning"))
            Choose(Pick(audio.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = $"notes-{tag}.wav")), "Copy Notes to Clipboard")
            Dim rtf = CStr(Clipboard.GetData(DataFormats.Rtf))
            ' The first space after \b0 ends the control word and the second is literal text.
            ' Without time codes a line starts at \tab.
            Assert.Contains("\tab \b THE CHAIR\b0  Good morning\par", rtf)
            Assert.DoesNotContain("10:00:01", rtf)
            Choose(Pick(audio.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = $"notes-{tag}.wav")), "Copy Notes w/Timecodes")
            ' With time codes, the time stands before the \tab on the same line.
            Assert.Contains("10:00:01\tab \b THE CHAIR\b0  Good morning\par", CStr(Clipboard.GetData(DataFormats.Rtf)))

            ' Delete: the file leaves the list and goes to the recycle bin.
            Answers.Enqueue(DialogResult.Yes)
            Choose(Pick(audio.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = $"notes-{tag}.wav")), "Delete")
            Pump(Function() Not Names(audio).Contains($"notes-{tag}.wav"))
            Assert.DoesNotContain($"notes-{tag}.wav", Names(audio))
            ' After the delete, the server's recycle bin lists the file by its fileId.
            Assert.Contains(ServerJson(client, "/recycleBinContents"), Function(r) CStr(r("fileId")) = wav.fileId)

            ' A second project whose Files section opens Generic_FileProperties.
            OpenClassic(client, "Lindqvist Estate Review")
            Dim files = Section(client, "Files")
            OnDialog = Sub(f)
                           DirectCast(f, Generic_FileProperties).rtb_notes.Text = "Generic " & tag
                           DirectCast(f, Generic_FileProperties).btn_Save.PerformClick()
                       End Sub
            Choose(Pick(Drop(client, "Files", $"generic-{tag}.txt")), "Properties")
            Pump(Function() Cell(files, $"generic-{tag}.txt", "Description").StartsWith("Generic " & tag))
            Assert.StartsWith("Generic " & tag, Cell(files, $"generic-{tag}.txt", "Description"))
        End Using
    End Sub

    ''' <summary>Creates a project on the server (its layout unnamed, so the built-in one applies), reloads the job list and opens it.</summary>
    Private Shared Function OwnProject(client As Form1, metadata As JObject) As Integer
        ' A random suffix keeps each OwnProject name unique, which Project and OpenClassic need to
        ' find it.
        Dim name = "ProjectTab " & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' An empty Layout object has no name, so the client falls back to its built-in layout. The
        ' POST reply carries the new projectId.
        Dim id = CInt(ServerJson(client, "/projects", "POST", New JObject From {{"projectName", name}, {"Client", "ProjectTab"}, {"DueDate", "2027-03-01T00:00:00"},
                                {"Users", New JArray(New JObject From {{"UserId", 1}})}, {"Layout", New JObject}, {"metadata", metadata}})("projectId"))
        ' The first job row with its own menu is used; its Refresh brings the new project into the
        ' job list before it is opened.
        Choose(RowMenu(FindControls(Of Panel)(client.Tabs_Container.TabPages(0), Function(p) p.ContextMenuStrip IsNot Nothing).First), "Refresh")
        OpenClassic(client, name)
        Return id
    End Function

    Private Shared Function Spellings(client As Form1, id As Integer) As List(Of String)
        ' Each entry becomes "Spelling=Confirmed", for example "Okafor=True".
        Return Metadata(client, id)("SpellingList").Select(Function(x) $"{x("Spelling")}={x("Confirmed")}").ToList()
    End Function

    <Fact>
    Public Sub SpellingListMenusSaveThroughTheProject()
        Using client = SignIn("admin", "Admin#2026")
            client.tmr_refresh.Stop() ' only the menus' own saves redraw the list
            Dim id = OwnProject(client, JObject.Parse("{""SpellingList"":[{""Spelling"":""Okafor"",""Confirmed"":true,""SubmittedBy"":2,""SubmittedAt"":""2026-11-30T14:00:00Z""}]}"))
            Dim lv = Section(client, "Spellings")
            ' Fills the SpellingBox with text and the confirmed flag and presses OK, or presses
            ' Cancel when text is Nothing.
            Dim answer = Sub(text As String, confirmed As Boolean)
                             OnDialog = Sub(f)
                                            Dim box = DirectCast(f, SpellingBox)
                                            box.txt_Spelling.Text = text
                                            box.chk_Confirmed.Checked = confirmed
                                            If text Is Nothing Then box.btn_Cancel.PerformClick() Else box.btn_OK.PerformClick()
                                        End Sub
                         End Sub
            Dim spelling = Function(text As String) lv.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = text)
            answer("Tremblay", False)
            RightClick(lv)
            Choose(ShownMenu(), "Add Spelling")
            answer("Lindqvist", False)
            RightClick(lv)
            Choose(ShownMenu(), "Add Spelling Request")
            answer(Nothing, False)
            RightClick(lv)
            Choose(ShownMenu(), "Add Spelling")
            Pump(Function() lv.Items.Count = 3)
            ' Add Spelling stores Tremblay as confirmed though the box was left unchecked, the
            ' request stays unconfirmed, and the cancelled add saves nothing.
            Assert.Equal({"Okafor=True", "Tremblay=True", "Lindqvist=False"}, Spellings(client, id))

            answer("Lindqvist-Berg", False)
            Choose(Pick(spelling("Lindqvist")), "Edit Spelling")
            Pump(Function() Names(lv).Contains("Lindqvist-Berg"))
            ' The edit keeps the spelling at index 2 and its confirmed flag.
            Assert.Equal("Lindqvist-Berg=False", Spellings(client, id)(2))
            Choose(Pick(spelling("Lindqvist-Berg")), "Confirm Spelling")
            ' Image 1 marks a confirmed spelling and image 0 an unconfirmed one.
            Pump(Function() spelling("Lindqvist-Berg").ImageIndex = 1)
            Assert.Equal("Lindqvist-Berg=True", Spellings(client, id)(2))
            Choose(Pick(spelling("Okafor")), "Unconfirm Spelling")
            Pump(Function() spelling("Okafor").ImageIndex = 0)
            Assert.Equal("Okafor=False", Spellings(client, id)(0))
            Choose(Pick(spelling("Tremblay")), "Delete Spelling")
            Pump(Function() lv.Items.Count = 2)
            ' Deleting Tremblay leaves the other two in their order.
            Assert.Equal({"Okafor=False", "Lindqvist-Berg=True"}, Spellings(client, id))
        End Using
    End Sub

    <Fact>
    Public Sub InformationPanelsEditCopyAndManage()
        Using client = SignIn("admin", "Admin#2026")
            client.tmr_refresh.Stop()
            ' VB strings do not escape backslashes, so the JSON holds "\\rtf1" and GenericInfo
            ' decodes to {\rtf1 Plain notes\par}. ParticipantLayout lists the Panel category that
            ' the participant added later belongs to.
            Dim id = OwnProject(client, JObject.Parse("{""HearingInfo"":{""FileNo"":""F-1"",""Description"":""First"",""Panel"":[{""Name"":""Luc Tremblay"",""Title"":""Chair""}]},""GenericInfo"":""{\\rtf1 Plain notes\\par}"",""Participants"":[],""ParticipantLayout"":{""CategoryOrder"":[""Panel""]},""Glossary"":[]}"))
            Dim page = Tab(client)
            ' Matches exact Panel controls only, not derived ones, whose TagData names the section
            ' sub-class; Single throws on none or several.
            Dim panel = Function(kind As String) FindControls(Of Panel)(page, Function(p) p.GetType() Is GetType(Panel) AndAlso TypeOf p.Tag Is Form1.TagData AndAlso DirectCast(p.Tag, Form1.TagData).SectionSubClass = kind).Single
            ' Hearing info: expand, collapse, copy, edit.
            Dim tree = FindControls(Of TreeView)(panel("HearingInfo")).Single
            RightClick(panel("HearingInfo"), "OnMouseClick")
            Choose(ShownMenu(), "Expand All")
            Assert.True(tree.Nodes(0).IsExpanded)
            RightClick(tree, "OnMouseClick")
            Choose(ShownMenu(), "Collapse All")
            Assert.False(tree.Nodes(0).IsExpanded)
            RightClick(tree, "OnMouseClick")
            Choose(ShownMenu(), "Copy to Clipboard")
            ' Panel members are copied as "Name, Title".
            Assert.Contains("Luc Tremblay, Chair", Clipboard.GetText())
            OnDialog = Sub(f)
                           DirectCast(f, HearingInfoBox).txt_FileNo.Text = "F-2"
                           DirectCast(f, HearingInfoBox).btn_OK.PerformClick()
                       End Sub
            RightClick(tree, "OnMouseClick")
            Choose(ShownMenu(), "Edit Hearing Info")
            Pump(Function() FindControls(Of Label)(panel("HearingInfo")).Any(Function(l) l.Text = "File Number: F-2"))
            Assert.Equal("F-2", CStr(Metadata(client, id)("HearingInfo")("FileNo")))
            Assert.Contains(FindControls(Of Label)(panel("HearingInfo")), Function(l) l.Text = "File Number: F-2")

            ' Generic information: copy, then edit.
            Dim info = FindControls(Of RichTextBox)(panel("GenericInfo")).Single
            RightClick(info)
            Choose(ShownMenu(), "Copy To Clipboard")
            Assert.Contains("Plain notes", CStr(Clipboard.GetData(DataFormats.Rtf)))
            ' Each Undo takes back the one edit before it, also after an earlier Undo.
            Dim undone As String = ""
            OnDialog = Sub(f)
                           Dim box = DirectCast(f, GenericHearingInfoBox)
                           For Each attempt In {1, 2}
                               box.rtb_Info.Text = "Edited notes"
                               box.ToolStrip_Format.Items.OfType(Of ToolStripMenuItem).Single(Function(i) i.Text.StartsWith("Undo")).PerformClick()
                               undone &= box.rtb_Info.Text
                           Next
                           box.rtb_Info.Text = "Edited notes"
                           box.btn_OK.PerformClick()
                       End Sub
            RightClick(info)
            Choose(ShownMenu(), "Edit Information")
            Pump(Function() FindControls(Of RichTextBox)(panel("GenericInfo")).Any(Function(r) r.Text.Contains("Edited notes")))
            Assert.Contains("Plain notes", undone)
            Assert.DoesNotContain("Edited", undone)
            Assert.Contains("Edited notes", CStr(Metadata(client, id)("GenericInfo")))

            ' Participants and glossary editors, saved through the project and redrawn.
            OnDialog = Sub(f)
                           ' The editor's private working list is typed Object here, so Add is a
                           ' late-bound call; items added to it are saved by the Save button.
                           Dim working = f.GetType().GetField("_working", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                           If TypeOf f Is ParticipantEditor Then
                               working.Add(New Participant With {.Name = "Erik Lindqvist", .Category = "Panel"})
                           Else
                               working.Add(New GlossaryEntry With {.Canonical = "Harbour master", .Active = True})
                           End If
                           FindControls(Of Button)(f, Function(b) b.Text = "Save").Single.PerformClick()
                       End Sub
            RightClick(panel("Participants"), "OnMouseClick")
            ' The menu text ends in the single ellipsis character, not three dots, and Choose
            ' matches it exactly.
            Choose(ShownMenu(), "Manage participants…")
            Pump(Function() FindControls(Of Label)(panel("Participants")).Any(Function(l) l.Text.StartsWith("Erik Lindqvist")))
            Assert.Equal("Erik Lindqvist", CStr(Metadata(client, id)("Participants")(0)("Name")))
            RightClick(Section(client, "Glossary"))
            Choose(ShownMenu(), "Manage glossary…")
            Pump(Function() Names(Section(client, "Glossary")).Contains("Harbour master"))
            Assert.Equal("Harbour master", CStr(Metadata(client, id)("Glossary")(0)("Canonical")))
            Assert.Contains("Harbour master", Names(Section(client, "Glossary")))
        End Using
    End Sub

    Private Shared Function Project(client As Form1, name As String) As JToken
        ' Single throws unless exactly one project has the name, hence the random suffixes.
        Return ServerJson(client, "/projects").Single(Function(p) CStr(p("projectName")) = name)
    End Function

    <Fact>
    Public Sub NewProjectAndProjectMenusInBothViews()
        Dim name = "ProjectTab new " & Guid.NewGuid.ToString("N").Substring(0, 6)
        Using client = SignIn("admin", "Admin#2026")
            OnDialog = Sub(f)
                           Dim box = DirectCast(f, HearingPropertiesBox)
                           box.txt_ProjectName.Text = name
                           box.cmb_Client.Text = "ProjectTab Client"
                           box.cmb_Language.Text = "English"
                           box.cmb_Status.Text = "Not started"
                           box.btn_OK.PerformClick()
                       End Sub
            ' The queued Yes answers the message box that follows New Project.
            Answers.Enqueue(DialogResult.Yes)
            Raise(client.pb_MainMenu, "OnClick", EventArgs.Empty)
            Choose(ShownMenu(), "New Project")
            Dim jobs = client.Tabs_Container.TabPages(0)
            Pump(Function() FindControls(Of Label)(jobs, Function(l) l.Text = name).Any)
            ' The Layout comes back as a JSON string; a new project is given the layout named
            ' "Standard Hearing".
            Assert.Equal("Standard Hearing", CStr(JObject.Parse(CStr(Project(client, name)("Layout")))("Name")))

            ' Classic: the row's own menu.
            Dim row = Function() FindControls(Of Panel)(client.Tabs_Container.TabPages(0), Function(p) p.ContextMenuStrip IsNot Nothing AndAlso FindControls(Of Label)(p).Any(Function(l) l.Text = name)).Single
            ' The row menu's last item is the Status submenu with these four states.
            Assert.Equal({"Active", "Restricted", "Archived", "Hidden"}, RowMenu(row()).Items.OfType(Of ToolStripMenuItem).Last.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            Choose(RowMenu(row()), "Status", "Restricted")
            Pump(Function() CStr(Project(client, name)("visibility")) = "Restricted")
            Assert.Equal("Restricted", CStr(Project(client, name)("visibility")))
            OnDialog = Sub(f)
                           DirectCast(f, HearingPropertiesBox).txt_Description.Text = "Classic edit"
                           DirectCast(f, HearingPropertiesBox).btn_OK.PerformClick()
                       End Sub
            Choose(RowMenu(row()), "Properties")
            Pump(Function() CStr(Project(client, name)("Description")) = "Classic edit")
            Assert.Equal("Classic edit", CStr(Project(client, name)("Description")))
            Assert.Equal("Standard Hearing", CStr(JObject.Parse(CStr(Project(client, name)("Layout")))("Name")))
        End Using

        Using client = SignIn("admin", "Admin#2026", True)
            Dim id = CInt(Project(client, name)("projectId"))
            ' Each client's group sits below the one before, none hidden under another.
            Dim groups = FindControls(Of GroupContainerControl)(client.Tabs_Container.TabPages(0))
            ' Distinct Top values equal in number to the groups means no two groups share a
            ' position.
            Assert.Equal(groups.Count, groups.Select(Function(g) g.Top).Distinct().Count())
            Dim openMenu = Function() As ContextMenuStrip
                               ' Finds the grid row whose ProjectId matches, then fires a
                               ' right-button cell mouse-up on it to open that project's menu.
                               Dim grid = FindControls(Of DataGridView)(client.Tabs_Container.TabPages(0), Function(g) g.Columns.Contains("ProjectId") AndAlso g.Rows.Cast(Of DataGridViewRow).Any(Function(r) CInt(r.Cells("ProjectId").Value) = id)).First
                               Dim index = grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CInt(r.Cells("ProjectId").Value) = id).Index
                               Raise(grid, "OnCellMouseUp", New DataGridViewCellMouseEventArgs(0, index, 1, 1, New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0)))
                               Return ShownMenu()
                           End Function
            Dim visibility = Function() CStr(Project(client, name)("visibility"))
            Choose(openMenu(), "Status", "Active")
            Pump(Function() visibility() = "Active")
            Assert.Equal("Active", visibility())
            OnDialog = Sub(f)
                           DirectCast(f, HearingPropertiesBox).txt_Description.Text = "Compact edit"
                           DirectCast(f, HearingPropertiesBox).btn_OK.PerformClick()
                       End Sub
            Choose(openMenu(), "Properties")
            Pump(Function() CStr(Project(client, name)("Description")) = "Compact edit")
            Assert.Equal("Compact edit", CStr(Project(client, name)("Description")))
            Choose(openMenu(), "Refresh")
            ' The queued Yes answers any confirmation box the Archived change shows, instead of
            ' the default OK.
            Answers.Enqueue(DialogResult.Yes)
            Choose(openMenu(), "Status", "Archived")
            Pump(Function() visibility() = "Archived")
            Assert.Equal("Archived", visibility())
            Answers.Enqueue(DialogResult.Yes)
            Choose(openMenu(), "Status", "Hidden")
            Pump(Function() visibility() = "Hidden")
            Assert.Equal("Hidden", visibility())
        End Using
    End Sub

    <Fact>
    Public Sub DownloadPathsStayInTheirFolderAndNamesLoseForbiddenCharacters()
        ' Calls the private shared ResolveDownloadPath, which returns the joined full path, or
        ' Nothing when the name would land outside the folder.
        Dim resolve = Function(folder As String, name As String) CStr(GetType(Form1).GetMethod("ResolveDownloadPath", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {folder, name}))
        Dim base = Path.Combine(Path.GetTempPath(), "projecttab-base")
        Assert.Equal(Path.Combine(base, "a.txt"), resolve(base, "a.txt"))
        ' A trailing separator on the folder gives the same path.
        Assert.Equal(Path.Combine(base, "a.txt"), resolve(base & Path.DirectorySeparatorChar, "a.txt"))
        Assert.Null(resolve(base, Path.Combine("..", "a.txt")))
        ' A sibling folder whose name starts with the base folder's name is still refused, so a
        ' plain text-prefix match would not pass this case.
        Assert.Null(resolve(base, Path.Combine("..", "projecttab-base2", "a.txt")))
        Assert.Null(resolve(base, Path.GetFullPath(Path.Combine(base, "..", "a.txt"))))
        Using client As New Form1
            ' Each forbidden character becomes its full-width form, for example / to ／, : to ： and
            ' " to U+FF02, and & is mapped as well. Parentheses, letters and spaces stay as they
            ' are.
            Assert.Equal("(A／B) x：y？ ＜1＞ " & ChrW(&HFF02) & "q" & ChrW(&HFF02) & " ＊ ｜ ＼ ＆ ok", client.SanitizeForFileName("(A/B) x:y? <1> ""q"" * | \ & ok"))
        End Using
    End Sub
End Class
