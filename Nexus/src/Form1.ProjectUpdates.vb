' Sends bearer-authenticated JSON PUT requests that update either a whole project or only its
' visibility, and builds a Recycle Bin tab that lists deleted files with restore and
' permanent-delete actions. Both update functions create a new HttpClient with the saved token and
' return True on a success status. Any failure is rethrown as a new exception whose message starts
' with "Error: ". OpenRecycleBin either reselects an existing bin tab or fetches the bin contents
' and fills a sortable ListView. It then wires that list's context menu and the form's
' BinRefresher to one RecycleBinScope, which holds the form, the list and the fetched contents.
' SourceLV_Resort handles column clicks for lists whose columns carry a ColumnInfo tag.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Windows
Imports Microsoft
Imports System.Web
Imports System.Diagnostics.Eventing.Reader
Imports System.Windows.Forms.Design
Imports Newtonsoft.Json
Imports System.IO.Enumeration
Imports System.Windows.Forms.LinkLabel
Imports System.Net.Security
Imports System.Security.Cryptography
Imports Nexus.GlobalsThemes
Imports System.Drawing.Imaging
Imports System.Windows.Forms.ListView
Imports System.Reflection.Emit
Imports System.Runtime.CompilerServices
Imports System.Timers

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Callers never receive False. A non-success status throws "Server Error: &lt;reason&gt;", and
    ''' the Catch below rewraps it as "Error: Server Error: &lt;reason&gt;". Only the message
    ''' survives, so the original exception type and stack trace are lost.
    ''' </summary>
    Async Function UpdateProject(projectinfo As Project, projectId As Integer) As Task(Of Boolean)
        Try
            Dim token As String = SavedToken
            Using client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)

                ' Serialize the project data
                Dim serializerSettings = New JsonSerializerSettings With {
                    .NullValueHandling = NullValueHandling.Include
                }
                ' With NullValueHandling.Include, unset members of projectinfo are written as
                ' explicit JSON nulls instead of being omitted, so the server receives every
                ' field.
                Dim projectJson As String = JsonConvert.SerializeObject(projectinfo, serializerSettings)
                Dim content As New StringContent(projectJson, Encoding.UTF8, "application/json")

                ' Send the update request
                Dim response As HttpResponseMessage = Await client.PutAsync($"{SiteURL}{ApiPath}/projects/{projectId}", content)

                ' Ensure success status
                If response.IsSuccessStatusCode Then
                    Return True
                Else
                    ' This exception is caught by the Catch of the same method, so it surfaces
                    ' with an "Error: " prefix added.
                    Throw New Exception($"Server Error: {response.ReasonPhrase}")
                End If
            End Using
        Catch ex As Exception
            ' Handle exceptions with detailed error messages
            Throw New Exception($"Error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' The body has a single property, for example {"visibility":"private"} when projectVisibility
    ''' is "private". It is sent to the /visibility sub-route, and success and errors are reported
    ''' the same way as in UpdateProject.
    ''' </summary>
    Async Function UpdateProjectVisibility(projectVisibility As String, projectId As Integer) As Task(Of Boolean)
        Try
            Dim token As String = SavedToken
            Using client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)

                ' Serialize the project data
                Dim projectJson As String = JsonConvert.SerializeObject(New With {.visibility = projectVisibility})
                Dim content As New StringContent(projectJson, Encoding.UTF8, "application/json")

                ' Send the update request
                Dim response As HttpResponseMessage = Await client.PutAsync($"{SiteURL}{ApiPath}/projects/{projectId}/visibility", content)

                ' Ensure success status
                If response.IsSuccessStatusCode Then
                    Return True
                Else
                    Throw New Exception($"Server Error: {response.ReasonPhrase}")
                End If
            End Using
        Catch ex As Exception
            ' Handle exceptions with detailed error messages
            Throw New Exception($"Error: {ex.Message}")
        End Try
    End Function

    Private Async Sub OpenRecycleBin()
        For Each tab As ClosableTabPage In Tabs_Container.TabPages
            ' The bin tab is recognised by its TagData projectId of -200. Tabs with no Tag are
            ' skipped, but any tagged tab must hold TagData or the CType cast throws.
            If tab.Tag IsNot Nothing AndAlso CType(tab.Tag, TagData).projectId = -200 Then
                Tabs_Container.SelectedTab = tab
                Exit Sub
            End If
        Next

        Dim tabTagData As New TagData
        tabTagData.projectId = -200

        Dim newtab As New ClosableTabPage()
        newtab.Dock = DockStyle.Fill
        newtab.Closable = True
        newtab.Text = "Recycle Bin   "
        newtab.Tag = tabTagData

        Dim originalCursor = Me.Cursor
        ' The wait cursor is shown only while the contents are fetched, and the previous cursor is
        ' put back once the Await completes.
        Me.Cursor = Cursors.WaitCursor

        Dim RecycleBinContents = Await FetchRecycleBinContents()

        Me.Cursor = originalCursor

        Dim resulttree As New ListView With {
            .View = View.Details,
            .Dock = DockStyle.Fill,
            .FullRowSelect = True
        }

        Dim columnHeader4 As New ColumnHeader
        columnHeader4.Text = "Filename"
        columnHeader4.Width = 375
        ' The first ColumnInfo argument matches the column's index. SourceLV_Resort reads its
        ' value type to choose how the column compares.
        columnHeader4.Tag = New ColumnInfo(0, ListViewItemComparer.ValueType.StringValue)
        resulttree.Columns.Add(columnHeader4)

        Dim columnHeader5 As New ColumnHeader
        columnHeader5.Text = "Project Name"
        columnHeader5.Width = 175
        columnHeader5.Tag = New ColumnInfo(1, ListViewItemComparer.ValueType.StringValue)
        resulttree.Columns.Add(columnHeader5)

        Dim columnHeader6 As New ColumnHeader
        columnHeader6.Text = "Deleted By"
        columnHeader6.Width = 100
        columnHeader6.Tag = New ColumnInfo(2, ListViewItemComparer.ValueType.StringValue)
        resulttree.Columns.Add(columnHeader6)

        Dim columnHeader7 As New ColumnHeader
        columnHeader7.Text = "Deletion Date"
        columnHeader7.Width = 150
        ' DateValue lets deletion dates sort as dates rather than as display text.
        columnHeader7.Tag = New ColumnInfo(3, ListViewItemComparer.ValueType.DateValue)
        resulttree.Columns.Add(columnHeader7)

        For Each item As RecycleBinContent In RecycleBinContents
            Dim lvItem As New ListViewItem(item.physical_file_name)
            Dim itemtagdata As New RecycleBinTagdata
            ' The file id is kept in the row's Tag, since the row text shows only the file name
            ' and project name.
            itemtagdata.FileId = item.fileId
            lvItem.Tag = itemtagdata
            lvItem.SubItems.Add(item.projectName)
            lvItem.SubItems.Add(item.deletedByUsername)
            ' The deletion time is converted to local time and formatted with the culture's "g"
            ' short date/time pattern. This text is what the DateValue comparer sorts.
            lvItem.SubItems.Add(item.deleted_at.ToLocalTime.ToString("g"))
            resulttree.Items.Add(lvItem)
        Next

        ' Create the custom comparer and reapply sorting
        Dim comparer As New ListViewItemComparer(3, SortOrder.Descending, ListViewItemComparer.ValueType.DateValue)
        ' Rows start newest first. Because this comparer's primary column is 3 in Descending
        ' order, a first click on Deletion Date makes SourceLV_Resort switch to Ascending.
        resulttree.ListViewItemSorter = comparer
        resulttree.Sort()

        ' Create a ContextMenuStrip
        Dim menu As New ContextMenuStrip()

        ' Create menu items
        Dim SendToBackendMenuItem As New ToolStripMenuItem("Restore")
        Dim SendToBackendAndDeleteMenuItem As New ToolStripMenuItem("Permanently Delete")

        ' Add items to the context menu
        menu.Items.AddRange(New ToolStripItem() {
            SendToBackendMenuItem,
            SendToBackendAndDeleteMenuItem
        })

        ' Assign the context menu to the ListView
        resulttree.ContextMenuStrip = menu
        ' The scope holds this tab's form, list and contents, so its Restore, Permanently Delete
        ' and refresh handlers act on this bin's data.
        Dim bin As New RecycleBinScope(Nothing) With {.MainForm = Me, .RecycleBinItemsListview = resulttree, .RecycleBinContents = RecycleBinContents}
        AddHandler SendToBackendMenuItem.Click, AddressOf bin.RestoreSelectedFilesButton_Click
        AddHandler SendToBackendAndDeleteMenuItem.Click, AddressOf bin.DeleteSelectedRecycleBinFilesButton_Click

        AddHandler resulttree.ColumnClick, AddressOf SourceLV_Resort

        ' BinRefresher belongs to the form, not to the tab, so its clicks are routed to this tab's
        ' scope.
        AddHandler Me.BinRefresher.Click, AddressOf bin.RecpcleBinRefreshButton_Click

        ' Add controls to the new tab page
        newtab.Controls.Add(resulttree)

        ' Add the new tab page to the TabControl
        Tabs_Container.TabPages.Add(newtab)

        ' Select the newly added tab
        Tabs_Container.SelectedTab = newtab

    End Sub

    Private Sub SourceLV_Resort(s As Object, e As System.Windows.Forms.ColumnClickEventArgs)
        ' Sorts any list on the clicked column
        Dim lv As ListView = CType(s, ListView)
        ' Every column of a list that uses this handler needs a ColumnInfo Tag; otherwise
        ' NexusColumnInfo is Nothing and the later Type access fails.
        Dim NexusColumnInfo As ColumnInfo = CType(lv.Columns(e.Column).Tag, ColumnInfo)

        Dim newSortOrder As SortOrder = SortOrder.Ascending
        ' If we click on the same column, reverse the order
        Dim Comparer_ As ListViewItemComparer = TryCast(lv.ListViewItemSorter, ListViewItemComparer)
        ' The sort direction toggles only when the same column is clicked again. For example, with
        ' column 1 sorted Ascending, another click on column 1 gives Descending, while a click on
        ' any other column starts at Ascending.
        If Comparer_ IsNot Nothing AndAlso e.Column = Comparer_.PrimaryColumn Then
            newSortOrder = If(Comparer_.Order = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending)
        End If
        ' Set the ListViewItemSorter property
        lv.ListViewItemSorter = New ListViewItemComparer(e.Column, newSortOrder, CType(NexusColumnInfo.Type, ListViewItemComparer.ValueType))
        lv.Sorting = newSortOrder
        lv.Sort()

    End Sub

End Class
End Namespace
