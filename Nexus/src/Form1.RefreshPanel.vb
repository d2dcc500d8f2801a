' RefreshControl rebuilds everything inside a TableLayoutPanel for the project and sections
' described by its TagData. It first awaits the project's file list and details. It then sorts the
' files into per-section ListViews by their "SectionName" metadata, keeping each list's selection
' and top item across the swap. A second pass walks the nested SplitTableLayoutPanel → HeaderPanel
' → ContainerPanel controls and uses the fetched project to set up sorters, spelling and glossary
' lists, and the hearing, participant and generic information panels. DisposeChildControls runs
' before each panel is rebuilt so that the old child controls, fonts and menus are released. The
' scroll positions are restored last, after both passes have changed the lists.
Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because this is an Async Sub, the caller regains control at the first Await and cannot await
    ''' completion. The rest of the method runs after the fetches finish, and every early failure is
    ''' reported only through TimedMessage on Status_Main.
    ''' </summary>
    Public Async Sub RefreshControl(tlp As TableLayoutPanel)
        'This refreshes the content of an object to the current project and section
        BS_checker += 1
        ' The check is on the exact type through GetType, so a Tag holding a subclass of TagData
        ' is rejected as well as a missing Tag.
        If tlp.Tag Is Nothing OrElse tlp.Tag.GetType IsNot GetType(TagData) Then
            TimedMessage(Status_Main, "Failed to Refresh (Invalid TagData)", 10000)
            Exit Sub
        End If
        Dim TagInfo As TagData = tlp.Tag

        ' Both start as Nothing and are declared outside the Try so that the values assigned
        ' inside it can be used by the rest of the method.
        Dim files As List(Of NFile) = Nothing
        Dim project As Project = Nothing
        Try
            ' The file list is fetched first, and a Nothing result stops the refresh before the
            ' project details are requested.
            files = Await FetchProjectFileList(TagInfo.projectId)
            If files Is Nothing Then
                TimedMessage(Status_Main, "Failed to Refresh (FileList unavailable)", 10000)
                Exit Sub
            End If
            project = Await FetchProjectDetails(TagInfo.projectId)
        Catch ex As Exception
            ' An exception from either fetch is caught here, and its message is shown in the
            ' status text instead of being raised further.
            TimedMessage(Status_Main, $"Failed to Refresh ({ex.Message})", 10000)
            Exit Sub
        End Try
        ' Both the section-to-ListView map and the user list are required, because Make_LVI needs
        ' the users and every section lookup goes through lv_list.
        If TagInfo.lv_list Is Nothing OrElse TagInfo.users Is Nothing Then
            TimedMessage(Status_Main, "Failed to Refresh (User List or ListView unavailable)", 10000)
            Exit Sub
        End If
        Dim user_list As List(Of User) = TagInfo.users
        Dim lv_list As Dictionary(Of String, ListView) = If(TagInfo.lv_list, New Dictionary(Of String, ListView))

        'Convert the NFile objects into ListViewItems
        Dim ListItem_List As New Dictionary(Of String, List(Of ListViewItem))
        ' A bucket is created for every ListView key up front. A section that ends up with no
        ' matching files still gets cleared in the repopulate loop instead of keeping its old
        ' items.
        For Each _kvpair In lv_list
            ListItem_List(_kvpair.Key) = New List(Of ListViewItem)
        Next

        ' Files with no "SectionName" entry, or whose section has no ListView, are dropped
        ' silently. For example, with keys {"Exhibits","Notes"}, a file tagged "Exhibits" goes
        ' into the Exhibits bucket and a file tagged "Drafts" goes nowhere.
        For Each file In files
            'Find out which section this file is assigned to and filter the entries
            If file.MetadataDictionary.ContainsKey("SectionName") Then
                ' ToString lets a non-string metadata value still be matched against the ListView
                ' keys by its text.
                Dim SectionName As String = file.MetadataDictionary("SectionName").ToString()
                If lv_list.ContainsKey(SectionName) Then
                    ' Make_LVI may return Nothing, and such a file is skipped rather than added as
                    ' an empty row.
                    Dim ListItem As ListViewItem = Make_LVI(file, (TagInfo.lv_list(SectionName)), user_list)
                    If ListItem IsNot Nothing Then ListItem_List(SectionName).Add(ListItem)
                End If
            End If
        Next

        'Preserve the selected and top items for each ListView
        Dim ItemTops As New Dictionary(Of String, Integer)
        ' ListItem_List has exactly the same keys as lv_list, so this loop visits every section
        ' ListView, including the empty ones.
        For Each _kvpair As KeyValuePair(Of String, List(Of ListViewItem)) In ListItem_List 'Associated with sections that were attempted to populate
            Dim SelectionIndexes As New List(Of Integer)

            ' A key whose ListView entry is Nothing fails the guard below but still reaches
            ' BeginUpdate.
            Dim _lv As ListView = lv_list(_kvpair.Key)
            ' State is captured only when the list currently has items. A list that was empty gets
            ' no ItemTops entry, so the restore step at the end leaves it alone.
            If _lv IsNot Nothing AndAlso _lv.SelectedItems IsNot Nothing AndAlso _lv.Items.Count > 0 Then
                If _lv.SelectedItems.Count > 0 Then
                    For Each _lvi As ListViewItem In _lv.SelectedItems
                        If _lvi Is Nothing Then Continue For
                        Try
                            ' Positions are stored rather than the items, because the items are
                            ' about to be replaced by new ListViewItem objects. Reselection is
                            ' therefore by row number and not by file.
                            SelectionIndexes.Add(_lvi.Index)
                        Catch _Ex As Exception

                        End Try
                    Next
                End If

                If _lv.Items.Count > 0 Then
                    ' TopItem is read only in List and Details views. Other views record 0, and
                    ' the restore step does not set TopItem for them anyway.
                    If (_lv.View = View.List) Or (_lv.View = View.Details) Then
                        ItemTops.Add(_kvpair.Key, _lv.TopItem.Index)
                    Else
                        ItemTops.Add(_kvpair.Key, 0)
                    End If
                End If
            End If

            'Repopulate the list
            _lv.BeginUpdate()
            _lv.Items.Clear()
            If ListItem_List.ContainsKey(_kvpair.Key) Then
                _lv.Items.AddRange(ListItem_List(_kvpair.Key).ToArray())
            End If

            _lv.EndUpdate()

            ' Indexes past the new item count are dropped. For example, if rows 2 and 7 were
            ' selected and the list now has 5 items, only row 2 is selected again.
            If SelectionIndexes.Count > 0 Then
                For Each _index In SelectionIndexes
                    If _index < _lv.Items.Count Then
                        _lv.Items(_index).Selected = True
                    End If
                Next
            End If
        Next

        ' The second pass matches exact control types with GetType Is, so subclasses of these
        ' containers are not entered. ctrl and header are untyped here, so ctrl.controls is
        ' resolved at run time.
        For Each ctrl In tlp.Controls
            If ctrl.GetType Is GetType(SplitTableLayoutPanel) Then
                'Cascade through each of the panels
                For Each header In ctrl.controls
                    If header.GetType Is GetType(HeaderPanel) Then
                        For Each subctrl In CType(header, HeaderPanel).ContainerPanel.Controls
                            If subctrl.GetType Is GetType(ListView) Then
                                Dim _lv As ListView = CType(subctrl, ListView)

                                'Section specific items
                                If CType(_lv.Tag, TagData).SectionClass = "Library" Then
                                    ' A secondary index of -1 means the list sorts on the primary
                                    ' column only. Any other value adds a tie-breaking column.
                                    If CType(_lv.Tag, TagData).lvSortBySecondary = -1 Then
                                        Dim _col As ColumnHeader = _lv.Columns(CType(_lv.Tag, TagData).lvSortByPrimary)
                                        ' Assigning ListViewItemSorter makes the ListView sort its
                                        ' items right away, so the items added in the first pass
                                        ' are reordered here.
                                        _lv.ListViewItemSorter = New ListViewItemComparer(_col.Index, SortOrder.Ascending, CType(_col.Tag, ColumnInfo).Type) 'Sort by the primary
                                    Else
                                        Dim _cPri As ColumnHeader = _lv.Columns(CType(_lv.Tag, TagData).lvSortByPrimary)
                                        Dim _cSub As ColumnHeader = _lv.Columns(CType(_lv.Tag, TagData).lvSortBySecondary)
                                        _lv.ListViewItemSorter = New ListViewItemComparer(_cPri.Index, SortOrder.Ascending, CType(_cPri.Tag, ColumnInfo).Type, _cSub.Index, CType(_cSub.Tag, ColumnInfo).Type) 'Sort by the primary and secondary
                                    End If


                                    _lv.ShowItemToolTips = True
                                ElseIf CType(_lv.Tag, TagData).SectionSubClass = "SpellingList" Then
                                    ' ListView.Clear removes the columns as well as the items, and
                                    ' the list is then refilled only from the project's spelling
                                    ' entries.
                                    _lv.Clear()

                                    If project.metadata IsNot Nothing Then
                                        If project.metadata.SpellingList IsNot Nothing Then
                                            For Each _spelling In project.metadata.SpellingList
                                                Dim _item As New ListViewItem(_spelling.Spelling)
                                                ' Image index 1 marks a confirmed spelling and 0 an
                                                ' unconfirmed one. Both indexes refer to the list's
                                                ' image list, and each item keeps its spelling
                                                ' object in Tag.
                                                If _spelling.Confirmed Then
                                                    _item.ImageIndex = 1
                                                    _item.Tag = _spelling
                                                Else
                                                    _item.ImageIndex = 0
                                                    _item.Tag = _spelling
                                                End If
                                                _lv.Items.Add(_item)
                                            Next
                                        End If
                                    End If
                                ElseIf CType(_lv.Tag, TagData).SectionSubClass = "Glossary" Then
                                    RenderGlossaryWidget(project, _lv)
                                End If
                            ElseIf subctrl.GetType Is GetType(Panel) Then
                                Dim sPan As Panel = CType(subctrl, Panel)

                                'Grab the appropriate info type
                                If CType(sPan.Tag, TagData).SectionClass = "Information" Then
                                    If CType(sPan.Tag, TagData).SectionSubClass = "HearingInfo" Then
                                        ' The panel is rebuilt only when hearing information
                                        ' exists. Otherwise its previous contents stay in place.
                                        If project.metadata IsNot Nothing AndAlso project.metadata.HearingInfo IsNot Nothing Then

                                            'Clear the current object
                                            DisposeChildControls(CType(subctrl, Panel))
                                            CType(subctrl, Panel).Controls.Clear()

                                            Dim _hearingInfo As HearingInformation = project.metadata.HearingInfo

                                            CType(sPan, Panel).Dock = DockStyle.Fill
                                            CType(sPan, Panel).AutoScroll = True

                                            'Populate the objects one by one here
                                            Dim lbl_filenumber As New Label With {
                                            .Name = "lbl_FileNo",
                                            .Dock = DockStyle.Top,
                                            .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                            .ForeColor = Color.Black
                                        }
                                            Dim lbl_description As New Label With {
                                            .Name = "lbl_Desc",
                                            .Dock = DockStyle.Top,
                                            .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Regular),
                                            .ForeColor = Color.Black
                                        }
                                            ' The tree fills whatever space the two top-docked
                                            ' labels leave.
                                            Dim tview_information As New TreeView With {
                                            .Dock = DockStyle.Fill,
                                            .ShowRootLines = True,
                                            .ItemHeight = 18
                                        }

                                            lbl_filenumber.Text = $"File Number: {_hearingInfo.FileNo}"
                                            lbl_filenumber.AutoSize = True
                                            lbl_description.Text = _hearingInfo.Description
                                            lbl_description.AutoSize = True

                                            If _hearingInfo IsNot Nothing Then
                                                'Panel
                                                Dim treenode_sectionPanel As New TreeNode With {
                                                .Text = "Panel",
                                                .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                .ForeColor = Color.Black
                                            }
                                                ' Four top-level nodes are added in the fixed order
                                                ' Panel, Staff, Counsel, Witnesses. A group whose
                                                ' collection is Nothing gets a single italic "None"
                                                ' child, while an empty collection gets no children
                                                ' at all.
                                                tview_information.Nodes.Add(treenode_sectionPanel)

                                                If _hearingInfo.Panel IsNot Nothing Then
                                                    For Each _panelStaff In _hearingInfo.Panel
                                                        Dim treenode_panelMember As New TreeNode With {
                                                        .Text = $"{_panelStaff.Name}, {_panelStaff.Title}",
                                                        .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                                        .ForeColor = Color.Blue
                                                    }
                                                        treenode_sectionPanel.Nodes.Add(treenode_panelMember)
                                                    Next
                                                Else
                                                    Dim treenode_panelMember As New TreeNode With {
                                                    .Text = "None",
                                                    .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)
                                                }
                                                    treenode_sectionPanel.Nodes.Add(treenode_panelMember)
                                                End If

                                                'Staff
                                                Dim treenode_sectionStaff As New TreeNode With {
                                                .Text = "Staff",
                                                .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                .ForeColor = Color.Black
                                            }
                                                tview_information.Nodes.Add(treenode_sectionStaff)

                                                If _hearingInfo.Staff IsNot Nothing Then
                                                    For Each _staff In _hearingInfo.Staff
                                                        Dim treenode_staffMember As New TreeNode With {
                                                        .Text = $"{_staff.Name}, {_staff.Title}",
                                                        .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
                                                        .ForeColor = Color.Blue
                                                    }
                                                        treenode_sectionStaff.Nodes.Add(treenode_staffMember)
                                                    Next
                                                Else
                                                    Dim treenode_staffMember As New TreeNode With {
                                                    .Text = "None",
                                                    .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)
                                                }
                                                    treenode_sectionStaff.Nodes.Add(treenode_staffMember)
                                                End If

                                                'Counsel
                                                Dim treenode_sectionCounsel As New TreeNode With {
                                                .Text = "Counsel",
                                                .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                .ForeColor = Color.Black
                                            }
                                                tview_information.Nodes.Add(treenode_sectionCounsel)

                                                ' Counsel are grouped under one bold node per Party,
                                                ' created the first time that party is seen, so
                                                ' groups appear in first-seen order. For example, A
                                                ' (X), B (Y), C (X) gives X: A, C and Y: B. A
                                                ' Nothing party makes the dictionary lookup throw
                                                ' ArgumentNullException.
                                                Dim counselGroupingNodes As New Dictionary(Of String, TreeNode)

                                                If _hearingInfo.Counsel IsNot Nothing Then
                                                    For Each _counsel In _hearingInfo.Counsel
                                                        Dim partyKey As String = _counsel.Party

                                                        If Not counselGroupingNodes.ContainsKey(partyKey) Then
                                                            counselGroupingNodes(partyKey) = New TreeNode With {
                                                            .Text = partyKey,
                                                            .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Bold),
                                                            .ForeColor = Color.Black
                                                        }
                                                            treenode_sectionCounsel.Nodes.Add(counselGroupingNodes(partyKey))
                                                        End If

                                                        Dim treenode_counselMember As New TreeNode With {
    .Text = $"{_counsel.Name}, {_counsel.Role}",
    .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
    .ForeColor = Color.Blue
}
                                                        ' Each counsel member is added under the group node
                                                        ' for its own party, whether that node was just
                                                        ' created or already existed.
                                                        counselGroupingNodes(partyKey).Nodes.Add(treenode_counselMember)
                                                    Next
                                                Else
                                                    Dim treenode_counselMember As New TreeNode With {
    .Text = "None",
    .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)
}
                                                    treenode_sectionCounsel.Nodes.Add(treenode_counselMember)
                                                End If

                                                'Witnesses
                                                Dim treenode_sectionWitness As New TreeNode With {
                                                .Text = "Witnesses",
                                                .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                                .ForeColor = Color.Black
                                            }
                                                tview_information.Nodes.Add(treenode_sectionWitness)

                                                ' Witnesses follow the same grouping by Party as
                                                ' counsel, with a separate dictionary, so a party
                                                ' name that appears in both sections gets one node
                                                ' under each.
                                                Dim witnessGroupingNodes As New Dictionary(Of String, TreeNode)

                                                If _hearingInfo.Witnesses IsNot Nothing Then
                                                    For Each _witness In _hearingInfo.Witnesses
                                                        Dim partyKey As String = _witness.Party

                                                        If Not witnessGroupingNodes.ContainsKey(partyKey) Then
                                                            witnessGroupingNodes(partyKey) = New TreeNode With {
                                                            .Text = partyKey,
                                                            .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Bold),
                                                            .ForeColor = Color.Black
                                                        }
                                                            treenode_sectionWitness.Nodes.Add(witnessGroupingNodes(partyKey))
                                                        End If

                                                        Dim treenode_witnessMember As New TreeNode With {
    .Text = $"{_witness.Name}, {_witness.Description}",
    .NodeFont = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular),
    .ForeColor = Color.Blue
}
                                                        witnessGroupingNodes(partyKey).Nodes.Add(treenode_witnessMember)
                                                    Next
                                                Else
                                                    Dim treenode_witnessMember As New TreeNode With {
    .Text = "None",
    .NodeFont = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Italic)
}
                                                    treenode_sectionWitness.Nodes.Add(treenode_witnessMember)
                                                End If
                                            End If

                                            'Add info to the object
                                            AddHandler tview_information.MouseClick, AddressOf HearingInfo_MouseClick
                                            AddHandler lbl_description.MouseClick, AddressOf HearingInfo_MouseClick
                                            AddHandler lbl_filenumber.MouseClick, AddressOf HearingInfo_MouseClick

                                            ' WinForms docks controls in reverse order of
                                            ' addition. The last-added file number label sits at
                                            ' the very top, the description goes below it, and the
                                            ' tree, added first, fills the remainder.
                                            CType(sPan, Panel).Controls.Add(tview_information)
                                            CType(sPan, Panel).Controls.Add(lbl_description)
                                            CType(sPan, Panel).Controls.Add(lbl_filenumber)

                                            ' The panel's tag is replaced through EditTagData so
                                            ' that its "CatchAll" entry holds the hearing
                                            ' information now shown.
                                            CType(sPan, Panel).Tag = EditTagData(CType(subctrl, Panel).Tag, "CatchAll", _hearingInfo)
                                        End If
                                    ElseIf CType(sPan.Tag, TagData).SectionSubClass = "Participants" Then
                                        If project.metadata IsNot Nothing Then
                                            CType(subctrl, Panel).Dock = DockStyle.Fill
                                            CType(subctrl, Panel).AutoScroll = True

                                            ' Clear existing controls
                                            DisposeChildControls(CType(subctrl, Panel))
                                            CType(subctrl, Panel).Controls.Clear()

                                            Dim participants As List(Of Participant) = project.metadata.Participants
                                            ' A Nothing or empty participant list shows a gray
                                            ' placeholder label. That label still gets the click
                                            ' handler, so the panel's click behavior works with no
                                            ' data.
                                            If participants Is Nothing OrElse participants.Count = 0 Then
                                                Dim lbl_NoData As New Label With {
    .Text = "(No participants)",
    .Font = New Font(DefaultListViewFont.FontFamily, 9, FontStyle.Italic),
    .ForeColor = Color.Gray,
    .Dock = DockStyle.Top,
    .AutoSize = True,
    .Padding = New Padding(4)
}
                                                AddHandler lbl_NoData.MouseClick, AddressOf Participants_MouseClick
                                                CType(subctrl, Panel).Controls.Add(lbl_NoData)
                                            Else
                                                ' Create a FlowLayoutPanel to hold categories
                                                Dim categoryContainer As New FlowLayoutPanel With {
    .Dock = DockStyle.Fill,
    .FlowDirection = FlowDirection.TopDown,
    .WrapContents = False,
    .AutoScroll = True,
    .Padding = New Padding(4)
}
                                                AddHandler categoryContainer.MouseClick, AddressOf Participants_MouseClick

                                                ' Group participants by Category
                                                Dim categoryOrder As List(Of String) = project.metadata.ParticipantLayout.CategoryOrder
                                                ' GroupBy keeps groups in the order each category
                                                ' first appears. ToDictionary then throws
                                                ' ArgumentNullException if any participant's
                                                ' Category is Nothing.
                                                Dim groupedData As Dictionary(Of String, List(Of Participant)) =
                                                participants.GroupBy(Function(p) p.Category).ToDictionary(Function(g) g.Key, Function(g) g.ToList)

                                                ' This set matches names exactly, as groupedData
                                                ' lookups do, so groups whose names differ only in
                                                ' case are each rendered.
                                                Dim renderedCategories As New HashSet(Of String)()

                                                ' First, render preferred order
                                                For Each category As String In categoryOrder
                                                    If groupedData.ContainsKey(category) AndAlso Not renderedCategories.Contains(category) Then
                                                        RenderCategory(categoryContainer, category, groupedData(category))
                                                        renderedCategories.Add(category)
                                                    End If
                                                Next

                                                ' Then, render any categories not listed in CategoryOrder
                                                For Each kvp In groupedData
                                                    If Not renderedCategories.Contains(kvp.Key) Then
                                                        RenderCategory(categoryContainer, kvp.Key, kvp.Value)
                                                        renderedCategories.Add(kvp.Key)
                                                    End If
                                                Next

                                                ' Finally, add the container to the panel
                                                CType(subctrl, Panel).Controls.Add(categoryContainer)

                                                ' The participants list is stored in the tag only
                                                ' when it is non-empty. The placeholder branch
                                                ' leaves the earlier tag value unchanged.
                                                CType(subctrl, Panel).Tag = EditTagData(CType(subctrl, Panel).Tag, "ParticipantInfo", participants)
                                            End If
                                        End If
                                    ElseIf CType(sPan.Tag, TagData).SectionSubClass = "GenericInfo" Then
                                        If project.metadata Is Nothing OrElse project.metadata.GenericInfo Is Nothing Then
                                            ' Continue For moves on to the next container child,
                                            ' so missing generic information leaves the panel's
                                            ' previous contents as they were.
                                            Continue For
                                        End If

                                        'Clear the current object
                                        DisposeChildControls(CType(subctrl, Panel))
                                        CType(subctrl, Panel).Controls.Clear()

                                        ' The value is treated as RTF text. If it is not valid
                                        ' RTF, setting Rtf below throws ArgumentException.
                                        Dim _info As String = CType(project.metadata.GenericInfo, String)

                                        'Populate the objects one by one here
                                        CType(sPan, Panel).Dock = DockStyle.Fill
                                        CType(sPan, Panel).AutoScroll = True

                                        Dim rtb_generic As New RichTextBox With {
                                        .Name = "rtb_Info",
                                        .Dock = DockStyle.Fill,
                                        .Font = New Font(DefaultListViewFont.FontFamily, 11, FontStyle.Bold),
                                        .ForeColor = Color.Black
                                    }
                                        ' ReadOnly keeps the displayed information from being
                                        ' edited in place, and MouseUp is wired for
                                        ' GenericInfo_MouseUp.
                                        rtb_generic.ReadOnly = True
                                        rtb_generic.Rtf = _info
                                        With rtb_generic
                                            CType(subctrl, Panel).Controls.Add(rtb_generic)
                                            AddHandler rtb_generic.MouseUp, AddressOf GenericInfo_MouseUp
                                        End With

                                        ' The raw RTF string is kept in the panel's tag under
                                        ' "CatchAll", alongside the rendered box.
                                        CType(subctrl, Panel).Tag = EditTagData(CType(subctrl, Panel).Tag, "CatchAll", _info)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next

        'Restore the selected and top items for each ListView
        For Each _kvpair As KeyValuePair(Of String, List(Of ListViewItem)) In ListItem_List
            If Not lv_list.ContainsKey(_kvpair.Key) Then
                Continue For
            End If

            Dim _lv As ListView = lv_list(_kvpair.Key)

            If ItemTops.ContainsKey(_kvpair.Key) Then
                Try
                    ' The saved top index is used only if it still falls inside the new list. For
                    ' example, a saved top of 40 in a list that now has 30 items is skipped,
                    ' leaving the default scroll position.
                    If Not ((_lv.Items.Count > 0) AndAlso
                  (ItemTops(_kvpair.Key) >= 0) AndAlso
                  (ItemTops(_kvpair.Key) < _lv.Items.Count)) Then Continue For
                    If (_lv.View = View.List) Or (_lv.View = View.Details) Then
                        _lv.TopItem = _lv.Items(ItemTops(_kvpair.Key))
                    End If
                Catch _Ex As ArgumentOutOfRangeException
                    ' If the ListView still rejects the index, the code falls back to scrolling to
                    ' the last item.
                    If _lv.Items.Count > 0 Then _lv.EnsureVisible(_lv.Items.Count - 1)
                End Try
            End If
        Next
    End Sub

    ' Disposes the controls inside host, with their own controls and the fonts and context menus
    ' that they own. A font that a control only inherits from host is left alone.
    Private Sub DisposeChildControls(host As Control)
        ' ToList takes a snapshot, because disposing a control removes it from host.Controls and
        ' would otherwise change the collection during the loop. The recursion releases the
        ' deepest controls first.
        For Each _old As Control In host.Controls.Cast(Of Control)().ToList()
            DisposeChildControls(_old)
            ' The font and menu are read before Dispose, since they can no longer be reached
            ' through the control afterwards.
            Dim _font As Font = _old.Font
            Dim _menu As ContextMenuStrip = _old.ContextMenuStrip
            _old.Dispose()
            If _menu IsNot Nothing Then _menu.Dispose()
            ' A control without its own font reports the parent's font, so comparing with
            ' host.Font skips inherited fonts, and the shared DefaultListViewFont is never
            ' disposed.
            If _font IsNot host.Font AndAlso _font IsNot DefaultListViewFont Then _font.Dispose()
        Next
    End Sub
End Class
End Namespace
