' Builds the right-click menus for project rows and project group rows and carries out the status
' changes and property edits chosen from them. ProjectMenuScope holds the form, the user list and
' the projects tab, and it creates a menu whose items are gated by the current role. Each click
' goes to a handler object that knows the project id. ProjectGroupMenuHandlers forwards to
' ProjectMenuHandlers, which builds a ProjectStatusScope for Archive and Hide, or a
' ProjectPropertiesScope for Properties. Each path finishes by reloading every tab whose tag has
' projectId 0.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Namespace Nexus
    Partial Public Class Form1
        Inherits Form

        Partial Friend NotInheritable Class ProjectStatusScope
            ''' <summary>
            ''' The form is reached through this scope. It must be set before either method runs,
            ''' because both read MenuScope.MainForm straight away.
            ''' </summary>
            Public MenuScope As ProjectMenuScope
            ''' <summary>
            ''' Only projectId is read from this tag. StatusScope fills in nothing else.
            ''' </summary>
            Public ProjectTag As TagData

            ''' <summary>
            ''' As an Async Sub, this returns to its caller (ArchivedStatus_Click) at the first
            ''' Await, before the server call finishes. Choosing No on the prompt leaves everything
            ''' untouched.
            ''' </summary>
            Friend Async Sub ArchiveProject()
                Dim modifier As String = "Archived"
                Dim choice = MsgBox("If you archive this project, you will require an Administrator to reactivate it." & vbCrLf & vbCrLf & "Are you sure?", vbYesNo, "Warning")
                If choice = vbYes Then
                    ' The status message and the tab reload only happen when the form's
                    ' UpdateProjectVisibility result equals True. Any other result ends the method
                    ' without feedback.
                    Dim stopped = Await MenuScope.MainForm.UpdateProjectVisibility(modifier, ProjectTag.projectId)
                    If stopped = True Then
                        MenuScope.MainForm.TimedMessage(MenuScope.MainForm.Status_Main, "Project status changed to 'Archived'.", 5000)
                        For Each t As ClosableTabPage In MenuScope.MainForm.Tabs_Container.TabPages
                            ' Every tab's Tag must be a TagData or DirectCast throws. Only tabs
                            ' tagged with projectId 0 are reloaded, so tabs opened for a specific
                            ' project keep their content.
                            If DirectCast(t.Tag, TagData).projectId = 0 Then
                                Await MenuScope.MainForm.FetchAndPopulateProjects(t)
                            End If
                        Next
                    End If
                End If
            End Sub

            ''' <summary>
            ''' This follows the same confirm, update and reload sequence as ArchiveProject. Only
            ''' the "Hidden" modifier, the warning text and the status message differ.
            ''' </summary>
            Friend Async Sub HideProject()
                Dim modifier As String = "Hidden"
                Dim choice = MsgBox("All project-related files will be permanently deleted!" & vbCrLf & vbCrLf & "Are you sure?", vbYesNo, "Warning")
                If choice = vbYes Then
                    Dim stopped = Await MenuScope.MainForm.UpdateProjectVisibility(modifier, ProjectTag.projectId)
                    If stopped = True Then
                        MenuScope.MainForm.TimedMessage(MenuScope.MainForm.Status_Main, "Project status changed to 'Hidden'.", 5000)
                        For Each t As ClosableTabPage In MenuScope.MainForm.Tabs_Container.TabPages
                            If DirectCast(t.Tag, TagData).projectId = 0 Then
                                Await MenuScope.MainForm.FetchAndPopulateProjects(t)
                            End If
                        Next
                    End If
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Holds what Properties needs: the project's tag, the flag passed to the dialog, and the
        ''' status scope that leads back to the form and the user list.
        ''' </summary>
        Friend NotInheritable Class ProjectPropertiesScope
            Public ProjectTag As TagData
            Public EditorAccess As Boolean
            Public ParentScope As ProjectStatusScope

            ''' <summary>
            ''' Only ProjectTag and EditorAccess are copied. ParentScope stays Nothing, so a caller
            ''' must set it before calling ShowProperties. Properties_Click does this through an
            ''' object initializer.
            ''' </summary>
            Public Sub New(other As ProjectPropertiesScope)
                If other IsNot Nothing Then
                    ProjectTag = other.ProjectTag
                    EditorAccess = other.EditorAccess
                End If
            End Sub

            ''' <summary>
            ''' Fetches the project from the server, shows the edit dialog, and on OK sends the
            ''' edited fields back with a PUT. The editor dialog is disposed on both the OK and the
            ''' cancel paths.
            ''' </summary>
            Friend Async Sub ShowProperties(ByVal sender As Object, ByVal e As System.EventArgs)
                Dim projectDetails As Project = Await ParentScope.MenuScope.MainForm.FetchProjectDetails(ProjectTag.projectId)
                ' The metadata is taken from these fetched details, not from the dialog. So the
                ' PUT carries whatever metadata the server returned before editing.
                Dim myMetadata As ProjectMetadata = projectDetails.metadata
                Dim editprops = New HearingPropertiesBox(projectDetails, ParentScope.MenuScope.Users, EditorAccess)
                ' ShowDialog runs through Invoke on the thread that owns the main form. The call
                ' blocks until the dialog closes, after which its DialogResult property is read.
                ParentScope.MenuScope.MainForm.Invoke(New Action(AddressOf editprops.ShowDialog))
                If editprops.DialogResult = DialogResult.OK Then
                    Dim hearingInformation = editprops.ProjectDetails
                    ' Default empty metadata
                    Dim jsonMetadata As ProjectMetadata = New ProjectMetadata With {
                        .SpellingList = New List(Of Spellings)(),
                        .HearingInfo = New HearingInformation(),
                        .Participants = New List(Of Participant)(),
                        .Glossary = New List(Of GlossaryEntry)(),
                        .ParticipantLayout = New ParticipantLayout With {
                            .CategoryOrder = New List(Of String) From {"Panel", "Staff", "Counsel", "Witnesses", "Other"}
                        }
                    }
                    ' Server metadata wins whenever it is present. The default object only
                    ' supplies empty lists and the five-category participant order when the
                    ' fetched project has no metadata.
                    If myMetadata IsNot Nothing Then
                        jsonMetadata = myMetadata
                    End If
                    ' Maps the dialog's edited project onto the request body field by field. The
                    ' one exception is metadata, which comes from jsonMetadata.
                    Dim projectCreation As New ProjectCreation With {
                        .projectId = hearingInformation.projectId,
                        .projectName = hearingInformation.projectName,
                        .Description = hearingInformation.Description,
                        .Client = hearingInformation.Client,
                        .DueDate = hearingInformation.DueDate,
                        .Status = hearingInformation.Status,
                        .language = hearingInformation.language,
                        .Duration = hearingInformation.Duration,
                        .Users = hearingInformation.Users,
                        .Layout = hearingInformation.Layout,
                        .metadata = JsonConvert.DeserializeObject(Of ProjectMetadata)(JsonConvert.SerializeObject(jsonMetadata)),
                        .visibility = hearingInformation.visibility
                    }

                    ' The id comes from the dialog's project details. For example, id 42 gives a
                    ' PUT to SiteURL + ApiPath + "/projects/42".
                    Dim pid = projectCreation.projectId
                    ' Failures anywhere in this block land in the Catch. That covers
                    ' serialization, the request itself, and the tab reload after success.
                    Try
                        Dim token = ParentScope.MenuScope.MainForm.SavedToken
                        ' A new HttpClient is created for this single request and disposed when
                        ' the Using block ends.
                        Using client As New HttpClient()
                            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                            ' Include makes null properties appear as JSON null instead of being
                            ' left out, so the body always names every field of ProjectCreation.
                            Dim jsonSettings As New JsonSerializerSettings With {
                                .NullValueHandling = NullValueHandling.Include
                            }
                            Dim jsonContent As String = JsonConvert.SerializeObject(projectCreation, jsonSettings)

                            ' Prepare the content for the PUT request
                            Dim content As New StringContent(jsonContent, Encoding.UTF8, "application/json")

                            ' Send the PUT request with Bearer token
                            Dim response As HttpResponseMessage = Await client.PutAsync($"{ParentScope.MenuScope.MainForm.SiteURL}{ParentScope.MenuScope.MainForm.ApiPath}/projects/{pid}", content)

                            ' Handle the response
                            If response.IsSuccessStatusCode Then
                                ' On a success status code, the message is shown and then every
                                ' projectId 0 tab is reloaded, the same way the status changes do.
                                ParentScope.MenuScope.MainForm.TimedMessage(ParentScope.MenuScope.MainForm.Status_Main, "Project saved successfully!", 10000)
                                For Each t As ClosableTabPage In ParentScope.MenuScope.MainForm.Tabs_Container.TabPages
                                    If DirectCast(t.Tag, TagData).projectId = 0 Then
                                        Await ParentScope.MenuScope.MainForm.FetchAndPopulateProjects(t)
                                    End If
                                Next
                            Else
                                ' A non-success status shows only the reason phrase. No reload
                                ' happens, so the lists keep showing the values from before the
                                ' edit.
                                ParentScope.MenuScope.MainForm.TimedMessage(ParentScope.MenuScope.MainForm.Status_Main, $"Server Error {response.ReasonPhrase}", 10000)
                            End If
                        End Using
                    Catch ex As Exception
                        ' Only the exception message is shown. The dialog is still disposed below
                        ' because the Catch does not leave the method.
                        ParentScope.MenuScope.MainForm.TimedMessage(ParentScope.MenuScope.MainForm.Status_Main, $"Error {ex.Message}", 10000)
                    End Try
                End If

                editprops.Dispose()

            End Sub
        End Class

        Partial Friend NotInheritable Class ProjectMenuScope
            Public Users As List(Of User)
            Public ProjectsPage As ClosableTabPage
            Public MainForm As Form1
            Public RefreshHandler As EventHandler
            Public ProjectRowHandler As GroupContainerControl.RowRightClickedEventHandler
            Public GroupRowHandler As GroupContainerControl.RowRightClickedEventHandler

            ''' <summary>
            ''' Copies only Users and ProjectsPage. MainForm must still be assigned before
            ''' ShowProjectMenu or ShowProjectGroupMenu, since both read MainForm.MyRole.
            ''' </summary>
            Public Sub New(other As ProjectMenuScope)
                If other IsNot Nothing Then
                    Users = other.Users
                    ProjectsPage = other.ProjectsPage
                End If
            End Sub

            ''' <summary>
            ''' A fresh menu and a fresh handler object are built on each call, so every click acts
            ''' on the pid passed here. For example, a Manager opening project 7 sees Refresh,
            ''' Properties, and Status with Active, Restricted and Archived, all bound to id 7.
            ''' </summary>
            Friend Sub ShowProjectMenu(pid As Integer)
                ' Passing Nothing skips the copy, leaving the fields at their defaults until they
                ' are assigned on the next lines.
                Dim handlers As New ProjectMenuHandlers(Nothing)
                handlers.MenuScope = Me
                handlers.ProjectId = pid
                ' The flag starts as True and becomes False only for Admin or Manager. Every other
                ' role keeps True.
                handlers.PropertiesReadOnly = True
                If MainForm.MyRole = Roles.Admin OrElse MainForm.MyRole = Roles.Manager Then
                    handlers.PropertiesReadOnly = False
                End If
                Dim menu As New ContextMenuStrip()
                Dim recording As New ToolStripMenuItem("Refresh")
                Dim properties As New ToolStripMenuItem("Properties")
                menu.Items.Add(recording)
                menu.Items.Add(properties)
                Dim status As New ToolStripMenuItem("Status")
                Dim active As New ToolStripMenuItem("Active")
                ' Refresh is bound to this scope rather than to the handlers, because reloading
                ' the list does not depend on which project was clicked.
                AddHandler recording.Click, AddressOf RefreshProjectsMenu_Click
                AddHandler active.Click, AddressOf handlers.ActiveStatus_Click
                Dim stopped As New ToolStripMenuItem("Restricted")
                AddHandler stopped.Click, AddressOf handlers.RestrictedStatus_Click
                Dim archived As New ToolStripMenuItem("Archived")
                AddHandler archived.Click, AddressOf handlers.ArchivedStatus_Click
                Dim hidden As New ToolStripMenuItem("Hidden")
                AddHandler hidden.Click, AddressOf handlers.HiddenStatus_Click
                AddHandler properties.Click, AddressOf handlers.Properties_Click

                ' Admin is the only role that also gets Hidden. Roles other than Manager and Admin
                ' match no case, so their menu stops at Refresh and Properties.
                Select Case MainForm.MyRole
                    Case Roles.Manager
                        status.DropDownItems.Add(active)
                        status.DropDownItems.Add(stopped)
                        status.DropDownItems.Add(archived)
                        menu.Items.Add(status)
                        Exit Select
                    Case Roles.Admin
                        status.DropDownItems.Add(active)
                        status.DropDownItems.Add(stopped)
                        status.DropDownItems.Add(archived)
                        status.DropDownItems.Add(hidden)
                        menu.Items.Add(status)
                        Exit Select
                End Select
                ' The menu opens at the mouse pointer's screen position.
                menu.Show(System.Windows.Forms.Cursor.Position)
            End Sub

            ''' <summary>
            ''' This matches ShowProjectMenu item for item and role for role. The only difference is
            ''' that clicks are bound to a ProjectGroupMenuHandlers for pid.
            ''' </summary>
            Friend Sub ShowProjectGroupMenu(pid As Integer)
                Dim handlers As New ProjectGroupMenuHandlers(Nothing)
                handlers.MenuScope = Me
                handlers.ProjectId = pid
                handlers.PropertiesReadOnly = True
                If MainForm.MyRole = Roles.Admin OrElse MainForm.MyRole = Roles.Manager Then
                    handlers.PropertiesReadOnly = False
                End If
                Dim menu As New ContextMenuStrip()
                Dim recording As New ToolStripMenuItem("Refresh")
                Dim properties As New ToolStripMenuItem("Properties")
                menu.Items.Add(recording)
                menu.Items.Add(properties)
                Dim status As New ToolStripMenuItem("Status")
                Dim active As New ToolStripMenuItem("Active")
                AddHandler recording.Click, AddressOf RefreshProjectsMenu_Click
                AddHandler active.Click, AddressOf handlers.ActiveStatus_Click
                Dim stopped As New ToolStripMenuItem("Restricted")
                AddHandler stopped.Click, AddressOf handlers.RestrictedStatus_Click
                Dim archived As New ToolStripMenuItem("Archived")
                AddHandler archived.Click, AddressOf handlers.ArchivedStatus_Click
                Dim hidden As New ToolStripMenuItem("Hidden")
                AddHandler hidden.Click, AddressOf handlers.HiddenStatus_Click
                AddHandler properties.Click, AddressOf handlers.Properties_Click

                ' The role gating is the same as in the project menu: Manager gets three status
                ' items, Admin gets four, and other roles get no Status entry.
                Select Case MainForm.MyRole
                    Case Roles.Manager
                        status.DropDownItems.Add(active)
                        status.DropDownItems.Add(stopped)
                        status.DropDownItems.Add(archived)
                        menu.Items.Add(status)
                        Exit Select
                    Case Roles.Admin
                        status.DropDownItems.Add(active)
                        status.DropDownItems.Add(stopped)
                        status.DropDownItems.Add(archived)
                        status.DropDownItems.Add(hidden)
                        menu.Items.Add(status)
                        Exit Select
                End Select
                menu.Show(System.Windows.Forms.Cursor.Position)
            End Sub

            ' Both menus' Refresh reloads the job list tab they were opened from.
            Friend Async Sub RefreshProjectsMenu_Click(sender As Object, e As EventArgs)
                ' The tab returned by FetchAndPopulateProjects replaces ProjectsPage, so the next
                ' Refresh uses that returned tab.
                ProjectsPage = Await MainForm.FetchAndPopulateProjects(ProjectsPage)
            End Sub
        End Class

        ' Handlers of the project menu for one project: ProjectId is its id, PropertiesReadOnly the
        ' read-only flag for Properties. Archive, Hide and Properties go through the scopes above.
        Friend NotInheritable Class ProjectMenuHandlers
            Public MenuScope As ProjectMenuScope
            Public ProjectId As Integer
            Public PropertiesReadOnly As Boolean

            Public Sub New(other As ProjectMenuHandlers)
                If other IsNot Nothing Then
                    MenuScope = other.MenuScope
                    ProjectId = other.ProjectId
                    PropertiesReadOnly = other.PropertiesReadOnly
                End If
            End Sub

            ''' <summary>
            ''' Each call builds a new ProjectStatusScope. Its tag carries only ProjectId, which is
            ''' all that ArchiveProject and HideProject read from it.
            ''' </summary>
            Private Function StatusScope() As ProjectStatusScope
                Return New ProjectStatusScope With {.MenuScope = MenuScope, .ProjectTag = New TagData With {.projectId = ProjectId}}
            End Function

            Friend Sub ActiveStatus_Click(sender As Object, e As EventArgs)
                ' Active and Restricted go straight to form methods with the id. Neither one asks
                ' for confirmation the way Archive and Hide do.
                MenuScope.MainForm.SetProjectActive(ProjectId)
            End Sub

            Friend Sub RestrictedStatus_Click(sender As Object, e As EventArgs)
                MenuScope.MainForm.SetProjectRestricted(ProjectId)
            End Sub

            Friend Sub ArchivedStatus_Click(sender As Object, e As EventArgs)
                ' The status scope is thrown away after the call. ArchiveProject keeps its own
                ' reference to it while it awaits.
                StatusScope().ArchiveProject()
            End Sub

            Friend Sub HiddenStatus_Click(sender As Object, e As EventArgs)
                StatusScope().HideProject()
            End Sub

            Friend Sub Properties_Click(sender As Object, e As EventArgs)
                Dim parent As ProjectStatusScope = StatusScope()
                ' EditorAccess receives PropertiesReadOnly unchanged, and ShowProperties passes it
                ' to HearingPropertiesBox as its third argument. ParentScope supplies the path to
                ' the form and the user list.
                Dim scope As New ProjectPropertiesScope(Nothing) With {.ProjectTag = parent.ProjectTag, .EditorAccess = PropertiesReadOnly, .ParentScope = parent}
                scope.ShowProperties(sender, e)
            End Sub
        End Class

        ' The group menu's handlers: the same jobs as ProjectMenuHandlers.
        Friend NotInheritable Class ProjectGroupMenuHandlers
            Public MenuScope As ProjectMenuScope
            Public ProjectId As Integer
            Public PropertiesReadOnly As Boolean

            Public Sub New(other As ProjectGroupMenuHandlers)
                If other IsNot Nothing Then
                    MenuScope = other.MenuScope
                    ProjectId = other.ProjectId
                    PropertiesReadOnly = other.PropertiesReadOnly
                End If
            End Sub

            ''' <summary>
            ''' Each click rebuilds a ProjectMenuHandlers from the same three values. Group rows
            ''' therefore behave exactly like single project rows for the same id and role.
            ''' </summary>
            Private Function Handlers() As ProjectMenuHandlers
                Return New ProjectMenuHandlers(Nothing) With {.MenuScope = MenuScope, .ProjectId = ProjectId, .PropertiesReadOnly = PropertiesReadOnly}
            End Function

            Friend Sub ActiveStatus_Click(sender As Object, e As EventArgs)
                Handlers().ActiveStatus_Click(sender, e)
            End Sub

            Friend Sub RestrictedStatus_Click(sender As Object, e As EventArgs)
                Handlers().RestrictedStatus_Click(sender, e)
            End Sub

            Friend Sub ArchivedStatus_Click(sender As Object, e As EventArgs)
                Handlers().ArchivedStatus_Click(sender, e)
            End Sub

            Friend Sub HiddenStatus_Click(sender As Object, e As EventArgs)
                Handlers().HiddenStatus_Click(sender, e)
            End Sub

            ''' <summary>
            ''' Properties follows the same path as the project menu. The copied PropertiesReadOnly
            ''' value ends up as the dialog's EditorAccess.
            ''' </summary>
            Friend Sub Properties_Click(sender As Object, e As EventArgs)
                Handlers().Properties_Click(sender, e)
            End Sub
        End Class

    End Class
End Namespace
