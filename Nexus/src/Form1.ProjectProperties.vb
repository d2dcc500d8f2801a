' Lets the user edit a project's properties and change its visibility from the main form.
' ShowProjectProperties fetches the project and shows it in a modal HearingPropertiesBox. If the
' user accepts, it sends the edited fields and the project metadata as JSON in a PUT to the
' projects endpoint. The four visibility methods pass a status string to UpdateProjectVisibility,
' and Archived and Hidden first need a Yes confirmation. After any successful save or change,
' every tab whose TagData has projectId 0 is repopulated through FetchAndPopulateProjects.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Async Sub ShowProjectProperties(projectId As Integer, dialogData As Object, dialogOptions As Object)

        Dim project As Project = Await FetchProjectDetails(projectId)
        Dim existingMetadata As ProjectMetadata = project.metadata

        Dim propertiesBox As New HearingPropertiesBox(project, dialogData, dialogOptions)
        Dim result As DialogResult

        ' Invoke runs ShowDialog on the form's thread and blocks until the dialog closes, so
        ' result is set before it is checked below.
        Invoke(New Action(Sub() result = propertiesBox.ShowDialog()))

        If result = DialogResult.OK Then

            Dim details As Project = propertiesBox.ProjectDetails

            ' These defaults have empty lists and a fixed five-category order. They are only sent
            ' when the fetched project has no metadata; otherwise the existing object replaces
            ' them whole.
            Dim metadata As New ProjectMetadata With {
                .SpellingList = New List(Of Spellings),
                .HearingInfo = New HearingInformation(),
                .Participants = New List(Of Participant),
                .Glossary = New List(Of GlossaryEntry),
                .ParticipantLayout = New ParticipantLayout() With {
                    .CategoryOrder = New List(Of String) From {"Panel", "Staff", "Counsel", "Witnesses", "Other"}
                }
            }

            If existingMetadata IsNot Nothing Then
                metadata = existingMetadata
            End If

            ' Serializing and then deserializing the metadata builds a separate object graph, so
            ' the request carries a snapshot rather than the instance held by the fetched project.
            Dim creation As New ProjectCreation With {
                .projectId = details.projectId,
                .projectName = details.projectName,
                .Description = details.Description,
                .Client = details.Client,
                .DueDate = details.DueDate,
                .Status = details.Status,
                .language = details.language,
                .Duration = details.Duration,
                .Users = details.Users,
                .Layout = details.Layout,
                .metadata = JsonConvert.DeserializeObject(Of ProjectMetadata)(JsonConvert.SerializeObject(metadata)),
                .visibility = details.visibility
            }

            ' The PUT target comes from the dialog's ProjectDetails, not from the projectId
            ' argument passed to this method.
            Dim updatedId As Integer = creation.projectId

            Try
                Dim token As String = SavedToken

                Using client As New HttpClient()
                    client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)

                    ' With Include, null properties are written as explicit JSON nulls instead of
                    ' being left out of the request body.
                    Dim settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Include}
                    Dim json As String = JsonConvert.SerializeObject(creation, settings)
                    Dim content As New StringContent(json, Encoding.UTF8, "application/json")

                    ' For example, an id of 42 gives SiteURL followed by ApiPath and
                    ' "/projects/42".
                    Using response As HttpResponseMessage = Await client.PutAsync($"{SiteURL}{ApiPath}/projects/{updatedId}", content)

                        If response.IsSuccessStatusCode Then
                            TimedMessage(Status_Main, "Project saved successfully!", 10000)

                            ' Only tabs tagged with projectId 0 are reloaded, and tabs tagged with
                            ' any other id are left unchanged.
                            For Each projectTab As ClosableTabPage In Tabs_Container.TabPages
                                If CType(projectTab.Tag, TagData).projectId = 0 Then
                                    projectTab = Await FetchAndPopulateProjects(projectTab)
                                End If
                            Next
                        Else
                            ' A non-success status is reported by its reason phrase for ten
                            ' seconds, and no tabs are refreshed.
                            TimedMessage(Status_Main, $"Server Error {response.ReasonPhrase}", 10000)
                        End If
                    End Using
                End Using

            Catch ex As Exception
                ' This catch covers the token lookup, serialization and the request. The earlier
                ' fetch and the dialog are outside this Try.
                TimedMessage(Status_Main, $"Error {ex.Message}", 10000)
            End Try

        End If

        ' The dialog is disposed after both OK and cancel.
        propertiesBox.Dispose()

    End Sub

    ''' <summary>
    ''' This sends "Active" without asking the user, and the status message and tab refresh only
    ''' happen when UpdateProjectVisibility returns True.
    ''' </summary>
    Private Async Sub SetProjectActive(projectId As Integer)
        If Await UpdateProjectVisibility("Active", projectId) Then
            TimedMessage(Status_Main, "Project status changed to 'Active'.", 5000)

            For Each projectTab As ClosableTabPage In Tabs_Container.TabPages
                If CType(projectTab.Tag, TagData).projectId = 0 Then
                    projectTab = Await FetchAndPopulateProjects(projectTab)
                End If
            Next
        End If
    End Sub

    Private Async Sub SetProjectRestricted(projectId As Integer)
        If Await UpdateProjectVisibility("Restricted", projectId) Then
            TimedMessage(Status_Main, "Project status changed to 'Restricted'.", 5000)

            For Each projectTab As ClosableTabPage In Tabs_Container.TabPages
                If CType(projectTab.Tag, TagData).projectId = 0 Then
                    projectTab = Await FetchAndPopulateProjects(projectTab)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any answer other than Yes leaves the project untouched and makes no request.
    ''' </summary>
    Private Async Sub ArchiveProject(projectId As Integer)
        If MsgBox("If you archive this project, you will require an Administrator to reactivate it." & vbCrLf & vbCrLf & "Are you sure?", MsgBoxStyle.YesNo, "Warning") = MsgBoxResult.Yes Then
            If Await UpdateProjectVisibility("Archived", projectId) Then
                TimedMessage(Status_Main, "Project status changed to 'Archived'.", 5000)

                For Each projectTab As ClosableTabPage In Tabs_Container.TabPages
                    If CType(projectTab.Tag, TagData).projectId = 0 Then
                        projectTab = Await FetchAndPopulateProjects(projectTab)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, the only request sent from here is the "Hidden" visibility update.
    ''' </summary>
    Private Async Sub HideProject(projectId As Integer)
        If MsgBox("All project-related files will be permanently deleted!" & vbCrLf & vbCrLf & "Are you sure?", MsgBoxStyle.YesNo, "Warning") = MsgBoxResult.Yes Then
            If Await UpdateProjectVisibility("Hidden", projectId) Then
                TimedMessage(Status_Main, "Project status changed to 'Hidden'.", 5000)

                For Each projectTab As ClosableTabPage In Tabs_Container.TabPages
                    If CType(projectTab.Tag, TagData).projectId = 0 Then
                        projectTab = Await FetchAndPopulateProjects(projectTab)
                    End If
                Next
            End If
        End If
    End Sub

End Class
End Namespace
