' Form1 handlers that load, edit and create projects and fetch their files. Each control's Tag
' holds a TagData that ties the control to a projectId, its Project and the table layout that
' shows it, so handlers find their data through that Tag. The participant and glossary editors are
' offered only to Admin and Manager roles. They write the result into the Project, send it through
' UpdateProject, and redraw the layout only when that succeeds. File downloads pass names through
' ResolveDownloadPath so that a server-supplied name cannot land outside the chosen folder.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Fetches the project again from the server and swaps it into the TagData stored on the
    ''' project's table layout, then redraws that layout. Failures and exceptions only post a
    ''' 10-second status message and never throw to the caller.
    ''' </summary>
    Private Async Function ReloadProjectMetadata(td As TagData) As Task

        Try
            ' A non-positive id or a TagData with no layout has nothing to refresh, so the method
            ' returns quietly without any message.
            If (td.projectId <= 0 OrElse td.tlp Is Nothing) Then Exit Function

            Dim latest = Await FetchProjectDetails(td.projectId)
            If latest Is Nothing Then
                TimedMessage(Status_Main, "Failed to refresh metadata (project fetch failed).", 10000)
            Else

                ' EditTagData returns the TagData to keep, so td is reassigned after each edit.
                ' Participants are updated only when the fetched project has metadata.
                td = EditTagData(td, "project", latest)
                If latest.metadata IsNot Nothing Then
                    td = EditTagData(td, "ParticipantInfo", latest.metadata.Participants)
                End If
                Dim tlp = td.tlp
                ' Storing td back on the layout's Tag is what makes the edits visible to later
                ' handlers and to RefreshControl.
                tlp.Tag = td
                RefreshControl(tlp)
            End If
        Catch ex As Exception
            TimedMessage(Status_Main, $"Failed to refresh metadata ({ex.Message})", 10000)
        End Try
    End Function
    Private Async Sub Participants_MouseClick(sender As Object, e As MouseEventArgs)

        If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub
        Dim ctrl = TryCast(sender, Control)
        If ctrl Is Nothing Then Exit Sub

        Dim ownerPanel As Panel = Nothing
        Dim td As TagData = Nothing
        Dim curr As Control = ctrl

        ' Walks up the parent chain from the clicked control to the nearest Panel whose Tag is a
        ' TagData. Clicks on child controls therefore still resolve to the owning project.
        While curr IsNot Nothing
            If TypeOf (curr) Is Panel AndAlso TypeOf (curr.Tag) Is TagData Then
                ownerPanel = CType(curr, Panel)
                td = CType(curr.Tag, TagData)
                Exit While
            End If
            curr = curr.Parent
        End While

        If ownerPanel Is Nothing Then Exit Sub
        ' The loop exits with curr still pointing at the panel it found, so curr.Tag here is the
        ' same TagData as td.
        Dim proj As Project = CType(curr.Tag, TagData).project
        If Not (MyRole = Roles.Admin OrElse MyRole = Roles.Manager) Then Exit Sub
        Dim cms As New ContextMenuStrip()
        Dim mi As New ToolStripMenuItem("Manage participants…")
        ' The handler captures proj and td from this click. The Project object is changed in place
        ' before UpdateProject sends it.
        AddHandler mi.Click, Async Sub(menusender, menuEventArgs)
                                 Dim editor As New ParticipantEditor(proj)
                                 If editor.ShowDialog() <> DialogResult.OK Then Exit Sub
                                 proj.metadata.Participants = editor.WorkingParticipants
                                 If Await UpdateProject(proj, td.projectId) Then RefreshControl(td.tlp) Else TimedMessage(Status_Main, "Participants were not updated.", 10000)
                             End Sub
        cms.Items.Add(mi)

        cms.Show(ctrl, e.Location)

    End Sub
    ''' <summary>
    ''' Right-click menu for a glossary ListView. Unlike the participants handler, it expects the
    ''' ListView's own Tag to be the TagData instead of searching parent controls.
    ''' </summary>
    Private Async Sub Glossary_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Exit Sub

        Dim view = TryCast(sender, ListView)
        If view Is Nothing Then Exit Sub

        Dim td = DirectCast(view.Tag, TagData)
        Dim proj As Project = td.project

        Dim canEdit = (MyRole = Roles.Admin OrElse MyRole = Roles.Manager)
        If Not canEdit Then Exit Sub

        Dim cms As New ContextMenuStrip()
        Dim mi As New ToolStripMenuItem("Manage glossary…")
        AddHandler mi.Click, Async Sub(menusender, menuEventArgs)
                                 Dim editor As New GlossaryEditor(proj)
                                 If editor.ShowDialog() <> DialogResult.OK Then Exit Sub
                                 ' Creates metadata when the project has none, so the glossary can
                                 ' be assigned.
                                 If proj.metadata Is Nothing Then proj.metadata = New ProjectMetadata()
                                 proj.metadata.Glossary = editor.ResultGlossary
                                 If Await UpdateProject(proj, td.projectId) Then RefreshControl(td.tlp) Else TimedMessage(Status_Main, "Glossary was not updated.", 10000)
                             End Sub
        cms.Items.Add(mi)
        cms.Show(view, e.Location)
    End Sub
    ''' <summary>
    ''' Handles activation of a file item in a ListView. Only the first selected item is used, and
    ''' the DoubleClickAction setting picks between opening from the temp folder, saving and
    ''' opening, saving only, or asking for a path. Any other action value does nothing.
    ''' </summary>
    Private Async Sub ListView_ItemActivate(sender As Object, e As EventArgs)
        Dim fileList = CType(sender, ListView)


        If fileList.SelectedItems.Count > 0 Then
            Dim DoubleClickAction As String = Me.DoubleClickAction
            Dim file As NFile = CType(fileList.SelectedItems(0).Tag, TagData).file
            Dim projectId As Integer = file.projectId
            Dim ProjectName As String = GetProjectNameById(projectId)

            Select Case DoubleClickAction

                Case "Open"
                    ' Downloads into the system temp folder. A null result means the file name
                    ' would resolve outside that folder, so nothing is downloaded.
                    Dim localFilePath As String = ResolveDownloadPath(System.IO.Path.GetTempPath(), file.physical_file_name)

                    If localFilePath Is Nothing Then
                        TimedMessage(Status_Main, "Invalid file name.", 10000)
                    ElseIf Await DownloadFile(file.projectId, file.fileId, localFilePath) Then
                        Try

                            ' UseShellExecute with the "open" verb launches whatever program the
                            ' shell associates with the file's extension. The file is opened only
                            ' if DownloadFile reports success.
                            Dim psi As New ProcessStartInfo(localFilePath) With {
                                .UseShellExecute = True,
                                .Verb = "open"
                            }
                            Process.Start(psi)


                        Catch ex As Exception
                            MessageBox.Show($"There was an error opening the file: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case "SaveAndOpen"
                    ' Saves into the per-project folder from GetSaveLocation and then opens the
                    ' file the same way as the Open case.
                    Dim SaveLocation As String = GetSaveLocation(projectId)

                    Dim localFilePath As String = ResolveDownloadPath(SaveLocation, file.physical_file_name)
                    If localFilePath Is Nothing Then
                        TimedMessage(Status_Main, "Invalid file name.", 10000)
                    ElseIf Await DownloadFile(file.projectId, file.fileId, localFilePath) Then
                        Try
                            Dim psi As New ProcessStartInfo(localFilePath) With {
                                .UseShellExecute = True,
                                .Verb = "open"
                            }
                            Process.Start(psi)

                        Catch ex As Exception
                            MessageBox.Show($"There was an error opening the file: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Case "Save"
                    Dim SaveLocation As String = GetSaveLocation(projectId)

                    Dim localFilePath As String = ResolveDownloadPath(SaveLocation, file.physical_file_name)
                    If localFilePath Is Nothing Then
                        TimedMessage(Status_Main, "Invalid file name.", 10000)
                    Else
                        ' Download only; the Boolean result is not checked here.
                        Await DownloadFile(file.projectId, file.fileId, localFilePath)
                    End If
                ' The user picks the full target path, so it is not passed through
                ' ResolveDownloadPath. The chosen folder becomes LastsaveLocation, the starting
                ' folder for the next Save As.
                Case "SaveAs"
                    Dim dialog As New SaveFileDialog()
                    dialog.FileName = file.physical_file_name
                    dialog.InitialDirectory = LastsaveLocation
                    dialog.Filter = "All Files (*.*)|*.*"
                    dialog.RestoreDirectory = False

                    If (dialog.ShowDialog() = DialogResult.OK) Then
                        LastsaveLocation = IO.Path.GetDirectoryName(dialog.FileName)

                        ' Use the selected file path to save the file
                        Await DownloadFile(file.projectId, file.fileId, dialog.FileName)
                    End If

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Returns the full path of fileName inside baseFolder, or Nothing when the normalized result
    ''' falls outside it. A null or empty baseFolder means the current directory. For example, base
    ''' C:\Temp with name ..\x.txt resolves to C:\x.txt, which lacks the prefix C:\Temp\ and is
    ''' rejected. A rooted name such as D:\x.txt replaces the base in Path.Combine and is rejected
    ''' the same way.
    ''' </summary>
    Private Shared Function ResolveDownloadPath(baseFolder As String, fileName As String) As String
        Dim baseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        Dim combined As String = Path.GetFullPath(Path.Combine(baseFull, fileName))
        Dim prefix As String = If(baseFull.EndsWith(Path.DirectorySeparatorChar), baseFull, baseFull & Path.DirectorySeparatorChar)
        If Not combined.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return combined
    End Function
    ''' <summary>
    ''' Downloads nf into savePath under its own name when savePath is a folder, else to savePath
    ''' itself. Called from queued work: the download runs on the UI thread and is waited for.
    ''' </summary>
    Private Sub SaveFileToDisk(nf As NFile, savePath As String)
        ' When savePath is an existing folder, the target is resolved within it and can be Nothing
        ' for an escaping name. Otherwise savePath is treated as the complete file path.
        Dim target As String = If(Directory.Exists(savePath), ResolveDownloadPath(savePath, nf.physical_file_name), savePath)
        If target Is Nothing Then Return
        CType(Invoke(New Func(Of Task(Of Boolean))(Function() DownloadFile(nf.projectId, nf.fileId, target))), Task(Of Boolean)).Wait()
    End Sub
    ''' <summary>
    ''' Gathers users and saved layouts, shows the properties dialog, asks for confirmation, and
    ''' then POSTs a new project with empty metadata. After that it reloads the tabs whose TagData
    ''' has projectId 0.
    ''' </summary>
    Private Async Sub NewProject(sender As Object, e As EventArgs)
        Dim userList As List(Of User)
        userList = Await FetchUserList()
        Dim LayoutList As New List(Of CLE_Root)
        ' The stored Layouts value is used only when its ValueJson is exactly a List(Of CLE_Root).
        ' A missing or differently typed value leaves an empty list for the dialog.
        Dim LayoutVar = Await FetchVar("Layouts", LayoutList.GetType)

        If LayoutVar IsNot Nothing Then
            Dim layoutData = LayoutVar.ValueJson
            If layoutData.GetType Is GetType(List(Of CLE_Root)) Then
                LayoutList = layoutData
            End If
        End If

        Using form As New HearingPropertiesBox(userList, LayoutList)
            If form.ShowDialog() = DialogResult.OK Then
                Dim NewProjectDetails = form.ProjectDetails

                ' Show confirmation dialog
                Dim message As String = "Are you sure you want to create a new project?"
                Dim title As String = "Confirm Submission"
                Dim buttons As MessageBoxButtons = MessageBoxButtons.YesNo
                Dim result As DialogResult = MessageBox.Show(message, title, buttons)

                If result = DialogResult.Yes Then
                    ' Every metadata collection starts empty rather than null. Participant
                    ' categories get the default order Panel, Staff, Counsel, Witnesses, Other.
                    Dim EmptyMetadata As New ProjectMetadata With {
                        .SpellingList = New List(Of Spellings),
                        .HearingInfo = New HearingInformation,
                        .Participants = New List(Of Participant),
                        .Glossary = New List(Of GlossaryEntry),
                        .ParticipantLayout = New ParticipantLayout With {
                            .CategoryOrder = New List(Of String) From {"Panel", "Staff", "Counsel", "Witnesses", "Other"}
                        }
                    }

                    ' The metadata is serialized and deserialized with Json.NET, so the request
                    ' carries a freshly built ProjectMetadata with the same values as
                    ' EmptyMetadata.
                    Dim NewProjectRequest As New ProjectCreation With {
                        .projectName = NewProjectDetails.projectName,
                        .Description = NewProjectDetails.Description,
                        .Client = NewProjectDetails.Client,
                        .DueDate = NewProjectDetails.DueDate,
                        .Status = NewProjectDetails.Status,
                        .language = NewProjectDetails.language,
                        .Duration = NewProjectDetails.Duration,
                        .Layout = NewProjectDetails.Layout,
                        .Users = NewProjectDetails.Users,
                        .metadata = JsonConvert.DeserializeObject(Of ProjectMetadata)(JsonConvert.SerializeObject(EmptyMetadata)),
                        .visibility = "Active"
                    }

                    Try
                        ' Create HttpClient and set authorization header
                        Dim token As String = SavedToken
                        Using client As New HttpClient()
                            ' Each request uses a new HttpClient carrying the saved token as a
                            ' Bearer authorization header.
                            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)

                            ' Create HttpContent for the POST request
                            Dim jsonString As String = JsonConvert.SerializeObject(NewProjectRequest, New JsonSerializerSettings With
                                                        {.NullValueHandling = NullValueHandling.Include})
                            Dim httpContent As New StringContent(jsonString, Encoding.UTF8, "application/json")

                            ' Send the POST request
                            Using response As HttpResponseMessage = Await client.PostAsync($"{SiteURL}{ApiPath}/projects", httpContent)

                                ' Check the response
                                If response.IsSuccessStatusCode Then
                                    ' Handle successful response
                                    TimedMessage(Status_Main, "Project created successfully!", 10000)


                                    ' After a successful create, every tab whose TagData has
                                    ' projectId 0 is reloaded through FetchAndPopulateProjects so
                                    ' the new project can appear. Tabs with other ids are left
                                    ' untouched.
                                    For Each tab As ClosableTabPage In Tabs_Container.TabPages
                                        If DirectCast(tab.Tag, TagData).projectId = 0 Then
                                            tab = Await FetchAndPopulateProjects(tab)
                                        End If
                                    Next

                                Else
                                    ' Handle error response
                                    TimedMessage(Status_Main, $"Server Error {response.ReasonPhrase}", 10000)
                                End If
                            End Using
                        End Using
                    Catch ex As Exception
                        ' Handle any exceptions that occurred during the request
                        TimedMessage(Status_Main, $"Error {ex.Message}", 10000)
                    End Try
                End If
            End If
        End Using
    End Sub

End Class
End Namespace
