Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Namespace Nexus
    Partial Public Class Form1
        Inherits Form

        Partial Friend NotInheritable Class ProjectStatusScope
            Public ajz As ProjectMenuScope
            Public ajy As TagData

            Friend Async Sub ArchiveProject()
                Dim modifier As String = "Archived"
                ' No request is sent unless the user confirms with Yes.
                Dim choice = MsgBox("If you archive this project, you will require an Administrator to reactivate it." & vbCrLf & vbCrLf & "Are you sure?", vbYesNo, "Warning")
                If choice = vbYes Then
                    Dim stopped = Await ajz.MainForm.UpdateProjectVisibility(modifier, ajy.projectId)
                    ' Tabs are reloaded and the message shown only when the update returns True.
                    ' Otherwise nothing is reported here.
                    If stopped = True Then
                        ajz.MainForm.TimedMessage(ajz.MainForm.Status_Main, "Project status changed to 'Archived'.", 5000)
                        For Each t As ClosableTabPage In ajz.MainForm.Tabs_Container.TabPages
                            ' Same tab rule as after a save: each page must carry a TagData, and
                            ' only projectId 0 pages are refetched.
                            If DirectCast(t.Tag, TagData).projectId = 0 Then
                                Dim pageCurrent As ClosableTabPage = Await ajz.MainForm.FetchAndPopulateProjects(t)
                            End If
                        Next
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Same flow as ArchiveProject, with the "Hidden" value and a different confirmation
            ''' text.
            ''' </summary>
            Friend Async Sub HideProject()
                Dim modifier As String = "Hidden"
                Dim choice = MsgBox("All project-related files will be permanently deleted!" & vbCrLf & vbCrLf & "Are you sure?", vbYesNo, "Warning")
                If choice = vbYes Then
                    Dim stopped = Await ajz.MainForm.UpdateProjectVisibility(modifier, ajy.projectId)
                    If stopped = True Then
                        ajz.MainForm.TimedMessage(ajz.MainForm.Status_Main, "Project status changed to 'Hidden'.", 5000)
                        For Each t As ClosableTabPage In ajz.MainForm.Tabs_Container.TabPages
                            If DirectCast(t.Tag, TagData).projectId = 0 Then
                                Dim pageCurrent As ClosableTabPage = Await ajz.MainForm.FetchAndPopulateProjects(t)
                            End If
                        Next
                    End If
                End If
            End Sub
        End Class

        Friend NotInheritable Class ProjectPropertiesScope
            Public ProjectTag As TagData
            Public EditorAccess As Boolean
            Public ParentScope As ProjectStatusScope

            ''' <summary>
            ''' Only ProjectTag and EditorAccess are copied. ParentScope stays Nothing and must be
            ''' assigned before ShowProperties, which dereferences it on its first line.
            ''' </summary>
            Public Sub New(other As ProjectPropertiesScope)
                If other IsNot Nothing Then
                    ProjectTag = other.ProjectTag
                    EditorAccess = other.EditorAccess
                End If
            End Sub

            Friend Async Sub ShowProperties(ByVal sender As Object, ByVal e As System.EventArgs)
                Dim pageDetails = Await ParentScope.ajz.MainForm.FetchProjectDetails(ProjectTag.projectId)
                Dim projectDetails As Project = pageDetails
                Dim myMetadata As ProjectMetadata = projectDetails.metadata
                Dim editprops = New HearingPropertiesBox(projectDetails, ParentScope.ajz.Users, EditorAccess)
                ' Invoke runs the dialog on the thread that owns MainForm and returns only after
                ' it closes, so DialogResult is already set when checked below.
                ParentScope.ajz.MainForm.Invoke(New Action(AddressOf editprops.ShowDialog))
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
                    ' Server metadata is sent unchanged when present. The default is used only
                    ' when it is Nothing, so the PUT always carries non-null metadata.
                    If myMetadata IsNot Nothing Then
                        jsonMetadata = myMetadata
                    End If
                    ' Serializing and deserializing the metadata yields a separate object graph,
                    ' so the PUT body does not share instances with projectDetails or the default
                    ' built above.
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

                    ' The URL uses the id from the dialog's edited details, not
                    ' ProjectTag.projectId.
                    Dim pid = projectCreation.projectId
                    Try
                        Dim token = ParentScope.ajz.MainForm.SavedToken
                        Dim client As New HttpClient()
                        client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                        ' Include writes every property Nothing as an explicit JSON null instead
                        ' of leaving it out of the body.
                        Dim jsonSettings As New JsonSerializerSettings With {
                            .NullValueHandling = NullValueHandling.Include
                        }
                        Dim jsonContent As String = JsonConvert.SerializeObject(projectCreation, jsonSettings)

                        ' Prepare the content for the PUT request
                        Dim content As New StringContent(jsonContent, Encoding.UTF8, "application/json")

                        ' Send the PUT request with Bearer token
                        Dim response As HttpResponseMessage = Await client.PutAsync($"{ParentScope.ajz.MainForm.SiteURL}{ParentScope.ajz.MainForm.ApiPath}/projects/{pid}", content)

                        ' Handle the response
                        If response.IsSuccessStatusCode Then
                            ParentScope.ajz.MainForm.TimedMessage(ParentScope.ajz.MainForm.Status_Main, "Project saved successfully!", 10000)
                            For Each t As ClosableTabPage In ParentScope.ajz.MainForm.Tabs_Container.TabPages
                                ' Every tab page must be a ClosableTabPage whose Tag is a TagData.
                                ' Any other Tag fails the cast, and a Nothing Tag fails on
                                ' projectId. Only pages with projectId 0 are reloaded.
                                If DirectCast(t.Tag, TagData).projectId = 0 Then
                                    Dim pageCurrent As ClosableTabPage = Await ParentScope.ajz.MainForm.FetchAndPopulateProjects(t)
                                End If
                            Next
                        Else
                            ' Only the reason phrase is shown. The response body is not read.
                            ParentScope.ajz.MainForm.TimedMessage(ParentScope.ajz.MainForm.Status_Main, $"Server Error {response.ReasonPhrase}", 10000)
                        End If
                    Catch ex As Exception
                        ' Only serialization and the request are inside this Try. Failures in
                        ' fetching details or showing the dialog are not handled here.
                        ParentScope.ajz.MainForm.TimedMessage(ParentScope.ajz.MainForm.Status_Main, $"Error {ex.Message}", 10000)
                    End Try
                End If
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
            ''' Only Users and ProjectsPage are copied. MainForm must be assigned before either menu
            ''' method runs, because both read MainForm.MyRole.
            ''' </summary>
            Public Sub New(other As ProjectMenuScope)
                If other IsNot Nothing Then
                    Users = other.Users
                    ProjectsPage = other.ProjectsPage
                End If
            End Sub

            Friend Sub ShowProjectMenu(pid As Integer)
                Dim handlers As New db(Nothing)
                handlers.ala = Me
                handlers.aky = pid
                ' The flag starts True and is cleared only for Admin and Manager. It is set before
                ' the menu is shown, so no handler can read the initial value.
                handlers.akz = True
                If MainForm.MyRole = Roles.Admin OrElse MainForm.MyRole = Roles.Manager Then
                    handlers.akz = False
                End If
                Dim menu As New ContextMenuStrip()
                Dim recording As New ToolStripMenuItem("Refresh")
                Dim properties As New ToolStripMenuItem("Properties")
                menu.Items.Add(recording)
                menu.Items.Add(properties)
                Dim status As New ToolStripMenuItem("Status")
                Dim active As New ToolStripMenuItem("Active")
                AddHandler recording.Click, AddressOf RefreshProjectsMenu_Click
                AddHandler active.Click, AddressOf handlers.alb
                Dim stopped As New ToolStripMenuItem("Restricted")
                AddHandler stopped.Click, AddressOf handlers.ald
                Dim archived As New ToolStripMenuItem("Archived")
                AddHandler archived.Click, AddressOf handlers.alf
                Dim hidden As New ToolStripMenuItem("Hidden")
                AddHandler hidden.Click, AddressOf handlers.alh
                AddHandler properties.Click, AddressOf handlers.alj

                ' Manager gets three status choices, and Admin also gets Hidden. Any other role
                ' gets no Status submenu, only Refresh and Properties. The Hidden item is always
                ' created and wired, but it is only added for Admin.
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
                ' The menu opens at the current cursor position rather than anchored to a control.
                menu.Show(System.Windows.Forms.Cursor.Position)
            End Sub

            ''' <summary>
            ''' This mirrors ShowProjectMenu with the same role rules, but it uses the group refresh
            ''' handler and its own set of handlers.
            ''' </summary>
            Friend Sub ShowProjectGroupMenu(pid As Integer)
                Dim handlers As New dd(Nothing)
                handlers.alp = Me
                handlers.aln = pid
                handlers.alo = True
                ' The flag starts True and is cleared only for Admin and Manager, as in
                ' ShowProjectMenu.
                If MainForm.MyRole = Roles.Admin OrElse MainForm.MyRole = Roles.Manager Then
                    handlers.alo = False
                End If
                Dim menu As New ContextMenuStrip()
                Dim recording As New ToolStripMenuItem("Refresh")
                Dim properties As New ToolStripMenuItem("Properties")
                menu.Items.Add(recording)
                menu.Items.Add(properties)
                Dim status As New ToolStripMenuItem("Status")
                Dim active As New ToolStripMenuItem("Active")
                AddHandler recording.Click, AddressOf RefreshProjectsMenu_Click
                AddHandler active.Click, AddressOf handlers.alq
                Dim stopped As New ToolStripMenuItem("Restricted")
                AddHandler stopped.Click, AddressOf handlers.als
                Dim archived As New ToolStripMenuItem("Archived")
                AddHandler archived.Click, AddressOf handlers.alu
                Dim hidden As New ToolStripMenuItem("Hidden")
                AddHandler hidden.Click, AddressOf handlers.alw
                AddHandler properties.Click, AddressOf handlers.aly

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
                ProjectsPage = Await MainForm.FetchAndPopulateProjects(ProjectsPage)
            End Sub
        End Class

        ' Handlers of the project menu for one project: aky is its id, akz the read-only flag for
        ' Properties. Archive, Hide and Properties go through the scopes above.
        Friend NotInheritable Class db
            Public ala As ProjectMenuScope
            Public aky As Integer
            Public akz As Boolean

            Public Sub New(other As db)
                If other IsNot Nothing Then
                    ala = other.ala
                    aky = other.aky
                    akz = other.akz
                End If
            End Sub

            Private Function StatusScope() As ProjectStatusScope
                Return New ProjectStatusScope With {.ajz = ala, .ajy = New TagData With {.projectId = aky}}
            End Function

            Friend Sub alb(sender As Object, e As EventArgs)
                ala.MainForm.SetProjectActive(aky)
            End Sub

            Friend Sub ald(sender As Object, e As EventArgs)
                ala.MainForm.SetProjectRestricted(aky)
            End Sub

            Friend Sub alf(sender As Object, e As EventArgs)
                StatusScope().ArchiveProject()
            End Sub

            Friend Sub alh(sender As Object, e As EventArgs)
                StatusScope().HideProject()
            End Sub

            Friend Sub alj(sender As Object, e As EventArgs)
                Dim parent As ProjectStatusScope = StatusScope()
                Dim scope As New ProjectPropertiesScope(Nothing) With {.ProjectTag = parent.ajy, .EditorAccess = akz, .ParentScope = parent}
                scope.ShowProperties(sender, e)
            End Sub
        End Class

        ' The group menu's handlers: the same jobs as db, under their own field names.
        Friend NotInheritable Class dd
            Public alp As ProjectMenuScope
            Public aln As Integer
            Public alo As Boolean

            Public Sub New(other As dd)
                If other IsNot Nothing Then
                    alp = other.alp
                    aln = other.aln
                    alo = other.alo
                End If
            End Sub

            Private Function Handlers() As db
                Return New db(Nothing) With {.ala = alp, .aky = aln, .akz = alo}
            End Function

            Friend Sub alq(sender As Object, e As EventArgs)
                Handlers().alb(sender, e)
            End Sub

            Friend Sub als(sender As Object, e As EventArgs)
                Handlers().ald(sender, e)
            End Sub

            Friend Sub alu(sender As Object, e As EventArgs)
                Handlers().alf(sender, e)
            End Sub

            Friend Sub alw(sender As Object, e As EventArgs)
                Handlers().alh(sender, e)
            End Sub

            Friend Sub aly(sender As Object, e As EventArgs)
                Handlers().alj(sender, e)
            End Sub
        End Class

    End Class
End Namespace
