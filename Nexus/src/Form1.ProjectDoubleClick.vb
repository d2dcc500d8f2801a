' Opens a project in its own closable tab when a project entry is double-clicked, or selects the
' tab already open for that project. The handler climbs from the clicked control to the tlpMain
' card to read the project id and fetches the project. When UseNewEngine is set, it builds the
' tab's layout from the project's saved layout or from testLayout. It then fills that layout:
' files go into list views matched by their SectionName metadata, library lists get sorters, and
' list and information sections are filled from project metadata. State travels in TagData objects
' kept in control Tag properties and updated through EditTagData.
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text.Json.Serialization
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection.Metadata.Ecma335
Imports System.Numerics
Imports Nexus.APIService
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports System.Web

Namespace Nexus
Partial Public Class Form1
    Inherits Form

#Region "Event Handlers"


#Region "Project Tab Controls"

#Region "ProjectTreeView_Events"
#Region "Project and Tab_Clicks"
    ''' <summary>
    ''' Double-click handler for a project card. The sender may be the tlpMain card itself or any
    ''' control nested inside it. The card's TagData supplies the project id. Nothing is opened when
    ''' no tlpMain ancestor exists or the project fetch returns Nothing.
    ''' </summary>
    Private Async Sub HandleProjectDoubleClickAsync(sender As Object, e As EventArgs)
        TimedMessage(Status_Main, "Entering project page", 5000)
        Dim ctrl As Control = CType(sender, Control)
        Dim parent As Control = ctrl
        ' Both the type and the name must match, so a nested TableLayoutPanel with another name is
        ' climbed past. For example, a label inside a child panel goes label, then panel, then
        ' tlpMain.
        If TypeOf (ctrl) Is TableLayoutPanel And ctrl.Name = "tlpMain" Then
            parent = ctrl
        Else
            parent = ctrl.Parent
            While TypeOf (parent) IsNot TableLayoutPanel Or parent.Name <> "tlpMain"
                parent = parent.Parent
                ' Running out of ancestors means the click did not come from a project card, so
                ' the handler quits without opening anything.
                If parent Is Nothing Then
                    Exit Sub
                End If
            End While

        End If
        Dim tlpMain As TableLayoutPanel = CType(parent, TableLayoutPanel)
        If tlpMain Is Nothing Then
            Exit Sub
        End If
        ' The card's Tag must hold a TagData, because its projectId is the only link from the
        ' clicked card to the server-side project.
        Dim tags As TagData = CType(tlpMain.Tag, TagData)
        Dim projectId As Integer = tags.projectId
        parent.Cursor = Cursors.Default
        ' Details are fetched before the open-tab check below, so every double-click calls
        ' FetchProjectDetails, even when the project's tab is already open.
        Dim project = Await FetchProjectDetails(projectId)
        If project Is Nothing Then
            Exit Sub
        End If
        ' Every page in Tabs_Container must be a ClosableTabPage, or this cast throws. Pages
        ' without a Tag are skipped. A page whose TagData carries the same projectId is brought
        ' forward instead of adding a second tab, so this handler opens at most one tab per
        ' project.
        For Each tab As ClosableTabPage In Tabs_Container.TabPages
            If tab.Tag Is Nothing Then
            ElseIf CType(tab.Tag, TagData).projectId = projectId Then
                Tabs_Container.SelectedTab = tab
                Exit Sub
            End If
        Next
        ' The tab's TagData starts with the id and the fetched project. Later steps add the layout
        ' and the refresh time through EditTagData.
        Dim newTagData As New TagData With {
                .projectId = projectId,
                .project = project
            }
        Dim tabPage As New ClosableTabPage With {
            .Closable = True,
            .Text = project.projectName & "   ", ' extra space intentional for looks
            .Tag = newTagData
            }
        Dim panel As New Panel With {.Dock = DockStyle.Fill}
        panel.AutoScroll = True
        ' Filled by CreateLayout with one list view per section name. The same dictionary is
        ' handed in both directly and inside newTags, so the file loop below can find each
        ' section's list view.
        Dim lv_list As New Dictionary(Of String, ListView)
        Dim tlp_CLE As SplitTableLayoutPanel
        ' Only the new engine builds content. Otherwise the tab is still added and selected below,
        ' but holds no layout.
        If UseNewEngine Then
            Dim cle As CLE_Root
            ' Users are fetched once and shared by the layout tags and by every Create_LVI call
            ' for the files.
            Dim users = Await FetchUserList()
            ' A saved layout is used only when it exists and has a Name. Any other case falls back
            ' to the layout deserialized from testLayout with Newtonsoft.Json.
            If project.Layout IsNot Nothing Then
                If project.Layout.Name IsNot Nothing Then
                    cle = project.Layout
                Else
                    cle = JsonConvert.DeserializeObject(Of CLE_Root)(testLayout)
                End If
            Else
                cle = JsonConvert.DeserializeObject(Of CLE_Root)(testLayout)
            End If

            Dim newTags As New TagData With {.projectId = projectId, .project = project, .users = users, .lv_list = lv_list}
            tlp_CLE = CreateLayout(cle, newTags, lv_list)

            tlp_CLE.AutoScroll = True
            ' Each file is placed by its SectionName metadata value. Files with no SectionName, or
            ' whose section has no list view in lv_list, are skipped. A Nothing file list leaves
            ' every list empty.
            Dim fileList = Await FetchProjectFileList(projectId)

            If fileList IsNot Nothing Then
                For Each file In fileList
                    If file.MetadataDictionary.ContainsKey("SectionName") Then
                        Dim subKey = file.MetadataDictionary("SectionName").ToString()
                        If lv_list.ContainsKey(subKey) Then
                            ' Prepare data for one method
                            Dim targetLv As ListView = CType(tlp_CLE.Tag, TagData).lv_list(subKey)
                            ' then create for another method
                            Create_LVI(file, targetLv, users)
                        End If
                    End If
                Next

            End If
            ' Walks a fixed nesting: the layout's SplitTableLayoutPanel children, then HeaderPanel
            ' children, then each header's ContainerPanel. Each test uses GetType Is, an exact
            ' type match, so subclasses of these controls are not visited.
            For Each ctrl2 As Object In tlp_CLE.Controls
                If CType(ctrl2, Object).GetType Is GetType(SplitTableLayoutPanel) Then
                    For Each ctrl3 As Object In CType(ctrl2, Object).controls
                        If CType(ctrl3, Object).GetType Is GetType(HeaderPanel) Then
                            For Each ctrl4 As Object In CType(ctrl3, HeaderPanel).ContainerPanel.Controls

                                If CType(ctrl4, Object).GetType Is GetType(ListView) Then
                                    Dim lv As ListView = CType(ctrl4, ListView)
                                    ' Library lists are sorted ascending on the column at index
                                    ' lvSortByPrimary. The column's ColumnInfo Type is converted
                                    ' to the comparer's value type. A lvSortBySecondary of -1
                                    ' means a single-key sort. For example, primary 2 and
                                    ' secondary -1 sort only on column 2. Primary 2 and secondary
                                    ' 0 break ties on column 2 with column 0.
                                    If CType(lv.Tag, TagData).SectionClass = "Library" Then
                                        If CType(lv.Tag, TagData).lvSortBySecondary = -1 Then
                                            Dim primaryColumn As ColumnHeader = lv.Columns(CType(lv.Tag, TagData).lvSortByPrimary)
                                            ' The column's Tag must be a ColumnInfo, or this cast
                                            ' throws. Assigning ListViewItemSorter makes the
                                            ' ListView sort, so the files the loop above already
                                            ' added are ordered here.
                                            lv.ListViewItemSorter = New ListViewItemComparer(primaryColumn.Index, SortOrder.Ascending, CType(CType(primaryColumn.Tag, ColumnInfo).Type, ListViewItemComparer.ValueType))
                                        Else
                                            Dim primaryColumn As ColumnHeader = lv.Columns(CType(lv.Tag, TagData).lvSortByPrimary)
                                            Dim secondaryColumn As ColumnHeader = lv.Columns(CType(lv.Tag, TagData).lvSortBySecondary)
                                            lv.ListViewItemSorter = New ListViewItemComparer(primaryColumn.Index, SortOrder.Ascending, CType(CType(primaryColumn.Tag, ColumnInfo).Type, ListViewItemComparer.ValueType), secondaryColumn.Index, CType(CType(secondaryColumn.Tag, ColumnInfo).Type, ListViewItemComparer.ValueType))
                                        End If
                                        lv.ShowItemToolTips = True
                                        ' Clicking a column header hands re-sorting to
                                        ' SourceLV_Resort.
                                        AddHandler lv.ColumnClick, AddressOf SourceLV_Resort
                                    ElseIf CType(lv.Tag, TagData).SectionClass = "List" Then
                                        ' Each spelling term becomes one item. Image index 1 marks
                                        ' a confirmed term and 0 an unconfirmed one, taken from
                                        ' the list view's image list. The term object goes in the
                                        ' item's Tag either way, so later handlers can reach it.
                                        If CType(lv.Tag, TagData).SectionSubClass = "SpellingList" Then

                                            If project.metadata IsNot Nothing Then                       'If there is spelling data delcared
                                                If project.metadata.SpellingList IsNot Nothing Then      'If there is a list of terms declared
                                                    For Each spell In project.metadata.SpellingList
                                                        Dim sItem As New ListViewItem(spell.Spelling)
                                                        If spell.confirmed Then
                                                            sItem.ImageIndex = 1
                                                            sItem.Tag = spell
                                                        Else
                                                            sItem.ImageIndex = 0
                                                            sItem.Tag = spell
                                                        End If
                                                        lv.Items.Add(sItem)
                                                    Next
                                                End If
                                            End If
                                        ElseIf CType(lv.Tag, TagData).SectionSubClass = "Glossary" Then
                                            ' Glossary lists are filled entirely by
                                            ' RenderGlossaryWidget from the project.
                                            RenderGlossaryWidget(project, lv)
                                        End If
                                    End If
                                ElseIf CType(ctrl4, Object).GetType Is GetType(Panel) Then
                                    ' sort by subclass
                                    Dim pnl As Panel = CType(ctrl4, Panel)
                                    ' Information panels are filled according to their
                                    ' SectionSubClass. A subclass not handled here keeps whatever
                                    ' CreateLayout put in it.
                                    If CType(pnl.Tag, TagData).SectionClass = "Information" Then
                                        ' If it is a type of info we know how to display
                                        If CType(pnl.Tag, TagData).SectionSubClass = "HearingInfo" Then                      'If there is project info declared
                                            'Old HearingInfo section - maybe not needed
                                            If project.metadata IsNot Nothing Then
                                                ' Without HearingInfo the panel keeps its existing
                                                ' contents and its tag is not changed.
                                                If project.metadata.HearingInfo IsNot Nothing Then   'If there is a list of participants declared
                                                    Dim hi_data As HearingInformation = project.metadata.HearingInfo

                                                    pnl.Dock = DockStyle.Fill
                                                    pnl.AutoScroll = True
                                                    Dim lblFileNo As New Label With {.Name = "lbl_FileNo", .Dock = DockStyle.Top, .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold), .ForeColor = Color.Black}
                                                    Dim lblDesc As New Label With {.Name = "lbl_Desc", .Dock = DockStyle.Top, .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Regular), .ForeColor = Color.Black}
                                                    ' The tree holds four bold top-level nodes: Panel,
                                                    ' Staff, Counsel and Witnesses. A Nothing list gets
                                                    ' one italic "None" child. An empty list gets no
                                                    ' children.
                                                    Dim tvHearing As New TreeView With {.Dock = DockStyle.Fill, .ShowRootLines = True, .ItemHeight = 18}
                                                    lblFileNo.Text = "File Number: " & hi_data.FileNo
                                                    lblFileNo.AutoSize = True
                                                    lblDesc.Text = hi_data.Description
                                                    lblDesc.AutoSize = True

                                                    If hi_data IsNot Nothing Then
                                                        Dim tn_Panel As New TreeNode With {.Text = "Panel", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold), .ForeColor = Color.Black}
                                                        tvHearing.Nodes.Add(tn_Panel)
                                                        If hi_data.Panel IsNot Nothing Then
                                                            For Each panelist In hi_data.Panel
                                                                Dim tn_node As New TreeNode With {.Text = panelist.Name & ", " & panelist.Title, .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular), .ForeColor = Color.Blue}
                                                                tn_Panel.Nodes.Add(tn_node)
                                                            Next
                                                        Else
                                                            Dim tn_node As New TreeNode With {.Text = "None", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                            tn_Panel.Nodes.Add(tn_node)
                                                        End If

                                                        Dim tn_Staff As New TreeNode With {.Text = "Staff", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold), .ForeColor = Color.Black}
                                                        tvHearing.Nodes.Add(tn_Staff)
                                                        If hi_data.Staff IsNot Nothing Then
                                                            For Each staff In hi_data.Staff
                                                                Dim tn_node As New TreeNode With {.Text = staff.Name & ", " & staff.Title, .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular), .ForeColor = Color.Blue}
                                                                tn_Staff.Nodes.Add(tn_node)
                                                            Next
                                                        Else
                                                            Dim tn_node As New TreeNode With {.Text = "None", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                            tn_Staff.Nodes.Add(tn_node)
                                                        End If

                                                        Dim tn_Counsel As New TreeNode With {.Text = "Counsel", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold), .ForeColor = Color.Black}
                                                        tvHearing.Nodes.Add(tn_Counsel)
                                                        ' Counsel are grouped under a bold node per Party.
                                                        ' The node is created the first time a party
                                                        ' appears, so parties keep first-appearance order.
                                                        ' For example, A (party X), B (party Y), C (party X)
                                                        ' give X with A and C, then Y with B. Party must not
                                                        ' be Nothing, because a Dictionary rejects a null
                                                        ' key.
                                                        Dim grouped_counsel As New Dictionary(Of String, TreeNode)
                                                        If hi_data.Counsel IsNot Nothing Then
                                                            Dim counsel = hi_data.Counsel
                                                            For Each counselor In counsel
                                                                Dim party As String = counselor.Party
                                                                If Not grouped_counsel.ContainsKey(party) Then
                                                                    grouped_counsel(party) = New TreeNode With {.Text = party, .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Bold), .ForeColor = Color.Black}
                                                                    tn_Counsel.Nodes.Add(grouped_counsel(party))
                                                                End If

                                                                Dim tn_node As New TreeNode With {.Text = counselor.Name & ", " & counselor.Role, .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular), .ForeColor = Color.Blue}
                                                                grouped_counsel(party).Nodes.Add(tn_node)
                                                            Next
                                                        Else
                                                            Dim tn_node As New TreeNode With {.Text = "None", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                            tn_Counsel.Nodes.Add(tn_node)
                                                        End If

                                                        Dim tn_Witness As New TreeNode With {.Text = "Witnesses", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold), .ForeColor = Color.Black}
                                                        tvHearing.Nodes.Add(tn_Witness)
                                                        ' Witnesses are grouped by Party the same way as
                                                        ' counsel, but each line shows Name and Description
                                                        ' instead of Role.
                                                        Dim grouped_witness As New Dictionary(Of String, TreeNode)
                                                        If hi_data.Witnesses IsNot Nothing Then
                                                            Dim witness = hi_data.Witnesses
                                                            For Each counselor In witness
                                                                Dim party As String = counselor.Party
                                                                If Not grouped_witness.ContainsKey(party) Then
                                                                    grouped_witness(party) = New TreeNode With {.Text = party, .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Bold), .ForeColor = Color.Black}
                                                                    tn_Witness.Nodes.Add(grouped_witness(party))
                                                                End If

                                                                Dim tn_node As New TreeNode With {.Text = counselor.Name & ", " & counselor.Description, .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular), .ForeColor = Color.Blue}
                                                                grouped_witness(party).Nodes.Add(tn_node)
                                                            Next
                                                        Else
                                                            Dim tn_node As New TreeNode With {.Text = "None", .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)}
                                                            tn_Witness.Nodes.Add(tn_node)
                                                        End If

                                                    End If
                                                    ' The tree and both labels share one click handler,
                                                    ' so a click anywhere in the section reaches
                                                    ' HearingInfo_MouseClick.
                                                    AddHandler tvHearing.MouseClick, AddressOf HearingInfo_MouseClick
                                                    AddHandler lblDesc.MouseClick, AddressOf HearingInfo_MouseClick
                                                    AddHandler lblFileNo.MouseClick, AddressOf HearingInfo_MouseClick


                                                    ' The Fill tree is added first and the two Top
                                                    ' labels after it. This lets the labels take the top
                                                    ' edge, file number above description, while the
                                                    ' tree fills what is left.
                                                    pnl.Controls.Add(tvHearing)
                                                    pnl.Controls.Add(lblDesc)
                                                    pnl.Controls.Add(lblFileNo)
                                                    ' The hearing data is stored under "CatchAll" in the
                                                    ' panel's TagData, so the click handler can reach it
                                                    ' from the panel.
                                                    pnl.Tag = EditTagData(CType(pnl.Tag, TagData), "CatchAll", hi_data)
                                                Else
                                                    ' no data but we still need to reference it
                                                End If
                                            End If
                                        ElseIf CType(pnl.Tag, TagData).SectionSubClass = "Participants" Then
                                            If project.metadata IsNot Nothing Then
                                                pnl.Dock = DockStyle.Fill
                                                pnl.AutoScroll = True
                                                ' Clears the placeholder that CreateLayout may have
                                                ' put in the panel before real content goes in.
                                                pnl.Controls.Clear() ' remove stale lbl
                                                Dim participants = project.metadata.Participants

                                                ' A Nothing or empty list still shows a gray
                                                ' placeholder wired to Participants_MouseClick, so
                                                ' the section stays clickable.
                                                If participants Is Nothing OrElse participants.Count = 0 Then
                                                    ' Fallback U/C: no categories available
                                                    Dim blankLabel As New Label With {
                                                        .Text = "(No participants)",
                                                        .Font = New Font(DefaultListViewFont.FontFamily, 9, FontStyle.Italic),
                                                        .ForeColor = Color.Gray,
                                                        .Dock = DockStyle.Top,
                                                        .AutoSize = True,
                                                        .Padding = New Padding(4)
                                                    }
                                                    AddHandler blankLabel.MouseClick, AddressOf Participants_MouseClick
                                                    pnl.Controls.Add(blankLabel)
                                                Else
                                                    ' Create a layout container
                                                    Dim flp As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
                                                    flp.AutoScroll = True
                                                    flp.Padding = New Padding(4)
                                                    AddHandler flp.MouseClick, AddressOf Participants_MouseClick

                                                    Dim participantLayout = project.metadata.ParticipantLayout
                                                    ' ParticipantLayout and its CategoryOrder must both
                                                    ' be non-null whenever participants exist. For Each
                                                    ' over a Nothing list throws.
                                                    Dim categoryOrder As List(Of String) = participantLayout.CategoryOrder
                                                    ' GroupBy keeps each category's first-appearance
                                                    ' order. ToDictionary then needs every category to
                                                    ' be non-null and distinct under the default
                                                    ' case-sensitive comparison.
                                                    Dim grouped As Dictionary(Of String, List(Of Participant)) =
                                                            participants.GroupBy(Function(p) p.category) _
                                                                .ToDictionary(Function(g) g.Key, Function(g) g.ToList())

                                                    ' The rendered set ignores case, but the grouped
                                                    ' keys do not. If groups "Staff" and "staff" both
                                                    ' exist, only the first one reached is drawn.
                                                    Dim rendered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                                                    ' Render categories in saved order
                                                    For Each category In categoryOrder
                                                        ' Saved order comes first. Only categories that
                                                        ' actually have participants are drawn, and each is
                                                        ' drawn once. For example, order [Counsel, Panel]
                                                        ' with categories Panel, Counsel and Observer draws
                                                        ' Counsel, Panel, then Observer.
                                                        If grouped.ContainsKey(category) AndAlso Not rendered.Contains(category) Then
                                                            RenderCategory(flp, category, grouped(category))
                                                            rendered.Add(category)
                                                        End If
                                                    Next

                                                    ' Render any unordered / new categories (not in saved config)
                                                    For Each kvp As KeyValuePair(Of String, List(Of Participant)) In grouped
                                                        ' Categories missing from the saved order follow in
                                                        ' the grouping's first-appearance order.
                                                        If Not rendered.Contains(kvp.Key) Then
                                                            RenderCategory(flp, kvp.Key, kvp.Value)
                                                            rendered.Add(kvp.Key)
                                                        End If
                                                    Next

                                                    pnl.Controls.Add(flp)
                                                    ' The full participant list is stored under
                                                    ' "ParticipantInfo", not "CatchAll" like the other
                                                    ' information panels.
                                                    pnl.Tag = EditTagData(CType(pnl.Tag, TagData), "ParticipantInfo", participants)
                                                End If
                                            End If
                                        ElseIf CType(pnl.Tag, TagData).SectionSubClass = "GenericInfo" Then
                                            If project.metadata IsNot Nothing Then
                                                If project.metadata.GenericInfo IsNot Nothing Then   'If there is a list of participants declared
                                                    ' Stale content is removed only when GenericInfo
                                                    ' exists. Without it, the panel keeps what
                                                    ' CreateLayout gave it.
                                                    pnl.Controls.Clear() ' remove stale rtb
                                                    Dim info = project.metadata.GenericInfo
                                                    pnl.Dock = DockStyle.Fill
                                                    pnl.AutoScroll = True

                                                    ' The info string is loaded as RTF into a read-only
                                                    ' box. Text that is not valid RTF makes the
                                                    ' RichTextBox setter throw an ArgumentException.
                                                    Dim rtbInfo As New RichTextBox With {.Name = "rtb_Info", .Dock = DockStyle.Fill,
                                                        .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold), .ForeColor = Color.Black, .ReadOnly = True, .Rtf = info}
                                                    pnl.Controls.Add(rtbInfo)
                                                    ' Uses MouseUp rather than MouseClick, unlike the
                                                    ' other information sections.
                                                    AddHandler rtbInfo.MouseUp, AddressOf GenericInfo_MouseUp
                                                    ' The raw RTF string is stored under "CatchAll", so
                                                    ' handlers can read it from the panel's TagData.
                                                    pnl.Tag = EditTagData(CType(pnl.Tag, TagData), "CatchAll", info)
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
            tabPage.Controls.Add(tlp_CLE)
            ' Recording the layout under "tlp" lets later code reach this tab's layout from its
            ' TagData.
            tabPage.Tag = EditTagData(tabPage.Tag, "tlp", tlp_CLE)

        End If

        ' The tab is added and selected whether or not the new engine built any content.
        Tabs_Container.TabPages.Add(tabPage)
        Tabs_Container.SelectedTab = tabPage
        ' Schedules the tab's next refresh RefreshInterval milliseconds from now. For example, an
        ' interval of 60000 makes the tab due for refresh one minute after opening.
        tabPage.Tag = EditTagData(tabPage.Tag, "NextRefresh", Now.AddMilliseconds(RefreshInterval))
    End Sub
#End Region

#End Region

#End Region

#End Region

End Class
End Namespace
