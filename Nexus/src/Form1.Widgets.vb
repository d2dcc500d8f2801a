' Builds the widget grid of the project view from a row-and-cell layout description, and fills
' each cell with a list view or an information panel. CreateLayout walks the layout and wraps each
' cell in a HeaderPanel. It then asks AddControl for the inner control that the cell's class and
' subclass select. Context travels as TagData values kept in Tag properties: each step passes the
' data through EditTagData to add the table, section and control, then stores the result on the
' new control. Handlers later recover that context by climbing Parent chains with
' TryFindWidgetPanel or TryFindTagData. RenderParticipantsWidget rebuilds a participants panel
' from project metadata, and GenericInfo_MouseUp offers the right-click menu of a generic
' information panel.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.WebRequestMethods
Imports System.Resources
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows.Forms.Design
Imports File = System.IO.File

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Climbs from start through its Parent chain and returns True at the first Panel whose Tag is
    ''' a TagData, setting both ByRef outputs. The walk checks start itself first, so a widget panel
    ''' passed in directly is found at once, and a label nested inside it reaches the panel through
    ''' Parent. When nothing matches, the function returns False and leaves the outputs as they were
    ''' passed in.
    ''' </summary>
    Private Function TryFindWidgetPanel(start As Control, ByRef widgetPanel As Panel, ByRef td As TagData) As Boolean
        Dim ctl As Control = start
        Do While ctl IsNot Nothing
            ' Tagged controls that are not Panels are passed over here, which is how this differs
            ' from TryFindTagData.
            If TypeOf ctl Is Panel AndAlso ctl.Tag IsNot Nothing Then
                If TypeOf ctl.Tag Is TagData Then
                    widgetPanel = CType(ctl, Panel)
                    td = CType(ctl.Tag, TagData)
                    Return True
                End If
            End If
            ctl = ctl.Parent
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Uses the same upward walk as TryFindWidgetPanel but accepts any control type. It therefore
    ''' stops at the nearest tagged control, which may be a ListView or a HeaderPanel rather than a
    ''' panel.
    ''' </summary>
    Private Function TryFindTagData(start As Control, ByRef td As TagData) As Boolean
        Dim ctl As Control = start
        Do While ctl IsNot Nothing
            If ctl.Tag IsNot Nothing Then
                If TypeOf ctl.Tag Is TagData Then
                    td = CType(ctl.Tag, TagData)
                    Return True
                End If
            End If
            ctl = ctl.Parent
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Lets any control inside a participants widget trigger a redraw of the whole widget. Nothing
    ''' happens when no tagged panel lies above start. The new TagData only fills the ByRef argument
    ''' and is overwritten on success.
    ''' </summary>
    Private Sub RefreshParticipantsPanel(start As Control)
        Dim widgetPanel As Panel = Nothing
        Dim td As New TagData()

        If TryFindWidgetPanel(start, widgetPanel, td) Then
            RenderParticipantsWidget(widgetPanel)
        End If
    End Sub

    ''' <summary>
    ''' Clears the panel and rebuilds its contents from proj.metadata.Participants. p.Tag must be a
    ''' TagData that carries a project, because the cast and the member access rely on it. With no
    ''' metadata the method returns before touching the panel, so the old contents stay visible.
    ''' </summary>
    Private Sub RenderParticipantsWidget(p As Panel)
        Dim proj As Project = (CType(p.Tag, TagData)).project

        If proj.metadata Is Nothing Then Return

        ' The early return above comes before SuspendLayout, so every suspend here is matched by
        ' the ResumeLayout(True) at the end, and clearing and re-adding happen in one layout pass.
        p.SuspendLayout()
        p.Dock = DockStyle.Fill
        p.AutoScroll = True
        p.Controls.Clear()

        Dim people As List(Of Participant) = proj.metadata.Participants
        ' A missing or empty participant list shows a gray italic placeholder instead of an empty
        ' flow panel.
        If people Is Nothing OrElse people.Count = 0 Then
            Dim lbl As New Label With {
                .Text = "(No participants)",
                .Font = New Font(DefaultListViewFont.FontFamily, 9, FontStyle.Italic),
                .ForeColor = Color.Gray,
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .Padding = New Padding(4)
            }
            p.Controls.Add(lbl)
        Else
            ' TopDown with WrapContents off stacks the categories in one vertical column.
            ' AutoScroll lets a long list scroll inside the widget.
            Dim layoutRoot As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.TopDown,
                .WrapContents = False
            }
            layoutRoot.AutoScroll = True
            layoutRoot.Padding = New Padding(4)

            Dim root As FlowLayoutPanel = layoutRoot

            ' ParticipantLayout is read without a Nothing check, so the metadata must carry a
            ' layout whenever it has participants.
            Dim categoryOrder As List(Of String) = proj.metadata.ParticipantLayout.CategoryOrder

            ' Keys are the results of NormalizeCategory, so participants whose raw categories
            ' normalize alike share one bucket. The dictionary uses its default case-sensitive
            ' comparer, so the names in categoryOrder must match the normalized keys exactly to be
            ' found.
            Dim groups As Dictionary(Of String, List(Of Participant)) =
                people.GroupBy(Function(pg) NormalizeCategory(pg.Category)) _
                      .ToDictionary(Function(g) g.Key, Function(g) g.ToList())

            ' seen keeps a category from being rendered twice, whether the order list repeats a
            ' name or the second pass meets a category the first pass already placed. Example:
            ' order ["Staff","Guests"] with groups Guests, Staff and Other renders Staff, then
            ' Guests, then Other.
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Order names that have no participants are simply skipped, so the configured order
            ' may list categories that are currently empty.
            For Each catName As String In categoryOrder
                If groups.ContainsKey(catName) AndAlso Not seen.Contains(catName) Then
                    RenderCategory(root, catName, groups(catName))
                    seen.Add(catName)
                End If
            Next

            ' The second pass appends every category missing from the configured order, in the
            ' order the dictionary yields them, so no participant is dropped for lacking an order
            ' entry.
            For Each kvp In groups
                If Not seen.Contains(kvp.Key) Then
                    RenderCategory(root, kvp.Key, kvp.Value)
                    seen.Add(kvp.Key)
                End If
            Next

            p.Controls.Add(root)

            ' Stores the list just rendered under ParticipantInfo and assigns the value returned
            ' by EditTagData back to Tag. Code that later reads the panel's tag sees the same
            ' participants that are on screen.
            p.Tag = EditTagData(p.Tag, "ParticipantInfo", people)
        End If

        p.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Handles mouse-up on a generic information panel, or on a RichTextBox placed directly inside
    ''' one. On a right click it builds a context menu whose Tag holds a TagData taken from the
    ''' panel's tag, so EditGenericInfo_Click can read the section and project context. Only Admin
    ''' and Manager roles get the edit item. Every role gets the copy item.
    ''' </summary>
    Private Sub GenericInfo_MouseUp(sender As Object, e As MouseEventArgs)
        Dim ParentPanel As Panel = Nothing

        'get the panel that holds this project info
        Dim senderType As Type = sender.GetType
        ' These comparisons test exact types, so subclasses of RichTextBox or Panel do not match.
        ' A RichTextBox whose parent is not exactly a Panel also leaves ParentPanel as Nothing.
        If senderType = GetType(RichTextBox) Then
            Dim senderRtb As RichTextBox = sender
            If senderRtb.Parent.GetType = GetType(Panel) Then ParentPanel = senderRtb.Parent
        ElseIf senderType = GetType(Panel) Then
            ParentPanel = sender
        End If

        'need to get the RTB (should check for "PFG attributes pannel before looking for RTB)
        For Each ctl As Control In ParentPanel.Controls
            If ctl.GetType Is GetType(RichTextBox) Then
                Dim rtb As RichTextBox = ctl
            End If
        Next

        'spawn context menu
        If e.Button = MouseButtons.Right Then
            If ParentPanel IsNot Nothing Then
                Dim GenericInfoMenu As New ContextMenuStrip
                Dim ins As String = ""

                ' CatchAll holds the panel's content text, which the copy item places on the
                ' clipboard as RTF. When it is missing, the panel's tag is first given an empty
                ' CatchAll, so both branches build the menu tag from a tag that has a value.
                If CType(ParentPanel.Tag, TagData).CatchAll IsNot Nothing Then
                    ins = CType(ParentPanel.Tag, TagData).CatchAll
                    ' Only the fields listed here are set on the menu's TagData. Any other TagData
                    ' field stays at its default, so a handler that reads the menu tag cannot rely
                    ' on other fields.
                    GenericInfoMenu.Tag = New TagData With {.CatchAll = ins,
                                                            .tlp = CType(ParentPanel.Tag, TagData).tlp,
                                                            .project = CType(ParentPanel.Tag, TagData).project,
                                                            .projectId = CType(ParentPanel.Tag, TagData).projectId,
                                                            .SectionName = CType(ParentPanel.Tag, TagData).SectionName,
                                                            .users = CType(ParentPanel.Tag, TagData).users,
                                                            .SectionClass = CType(ParentPanel.Tag, TagData).SectionClass,
                                                            .SectionSubClass = CType(ParentPanel.Tag, TagData).SectionSubClass}
                Else
                    ParentPanel.Tag = EditTagData(ParentPanel.Tag, "CatchAll", ins)
                    GenericInfoMenu.Tag = New TagData With {.CatchAll = ins,
                                                            .tlp = CType(ParentPanel.Tag, TagData).tlp,
                                                            .project = CType(ParentPanel.Tag, TagData).project,
                                                            .projectId = CType(ParentPanel.Tag, TagData).projectId,
                                                            .SectionName = CType(ParentPanel.Tag, TagData).SectionName,
                                                            .users = CType(ParentPanel.Tag, TagData).users,
                                                            .SectionClass = CType(ParentPanel.Tag, TagData).SectionClass,
                                                            .SectionSubClass = CType(ParentPanel.Tag, TagData).SectionSubClass}
                End If

                ' The separator is added only together with the edit item, so users with other
                ' roles see the copy item alone.
                If MyRole = Roles.Admin OrElse MyRole = Roles.Manager Then
                    Dim edititem As New ToolStripMenuItem("Edit Information")
                    AddHandler edititem.Click, AddressOf EditGenericInfo_Click
                    GenericInfoMenu.Items.Add(edititem)
                    GenericInfoMenu.Items.Add(New ToolStripSeparator)
                End If
                Dim copyItem As New ToolStripMenuItem("Copy To Clipboard")
                ' The lambda captures ins as it stood when the menu was built. An empty string
                ' skips the call, since Clipboard.SetText rejects empty text with an exception.
                AddHandler copyItem.Click, Sub()
                                               If ins <> "" Then Clipboard.SetText(ins, TextDataFormat.Rtf)
                                           End Sub
                GenericInfoMenu.Items.Add(copyItem)
                ' Cursor.Position is in screen coordinates, which is what
                ' ContextMenuStrip.Show(Point) expects.
                GenericInfoMenu.Show(Cursor.Position)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the outer one-column table with one row per layout row. Each row holds a nested
    ''' one-row table with one column per cell. lvl receives every ListView that a cell produces,
    ''' keyed by section name. td carries forward from cell to cell, so fields that one cell's
    ''' control adds, such as its ListView, remain in later cells' tags unless overwritten. The
    ''' returned table's Tag is the td of the last cell.
    ''' </summary>
    Public Function CreateLayout(l As CLE_Root, data As TagData, ByRef lvl As Dictionary(Of String, ListView)) As SplitTableLayoutPanel
        Dim td As TagData = data

        Dim tlp As New SplitTableLayoutPanel With {
                        .Name = "Main_TLP",
                        .Dock = DockStyle.Fill,
                        .AutoSize = True,
                        .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
                        .ColumnCount = 1,
                        .RowCount = l.Rows.Count
                    }

        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        For i = 0 To l.Rows.Count - 1
            ' Every row starts at a fixed 150 pixels. A cell with WidthPct 100 later switches its
            ' row to AutoSize so that it grows with its content.
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 150.0F))

            Dim row = l.Rows(i)
            Dim row_tlp As New SplitTableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 1, .ColumnCount = row.cells.Count}

            For j As Integer = 0 To row.cells.Count - 1
                Dim cell = row.cells(j)
                ' Width rules: 0 gives an equal share, so three such cells get 33.33 percent each.
                ' 100 fills the row and makes the row auto-size. Any other value is used directly
                ' as the column percentage.
                If cell.WidthPct = 0 Then
                    row_tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / row.cells.Count))
                ElseIf cell.WidthPct = 100 Then
                    row_tlp.AutoSize = True
                    row_tlp.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
                    tlp.RowStyles(i).SizeType = SizeType.AutoSize
                    row_tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                Else
                    row_tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, cell.WidthPct))
                End If

                ' Adding is allowed only in Library cells: Admin and Manager may add to any
                ' subclass, User only to Document and Generic, and all other roles never.
                Dim cell_canAdd As Boolean = False
                If cell.class = "Library" Then
                    If MyRole = Roles.Admin Or MyRole = Roles.Manager Then cell_canAdd = True
                    If MyRole = Roles.User And (cell.subclass = "Document" Or cell.subclass = "Generic") Then cell_canAdd = True
                End If

                Dim cell_canRemove As Boolean = False
                If cell.class = "Library" Then
                    If MyRole = Roles.Admin Or MyRole = Roles.Manager Then cell_canRemove = True
                    If MyRole = Roles.User And (cell.subclass = "Document" Or cell.subclass = "Generic") Then cell_canRemove = True
                End If
                cell_canRemove = False 'force this cell_canRemove off

                ' Every header panel routes its upload button to the same hp_UploadButtonClick
                ' handler, which has to tell cells apart from the sender's context.
                Dim hp As New HeaderPanel(cell.title, cell_canAdd, cell_canRemove) With {.Dock = DockStyle.Fill}
                AddHandler hp.UploadButtonClick, AddressOf hp_UploadButtonClick
                ' These four fields must be set before AddControl, because AddControl chooses and
                ' names its control from SectionClass, SectionSubClass and SectionName.
                td = EditTagData(td, "tlp", tlp)
                td = EditTagData(td, "SectionClass", cell.class)
                td = EditTagData(td, "SectionSubClass", cell.subclass)
                td = EditTagData(td, "SectionName", cell.title)
                Dim c As Control = AddControl(td)
                If c IsNot Nothing Then
                    ' Adopts the control's own tag, which for list views also holds the ListView
                    ' reference and sort settings, so that the header panel's tag matches its
                    ' inner control.
                    td = CType(c.Tag, TagData)

                    If c.GetType Is GetType(ListView) Then
                        ' Both Library and List cells yield ListViews. Dictionary.Add throws on a
                        ' duplicate key, so the titles of list-view cells within one layout must
                        ' be unique.
                        lvl.Add(td.SectionName, c)
                        td = EditTagData(td, "ListView", c)
                    End If
                    hp.ContainerPanel.Controls.Add(c)
                End If

                ' The header panel goes in column j of the row's single row. The nested table's
                ' column styles were added in the same order, so widths line up with cells.
                row_tlp.Controls.Add(hp, j, 0)
                hp.Tag = td
            Next
            tlp.Controls.Add(row_tlp, 0, i)
        Next
        tlp.Tag = td
        Return tlp
    End Function

    ''' <summary>
    ''' Creates a cell's inner control from td.SectionClass and td.SectionSubClass. Library gives a
    ''' details ListView with typed columns and owner drawing, List gives a plain ListView, and
    ''' Information gives a white scrolling Panel with a subclass-specific click handler. An unknown
    ''' class, or an unknown Information subclass, returns Nothing, and the caller then leaves the
    ''' header panel empty. An unknown Library subclass still returns a ListView, but with no
    ''' columns.
    ''' </summary>
    Public Function AddControl(td As TagData) As Control
        Dim ctl As Control = Nothing
        Select Case td.SectionClass
            Case "Library"
                Dim lv As New ListView With {
                        .Name = td.SectionName,
                        .Font = New Font(DefaultListViewFont.FontFamily, 12, FontStyle.Regular),
                        .Dock = DockStyle.Fill,
                        .View = Windows.Forms.View.Details,
                        .FullRowSelect = True,
                        .SmallImageList = smallicons,
                        .AllowDrop = True,
                        .Tag = td
                    }
                ' Replaces the tag with one that also references lv itself, so a handler holding
                ' only the list's tag can reach the control.
                lv.Tag = EditTagData(td, "ListView", lv)

                AddHandler lv.MouseUp, AddressOf listView_MouseClick

                Select Case td.SectionSubClass
                    Case "AudioVideo"
                        ' Each ColumnInfo carries a fixed index and a value type for
                        ' ListViewItemComparer. When Assigned To is left out for other roles,
                        ' Duration sits in position 1 but still carries index 2, so sorting
                        ' goes by the clicked column's position.
                        lv.Columns.Add(New ColumnHeader With {.Name = "Filename", .Text = "File Name", .Width = 300, .Tag = New ColumnInfo(0, ListViewItemComparer.ValueType.StringValue)})
                        If MyRole = Roles.Manager Or MyRole = Roles.Admin Then
                            lv.Columns.Add(New ColumnHeader With {.Name = "AssignedTo", .Text = "Assigned To", .Width = 125, .Tag = New ColumnInfo(1, ListViewItemComparer.ValueType.StringValue)})
                        End If
                        lv.Columns.Add(New ColumnHeader With {.Name = "Duration", .Text = "Duration", .Width = 75, .Tag = New ColumnInfo(2, ListViewItemComparer.ValueType.TimeSpanValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "Language", .Text = "Language", .Width = 75, .Tag = New ColumnInfo(3, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "Classification", .Text = "Classification", .Width = 125, .Tag = New ColumnInfo(4, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "Notes", .Text = "Notes", .Width = 250, .Tag = New ColumnInfo(5, ListViewItemComparer.ValueType.StringValue)})

                        Dim tagItem As TagData = lv.Tag
                        ' The sort fields hold column positions. AudioVideo, Document and Generic
                        ' sort by File Name with the secondary set to -1, while Documentation
                        ' sorts by Type with File Name as the secondary.
                        tagItem.lvSortByPrimary = 0
                        tagItem.lvSortBySecondary = -1
                        lv.Tag = tagItem

                        ' OwnerDraw must be on for the DrawItem and DrawColumnHeader handlers
                        ' attached below to be raised.
                        lv.OwnerDraw = True

                    Case "Document"
                        lv.Columns.Add(New ColumnHeader With {.Name = "Filename", .Text = "File Name", .Width = 250, .Tag = New ColumnInfo(0, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "Comments", .Text = "Comments", .Width = 400, .Tag = New ColumnInfo(1, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "ModifiedBy", .Text = "Modified By", .Width = 125, .Tag = New ColumnInfo(2, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "ModifiedAt", .Text = "Modified", .Width = 175, .Tag = New ColumnInfo(3, ListViewItemComparer.ValueType.DateValue)})

                        Dim tagItem As TagData = lv.Tag
                        tagItem.lvSortByPrimary = 0
                        tagItem.lvSortBySecondary = -1
                        lv.Tag = tagItem

                        lv.OwnerDraw = True

                    Case "Documentation"
                        lv.Columns.Add(New ColumnHeader With {.Name = "Filename", .Text = "File Name", .Width = 250, .Tag = New ColumnInfo(0, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "DocumentType", .Text = "Type", .Width = 75, .Tag = New ColumnInfo(1, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "Description", .Text = "Description", .Width = 325, .Tag = New ColumnInfo(2, ListViewItemComparer.ValueType.StringValue)})

                        Dim tagItem As TagData = lv.Tag
                        tagItem.lvSortByPrimary = 1
                        tagItem.lvSortBySecondary = 0
                        lv.Tag = tagItem

                        lv.OwnerDraw = True

                    Case "Generic"
                        lv.Columns.Add(New ColumnHeader With {.Name = "Filename", .Text = "File Name", .Width = 250, .Tag = New ColumnInfo(0, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "Description", .Text = "Description", .Width = 250, .Tag = New ColumnInfo(1, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "ModifiedBy", .Text = "Modified By", .Width = 125, .Tag = New ColumnInfo(2, ListViewItemComparer.ValueType.StringValue)})
                        lv.Columns.Add(New ColumnHeader With {.Name = "ModifiedAt", .Text = "Modified", .Width = 175, .Tag = New ColumnInfo(3, ListViewItemComparer.ValueType.DateValue)})

                        Dim tagItem As TagData = lv.Tag
                        tagItem.lvSortByPrimary = 0
                        tagItem.lvSortBySecondary = -1
                        lv.Tag = tagItem

                        lv.OwnerDraw = True

                End Select

                AddHandler lv.DragEnter, AddressOf listView_DragEnter
                AddHandler lv.DragOver, AddressOf listView_DragOver
                AddHandler lv.DragDrop, AddressOf listView_DragDrop
                AddHandler lv.ItemActivate, AddressOf ListView_ItemActivate

                ' Stripes the rows, with DrawDefault letting the system paint each item once its
                ' back color is set. When an item's tag holds a Color in CatchAll, odd rows use
                ' that color and even rows use it darkened by 10 percent. For example,
                ' (200,100,50) gives even rows of about (180,90,45). Items without such a tag
                ' alternate between gray 220 on odd rows and white on even rows. A CatchAll that
                ' is not a Color leaves the item's colors untouched. Colors are assigned only when
                ' they differ, so repeated paints do not reassign the same color.
                AddHandler lv.DrawItem, Sub(lvasender As Object, lvae As DrawListViewItemEventArgs)
                                            lvae.DrawDefault = True
                                            Dim i As ListViewItem = lvae.Item
                                            If i.Tag IsNot Nothing AndAlso
                                                CType(i.Tag, TagData).CatchAll IsNot Nothing Then

                                                If CType(i.Tag, TagData).CatchAll.GetType Is GetType(System.Drawing.Color) Then
                                                    If lvae.ItemIndex Mod 2 = 1 Then
                                                        If i.BackColor <> CType(i.Tag, TagData).CatchAll Then i.BackColor = CType(i.Tag, TagData).CatchAll
                                                        i.UseItemStyleForSubItems = True
                                                    ElseIf i.BackColor <> DarkenColor(CType(i.Tag, TagData).CatchAll, 0.1F) Then
                                                        i.BackColor = DarkenColor(CType(i.Tag, TagData).CatchAll, 0.1F)
                                                        i.UseItemStyleForSubItems = True
                                                    End If
                                                End If
                                            Else
                                                If lvae.ItemIndex Mod 2 = 1 Then
                                                    If lvae.Item.BackColor <> Color.FromArgb(220, 220, 220) Then lvae.Item.BackColor = Color.FromArgb(220, 220, 220)
                                                    lvae.Item.UseItemStyleForSubItems = True
                                                ElseIf lvae.Item.BackColor <> Color.FromArgb(255, 255, 255) Then
                                                    lvae.Item.BackColor = Color.FromArgb(255, 255, 255)
                                                    lvae.Item.UseItemStyleForSubItems = True
                                                End If
                                            End If
                                        End Sub
                ' Paints each header as a slate-gray block with bold black 12-point text inside
                ' the header bounds. The font and brushes are created and disposed on every header
                ' paint.
                AddHandler lv.DrawColumnHeader, Sub(lvbsender As Object, lvbe As DrawListViewColumnHeaderEventArgs)
                                                    Using headerFont As New Font(DefaultListViewFont.FontFamily, 12, FontStyle.Bold)
                                                        Using BackBrush As New SolidBrush(Color.LightSlateGray)
                                                            Using ForeBrush As New SolidBrush(Color.Black)
                                                                lvbe.DrawBackground()
                                                                lvbe.Graphics.FillRectangle(BackBrush, lvbe.Bounds)
                                                                lvbe.Graphics.DrawString(lvbe.Header.Text, headerFont, ForeBrush, lvbe.Bounds)
                                                            End Using
                                                        End Using
                                                    End Using
                                                End Sub

                ctl = lv

            ' List cells get a ListView with no columns and no View set. SpellingList uses small
            ' icons backed by YesNoMaybe for all three image lists, and Glossary uses the List
            ' view at 10 points with no header. Any other subclass keeps the ListView defaults.
            Case "List"
                Dim lv As New ListView With {
                        .Name = td.SectionName,
                        .Font = New Font(DefaultListViewFont.FontFamily, 12, FontStyle.Regular),
                        .Dock = DockStyle.Fill,
                        .FullRowSelect = True,
                        .AllowDrop = True,
                        .Tag = td
                    }

                lv.Tag = EditTagData(td, "ListView", lv)

                Select Case td.SectionSubClass
                    Case "SpellingList"
                        AddHandler lv.MouseUp, AddressOf List_listView_MouseClick
                        lv.SmallImageList = YesNoMaybe
                        lv.LargeImageList = YesNoMaybe
                        lv.StateImageList = YesNoMaybe
                        lv.View = Windows.Forms.View.SmallIcon
                        lv.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
                        Dim tagItem As TagData = lv.Tag
                        tagItem.lvSortByPrimary = 0
                        lv.Tag = tagItem

                    Case "Glossary"
                        lv.Font = New Font(DefaultListViewFont.FontFamily, 10, FontStyle.Regular)
                        lv.View = Windows.Forms.View.List
                        lv.HeaderStyle = ColumnHeaderStyle.None
                        lv.FullRowSelect = True
                        lv.Columns.Clear()

                End Select
                ctl = lv

            ' All three Information subclasses get the same empty white scrolling panel and differ
            ' only in their mouse handler. HearingInfo and Participants use MouseClick, while
            ' GenericInfo uses MouseUp. The Participants panel carries a TagData, so
            ' TryFindWidgetPanel and RenderParticipantsWidget can find and fill it.
            Case "Information"
                Select Case td.SectionSubClass
                    Case "HearingInfo"
                        Dim rtb As New Panel With {.Dock = DockStyle.Fill}
                        rtb.AutoScroll = True
                        rtb.BackColor = Color.White
                        AddHandler rtb.MouseClick, AddressOf HearingInfo_MouseClick
                        rtb.Tag = td
                        ctl = rtb

                    Case "Participants"
                        Dim pp As New Panel With {.Dock = DockStyle.Fill}
                        pp.AutoScroll = True
                        pp.BackColor = Color.White
                        AddHandler pp.MouseClick, AddressOf Participants_MouseClick
                        pp.Tag = td
                        ctl = pp

                    Case "GenericInfo"
                        Dim info As New Panel With {.Dock = DockStyle.Fill}
                        info.AutoScroll = True
                        info.BackColor = Color.White
                        AddHandler info.MouseUp, AddressOf GenericInfo_MouseUp
                        info.Tag = td
                        ctl = info

                End Select
        End Select

        Return ctl
    End Function

    ''' <summary>
    ''' Scales each color channel by 1 minus the clamped amount and keeps alpha. For example, 200 at
    ''' 0.1 becomes 180. CInt rounds to the nearest integer rather than truncating, and with the
    ''' amount clamped the results always stay within 0 to 255.
    ''' </summary>
    Private Function DarkenColor(ByVal baseColor As Color, ByVal darkenAmount As Single) As Color
        ' Ensure the darken amount is within range (0 for no darkening, 1 for maximum darkening)
        darkenAmount = Math.Max(0, Math.Min(1, darkenAmount))

        ' Calculate the new RGB values by multiplying by (1 - darkenAmount)
        Dim r As Integer = CInt(Math.Max(0, baseColor.R * (1 - darkenAmount)))
        Dim g As Integer = CInt(Math.Max(0, baseColor.G * (1 - darkenAmount)))
        Dim b As Integer = CInt(Math.Max(0, baseColor.B * (1 - darkenAmount)))

        ' Return the new color with the same alpha value
        Return Color.FromArgb(baseColor.A, r, g, b)
    End Function

End Class
End Namespace
