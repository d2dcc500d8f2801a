' Opens a project in its own closable tab when the user double-clicks it, or switches to that
' project's tab if one is already open. The handler fetches the project details. When the new
' engine is on, it also fetches the user list, a layout and the file list. CreateLayout builds the
' panel tree and fills Lv_List with one ListView per named section, and each file is placed into a
' section by its SectionName metadata. A second pass walks the built controls and, guided by each
' control's TagData section class and subclass, sets list sorting or fills spelling, glossary,
' hearing, participant and generic information views from the project metadata. The tab's TagData
' gathers the project, the layout panel and the next refresh time, while OpeningTabs holds the id
' only while this call runs.
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Newtonsoft.Json


Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Async Sub, so callers cannot await it; after each Await the code resumes on the form's UI
    ''' synchronization context, which is what lets it create and add controls directly. A failure
    ''' at any step before the tab is added to Tabs_Container near the end leaves no new tab behind.
    ''' </summary>
    Private Async Sub Project_DoubleClick(pid As Integer)
        Try
            ' The id is marked as opening before the first Await; the Finally removes it on every
            ' exit path, including the early Exit Sub for a tab that is already open.
            OpeningTabs.Add(pid)

            ' When the fetch returns Nothing the whole body is skipped, so no tab appears and no
            ' message is shown.
            Dim cle As Project = Await FetchProjectDetails(pid)

            If cle Is Nothing = False Then
                ' The check for an existing tab runs only after the details fetch returns, so even
                ' reselecting an open tab costs one fetch. The loop variable is typed
                ' ClosableTabPage, so every page in Tabs_Container is expected to be of that type.
                For Each exTp As ClosableTabPage In Tabs_Container.TabPages
                    If exTp.Tag Is Nothing = False Then
                        Dim ctd As TagData = exTp.Tag
                        ' Tabs are matched by the projectId held in their TagData; Exit Sub here
                        ' still runs the Finally, which releases pid.
                        If ctd.projectId = pid Then
                            Tabs_Container.SelectedTab = exTp
                            Exit Sub
                        End If
                    End If
                Next

                ' p_data becomes the tab's Tag; later steps reassign Tag to whatever EditTagData
                ' returns.
                Dim p_data As New TagData
                p_data.projectId = pid
                p_data.project = cle
                Dim newTabPage As New ClosableTabPage With {.Closable = True}

                ' The title is the project name followed by three spaces, e.g. "Budget Review"
                ' becomes "Budget Review   ".
                newTabPage.Text = cle.projectName + "   "
                newTabPage.Tag = p_data

                ' This panel is replaced by CreateLayout's result on the new-engine path and is
                ' never added to the tab on the other path.
                Dim newTlp As New Panel With {.Dock = DockStyle.Fill}
                newTlp.AutoScroll = True
                ' Maps section names to ListViews; CreateLayout fills it, and the file loop below
                ' uses it to decide which files have a matching section.
                Dim Lv_List As New Dictionary(Of String, ListView)

                ' Only this branch builds content; with UseNewEngine False the tab is added with
                ' just its title and TagData.
                If UseNewEngine = True Then
                    ' The user list goes both into the layout's TagData and into Create_LVI for
                    ' each file.
                    Dim x_users As List(Of User) = Await FetchUserList()
                    Dim cle_files As List(Of NFile)
                    Dim parsedLayout As CLE_Root

                    ' A stored layout is used only when it exists and has a Name. A missing
                    ' layout, or one without a Name, falls back to deserializing testLayout, so
                    ' that string must be valid CLE_Root JSON or the tab fails to open.
                    If cle.Layout Is Nothing = False Then
                        If cle.Layout.Name Is Nothing = False Then
                            parsedLayout = cle.Layout
                        Else
                            parsedLayout = JsonConvert.DeserializeObject(Of CLE_Root)(testLayout)
                        End If
                    Else
                        parsedLayout = JsonConvert.DeserializeObject(Of CLE_Root)(testLayout)
                    End If
                    ' A TagData separate from p_data: this one carries users and lv_list into
                    ' CreateLayout and the controls it builds, while p_data stays on the tab page.
                    Dim lData As New TagData
                    lData.projectId = pid
                    lData.project = cle
                    lData.users = x_users
                    lData.lv_list = Lv_List

                    ' AutoScroll is set again because CreateLayout returns a different panel
                    ' object from the one configured above.
                    newTlp = CreateLayout(parsedLayout, lData, Lv_List)
                    newTlp.AutoScroll = True
                    ' Files are fetched only after the layout exists, because each file needs its
                    ' section's ListView to land in.
                    cle_files = Await FetchProjectFileList(pid)

                    If cle_files Is Nothing = False Then
                        For Each cleFile As NFile In cle_files
                            ' A file is shown only if its metadata has a SectionName that names a
                            ' section in this layout. Files with no SectionName, or with an
                            ' unknown one, are skipped without notice; e.g. SectionName "Exhibits"
                            ' with no "Exhibits" key in Lv_List adds nothing. The match is
                            ' case-sensitive, since Lv_List uses the default string comparer.
                            If cleFile.MetadataDictionary.ContainsKey("SectionName") Then
                                Dim sn As String = cleFile.MetadataDictionary("SectionName").ToString
                                If Lv_List.ContainsKey(sn) Then
                                    ' The lookup goes through the layout panel's own TagData
                                    ' rather than Lv_List, so CreateLayout must leave newTlp.Tag
                                    ' as a TagData whose lv_list holds every key that Lv_List
                                    ' holds. Otherwise the DirectCast or the key lookup throws,
                                    ' and the outer Catch drops the whole tab.
                                    Dim sectionLv As ListView = DirectCast(newTlp.Tag, TagData).lv_list(sn)
                                    Create_LVI(cleFile, sectionLv, x_users)
                                End If
                            End If
                        Next
                    End If

                    ' This second pass over the built tree goes three levels deep:
                    ' SplitTableLayoutPanel, then HeaderPanel, then the HeaderPanel's
                    ' ContainerPanel children. Controls nested any other way are not visited.
                    For Each tp As Object In newTlp.Controls
                        ' GetType Is GetType compares exact types, so subclasses of these controls
                        ' are not matched; member access on the Object loop variables is
                        ' late-bound.
                        If tp.GetType Is GetType(SplitTableLayoutPanel) Then
                            For Each subTp As Object In tp.controls
                                If subTp.GetType Is GetType(HeaderPanel) Then
                                    For Each lv As Object In DirectCast(subTp, HeaderPanel).ContainerPanel.Controls
                                        ' Shows the type name of each visited control in the
                                        ' status bar for 5000 ms.
                                        TimedMessage(Status_Main, lv.GetType.ToString, 5000)
                                        If lv.GetType Is GetType(ListView) Then
                                            Dim lvx As ListView = lv
                                            ' Every ListView and Panel reached here must carry a
                                            ' TagData in Tag; otherwise the DirectCast throws and
                                            ' the Catch drops the tab.
                                            If DirectCast(lvx.Tag, TagData).SectionClass = "Library" Then
                                                ' lvSortBySecondary = -1 means sorting uses the
                                                ' primary column only; any other value picks a
                                                ' second column for the comparer. In both cases each
                                                ' chosen ColumnHeader's Tag must be a ColumnInfo,
                                                ' because its Type is passed to
                                                ' ListViewItemComparer.
                                                If DirectCast(lvx.Tag, TagData).lvSortBySecondary = -1 Then
                                                    Dim pColumnHeader As ColumnHeader = lvx.Columns(DirectCast(lvx.Tag, TagData).lvSortByPrimary)
                                                    lvx.ListViewItemSorter = New ListViewItemComparer(pColumnHeader.Index, SortOrder.Ascending, DirectCast(pColumnHeader.Tag, ColumnInfo).Type)
                                                Else
                                                    Dim pColumnHeader As ColumnHeader = lvx.Columns(DirectCast(lvx.Tag, TagData).lvSortByPrimary)
                                                    Dim sColumnHeader As ColumnHeader = lvx.Columns(DirectCast(lvx.Tag, TagData).lvSortBySecondary)
                                                    ' Both column indexes and both ColumnInfo Types are
                                                    ' passed; e.g. lvSortByPrimary 2 and
                                                    ' lvSortBySecondary 0 give a comparer for column 2
                                                    ' ascending with column 0 as its second column.
                                                    lvx.ListViewItemSorter = New ListViewItemComparer(pColumnHeader.Index, SortOrder.Ascending, DirectCast(pColumnHeader.Tag, ColumnInfo).Type, sColumnHeader.Index, DirectCast(sColumnHeader.Tag, ColumnInfo).Type)
                                                End If
                                                lvx.ShowItemToolTips = True
                                                ' Column clicks go to SourceLV_Resort, which
                                                ' receives this ListView as the sender.
                                                AddHandler lvx.ColumnClick, AddressOf SourceLV_Resort
                                            ElseIf DirectCast(lvx.Tag, TagData).SectionClass = "List" Then
                                                ' Spelling items take their text from Spelling and
                                                ' keep the Spellings object in Tag either way;
                                                ' ImageIndex 1 marks a confirmed entry and 0 an
                                                ' unconfirmed one.
                                                If DirectCast(lvx.Tag, TagData).SectionSubClass = "SpellingList" Then
                                                    If cle.metadata IsNot Nothing Then
                                                        If cle.metadata.SpellingList Is Nothing = False Then
                                                            Dim spellList As List(Of Spellings) = cle.metadata.SpellingList
                                                            For Each spellItem In spellList
                                                                Dim nli As New ListViewItem(spellItem.Spelling)
                                                                If spellItem.Confirmed = True Then
                                                                    nli.ImageIndex = 1
                                                                    nli.Tag = spellItem
                                                                Else
                                                                    nli.ImageIndex = 0
                                                                    nli.Tag = spellItem
                                                                End If
                                                                lvx.Items.Add(nli)
                                                            Next
                                                        End If
                                                    End If
                                                ElseIf DirectCast(lvx.Tag, TagData).SectionSubClass = "Glossary" Then
                                                    ' Glossary rendering is handed to
                                                    ' RenderGlossaryWidget with the project and the
                                                    ' target ListView.
                                                    RenderGlossaryWidget(cle, lvx)
                                                End If
                                            End If
                                        ElseIf lv.GetType Is GetType(Panel) Then
                                            Dim pnlx As Panel = lv
                                            ' Information panels are filled from cle.metadata by
                                            ' subclass; when the metadata they need is Nothing,
                                            ' the panel is left as CreateLayout built it.
                                            If DirectCast(pnlx.Tag, TagData).SectionClass = "Information" Then
                                                If DirectCast(pnlx.Tag, TagData).SectionSubClass = "HearingInfo" Then

                                                    If cle.metadata Is Nothing = False Then
                                                        If cle.metadata.HearingInfo Is Nothing = False Then
                                                            Dim hi As HearingInformation = cle.metadata.HearingInfo
                                                            ' Fill docking plus AutoScroll lets the hearing
                                                            ' content take the whole section area.
                                                            pnlx.Dock = DockStyle.Fill
                                                            pnlx.AutoScroll = True

                                                            ' prepare hearing items
                                                            Dim fno As New Label With {.Name = "lbl_FileNo", .Dock = DockStyle.Top, .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold), .ForeColor = Color.Black}

                                                            Dim desc As New Label With {.Name = "lbl_Desc", .Dock = DockStyle.Top, .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Regular), .ForeColor = Color.Black}

                                                            ' The tree gets four fixed top-level headings:
                                                            ' Panel, Staff, Counsel and Witnesses. Each heading
                                                            ' gets an italic "None" child when its source list
                                                            ' is Nothing; an empty but non-null list leaves the
                                                            ' heading with no children.
                                                            Dim tv As New TreeView With {.Dock = DockStyle.Fill, .ShowRootLines = True, .ItemHeight = 18}

                                                            ' String concatenation in VB treats Nothing as
                                                            ' empty, so a missing FileNo shows as "File Number:
                                                            ' " with nothing after it.
                                                            fno.Text = "File Number: " + hi.FileNo
                                                            fno.AutoSize = True
                                                            desc.Text = hi.Description
                                                            desc.AutoSize = True

                                                            If hi Is Nothing = False Then
                                                                Dim nodePanel As New TreeNode With {.Text = "Panel",
                                                                      .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                                      .ForeColor = Color.Black}
                                                                tv.Nodes.Add(nodePanel)

                                                                ' Each panel member appears in blue as "Name, Title"
                                                                ' under the bold Panel heading. Staff, counsel and
                                                                ' witnesses below follow the same pattern, with Role
                                                                ' or Description in place of Title for the last two.
                                                                If hi.Panel Is Nothing = False Then
                                                                    For Each hpo As HearingPanel In hi.Panel
                                                                        Dim pnew As New TreeNode With {.Text = $"{hpo.Name}, {hpo.Title}",
                                                                     .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                                                     .ForeColor = Color.Blue}
                                                                        nodePanel.Nodes.Add(pnew)
                                                                    Next
                                                                Else
                                                                    Dim pnew As New TreeNode With {.Text = "None",
                                                                         .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                                    nodePanel.Nodes.Add(pnew)
                                                                End If

                                                                Dim nodeStaff As New TreeNode With {.Text = "Staff",
                                                                      .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                                      .ForeColor = Color.Black}
                                                                tv.Nodes.Add(nodeStaff)
                                                                If hi.Staff Is Nothing = False Then
                                                                    For Each hso As HearingStaff In hi.Staff
                                                                        Dim pnew As New TreeNode With {.Text = $"{hso.Name}, {hso.Title}",
                                                                     .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                                                     .ForeColor = Color.Blue}
                                                                        nodeStaff.Nodes.Add(pnew)
                                                                    Next
                                                                Else
                                                                    Dim pnew As New TreeNode With {.Text = "None",
                                                                         .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                                    nodeStaff.Nodes.Add(pnew)
                                                                End If


                                                                Dim nodeCounsel As New TreeNode With {.Text = "Counsel",
                                                                      .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                                      .ForeColor = Color.Black}
                                                                tv.Nodes.Add(nodeCounsel)
                                                                ' Counsel are grouped under one node per distinct
                                                                ' Party string, created the first time that party is
                                                                ' seen, so parties appear in first-occurrence order.
                                                                ' For example, counsel with parties Applicant,
                                                                ' Respondent, Applicant give two party nodes:
                                                                ' Applicant holding two entries and Respondent one.
                                                                Dim parties As New Dictionary(Of String, TreeNode)
                                                                If hi.Counsel Is Nothing = False Then
                                                                    For Each hco As HearingCounsel In hi.Counsel
                                                                        Dim partyName As String = hco.Party
                                                                        If parties.ContainsKey(partyName) = False Then
                                                                            parties(partyName) = New TreeNode With {.Text = partyName,
                                                                                    .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Bold),
                                                                                    .ForeColor = Color.Black}
                                                                            nodeCounsel.Nodes.Add(parties(partyName))
                                                                        End If
                                                                        Dim pnew As New TreeNode With {.Text = $"{hco.Name}, {hco.Role}",
                                                                     .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                                                     .ForeColor = Color.Blue}
                                                                        parties(partyName).Nodes.Add(pnew)
                                                                    Next
                                                                Else
                                                                    Dim pnew As New TreeNode With {.Text = "None",
                                                                         .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                                    nodeCounsel.Nodes.Add(pnew)
                                                                End If


                                                                Dim nodeWitnesses As New TreeNode With {.Text = "Witnesses",
                                                                      .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                                      .ForeColor = Color.Black}
                                                                tv.Nodes.Add(nodeWitnesses)
                                                                ' Witnesses are grouped by Party in the same way,
                                                                ' but with their own dictionary, so the Counsel and
                                                                ' Witnesses headings never share party nodes.
                                                                Dim witnesses As New Dictionary(Of String, TreeNode)
                                                                If hi.Witnesses Is Nothing = False Then
                                                                    For Each hwo As HearingWitness In hi.Witnesses
                                                                        Dim partyName As String = hwo.Party
                                                                        If witnesses.ContainsKey(partyName) = False Then
                                                                            witnesses(partyName) = New TreeNode With {.Text = partyName,
                                                                                    .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Bold),
                                                                                    .ForeColor = Color.Black}
                                                                            nodeWitnesses.Nodes.Add(witnesses(partyName))
                                                                        End If
                                                                        Dim pnew As New TreeNode With {.Text = $"{hwo.Name}, {hwo.Description}",
                                                                     .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                                                     .ForeColor = Color.Blue}
                                                                        witnesses(partyName).Nodes.Add(pnew)
                                                                    Next
                                                                Else
                                                                    Dim pnew As New TreeNode With {.Text = "None",
                                                                         .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                                    nodeWitnesses.Nodes.Add(pnew)
                                                                End If

                                                            End If
                                                            ' All three controls send clicks to
                                                            ' HearingInfo_MouseClick, so a click anywhere on the
                                                            ' section's content reaches the same handler.
                                                            AddHandler tv.MouseClick, AddressOf HearingInfo_MouseClick
                                                            AddHandler desc.MouseClick, AddressOf HearingInfo_MouseClick
                                                            AddHandler fno.MouseClick, AddressOf HearingInfo_MouseClick

                                                            ' Order matters for docking. The Fill tree is added
                                                            ' first, so it is docked last and takes the leftover
                                                            ' space; fno is added last, so it is docked first
                                                            ' and sits above the description.
                                                            pnlx.Controls.Add(tv)
                                                            pnlx.Controls.Add(desc)
                                                            pnlx.Controls.Add(fno)
                                                            ' The HearingInformation is kept under "CatchAll" in
                                                            ' the panel's TagData through EditTagData, whose
                                                            ' result replaces Tag.
                                                            pnlx.Tag = EditTagData(pnlx.Tag, "CatchAll", hi)

                                                        End If
                                                    End If
                                                ElseIf DirectCast(pnlx.Tag, TagData).SectionSubClass = "Participants" Then

                                                    If cle.metadata Is Nothing = False Then
                                                        pnlx.Dock = DockStyle.Fill
                                                        pnlx.AutoScroll = True
                                                        ' Clears whatever CreateLayout put in the panel, so
                                                        ' only the label or the flow panel below remains.
                                                        pnlx.Controls.Clear()

                                                        Dim parts = cle.metadata.Participants
                                                        ' Nothing and an empty list are handled alike: both
                                                        ' show the gray label, and the panel's Tag is not
                                                        ' updated in that case.
                                                        If parts Is Nothing OrElse parts.Count = 0 Then
                                                            Dim lx As New Label With {
                                                                .Text = "(No participants)",
                                                                .Font = New Font(DefaultListViewFont.FontFamily, 9, FontStyle.Italic),
                                                                .ForeColor = Color.Gray,
                                                                .Dock = DockStyle.Top,
                                                                .AutoSize = True,
                                                                .Padding = New Padding(4)
                                                            }
                                                            AddHandler lx.MouseClick, AddressOf Participants_MouseClick
                                                            pnlx.Controls.Add(lx)
                                                        Else
                                                            ' TopDown with WrapContents False stacks what each
                                                            ' RenderCategory call adds into a single column, and
                                                            ' AutoScroll handles overflow.
                                                            Dim fx = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
                                                            fx.AutoScroll = True
                                                            fx.Padding = New Padding(4)
                                                            AddHandler fx.MouseClick, AddressOf Participants_MouseClick

                                                            ' ParticipantLayout and its CategoryOrder must be
                                                            ' non-null here; otherwise the exception ends in the
                                                            ' Catch and the tab is not opened.
                                                            Dim preferred As List(Of String) = cle.metadata.ParticipantLayout.CategoryOrder


                                                            ' Group items by category
                                                            Dim byCat = parts.GroupBy(Function(x) x.Category).ToDictionary(Function(g) g.Key, Function(g) g.ToList())

                                                            ' 1) Render in preferred order if present
                                                            '    Use a tiny dedupe set in case the same category appears twice in config.
                                                            Dim rendered As New System.Collections.Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                                                            ' Names in CategoryOrder with no participants are
                                                            ' ignored. For example, with CategoryOrder Counsel,
                                                            ' Staff, Counsel and participants in categories
                                                            ' Witness, Staff and Counsel, this loop renders
                                                            ' Counsel, then Staff, and skips the repeated
                                                            ' Counsel; the loop below then adds Witness, giving
                                                            ' Counsel, Staff, Witness.
                                                            For Each catName In preferred
                                                                If byCat.ContainsKey(catName) AndAlso Not rendered.Contains(catName) Then
                                                                    RenderCategory(fx, catName, byCat(catName))
                                                                    rendered.Add(catName)
                                                                End If
                                                            Next

                                                            ' 2) Render any remaining categories
                                                            For Each kvp In byCat
                                                                ' Categories not named in CategoryOrder follow in
                                                                ' byCat's enumeration order, so each category is
                                                                ' rendered exactly once.
                                                                If rendered.Contains(kvp.Key) Then Continue For
                                                                RenderCategory(fx, kvp.Key, kvp.Value)
                                                                rendered.Add(kvp.Key)
                                                            Next

                                                            pnlx.Controls.Add(fx)
                                                            ' The full participant list is stored under
                                                            ' "ParticipantInfo" in the panel's TagData.
                                                            pnlx.Tag = EditTagData(pnlx.Tag, "ParticipantInfo", parts)
                                                        End If
                                                    End If
                                                ElseIf DirectCast(pnlx.Tag, TagData).SectionSubClass = "GenericInfo" Then
                                                    If cle.metadata Is Nothing = False Then
                                                        If cle.metadata.GenericInfo Is Nothing = False Then
                                                            ' Existing controls are cleared only when
                                                            ' GenericInfo is present; otherwise the panel keeps
                                                            ' the content CreateLayout gave it.
                                                            pnlx.Controls.Clear()
                                                            Dim infoString As String = cle.metadata.GenericInfo

                                                            pnlx.Dock = DockStyle.Fill
                                                            pnlx.AutoScroll = True

                                                            Dim txtInfo As New RichTextBox() With {
                                                                .Name = "rtb_Info",
                                                                .Dock = DockStyle.Fill,
                                                                .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                                .ForeColor = Color.Black
                                                            }

                                                            txtInfo.ReadOnly = True
                                                            ' GenericInfo is loaded as RTF, so it must be valid
                                                            ' RTF text. RichTextBox rejects anything else with
                                                            ' an ArgumentException, which ends in the Catch, and
                                                            ' the tab is not opened.
                                                            txtInfo.Rtf = infoString

                                                            pnlx.Controls.Add(txtInfo)
                                                            AddHandler txtInfo.MouseUp, AddressOf GenericInfo_MouseUp
                                                            ' The raw RTF string, not the displayed plain text,
                                                            ' is kept under "CatchAll".
                                                            pnlx.Tag = EditTagData(pnlx.Tag, "CatchAll", infoString)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                            Next
                        End If
                    Next
                    ' The layout panel is attached, and recorded under "tlp" in the tab's TagData,
                    ' only after every section has been filled.
                    newTabPage.Controls.Add(newTlp)
                    newTabPage.Tag = EditTagData(DirectCast(newTabPage.Tag, TagData), "tlp", newTlp)
                End If

                ' The tab is added and selected only once everything above has succeeded; a
                ' failure after this point would leave the tab open without its NextRefresh value.
                Tabs_Container.TabPages.Add(newTabPage)
                Tabs_Container.SelectedTab = newTabPage
                ' NextRefresh is an absolute time RefreshInterval milliseconds from now; e.g. with
                ' RefreshInterval 60000, a tab opened at 10:00:00 is due at 10:01:00.
                newTabPage.Tag = EditTagData(newTabPage.Tag, "NextRefresh", Now.AddMilliseconds(RefreshInterval))

            End If
        Catch ex As Exception
            ' Errors are shown as a status-bar message for 5000 ms instead of propagating, which
            ' matters in an Async Sub, where an escaping exception would be raised on the UI
            ' synchronization context.
            TimedMessage(Status_Main, "Unable to open project: " + ex.Message, 5000)
        Finally
            ' Any exception above is reported in the status bar, and the id is always released
            ' here so the project can be opened again.
            OpeningTabs.Remove(pid)
        End Try
    End Sub

End Class
End Namespace
