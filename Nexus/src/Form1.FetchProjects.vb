Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Server"


    '   (▰˘◡˘▰)     S E R V E R     (▰˘◡˘▰)


    Private Async Function FetchRecycleBinContents() As Task(Of List(Of RecycleBinContent))
        ' Create a new HttpClient instance
        Using httpClient As New HttpClient()
            ' Set the authorization header with the user's token
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            ' The Try is inside the Using, so the client is disposed on every return path, and
            ' errors are shown in Status_Main rather than thrown.
            Try
                ' Construct the request URL
                Dim requestUrl As String = $"{SiteURL}{ApiPath}/recycleBinContents"

                ' Send a GET request to the API endpoint
                Dim response As HttpResponseMessage = Await httpClient.GetAsync(requestUrl)

                ' Ensure the request was successful
                If response.IsSuccessStatusCode Then
                    ' Read the response content as a string
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                    ' Deserialize the JSON response into a list of RecycleBinContent objects
                    Dim recycleBinContents As List(Of RecycleBinContent) = JsonConvert.DeserializeObject(Of List(Of RecycleBinContent))(responseBody)

                    ' Return the list of recycle bin contents
                    Return recycleBinContents
                Else
                    ' Handle failure
                    TimedMessage(Status_Main, $"Failed to fetch recycle bin contents with status code: {response.StatusCode}", 10000)
                    ' An empty list is also what an empty bin returns, so callers cannot tell
                    ' failure from no items.
                    Return New List(Of RecycleBinContent)() ' Return an empty list on failure
                End If
            Catch ex As Exception
                ' Handle exceptions
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return New List(Of RecycleBinContent)() ' Return an empty list on exception
            End Try
        End Using
    End Function
    Private Async Function FetchProjects() As Task(Of List(Of Project))
        ' Create a new HttpClient instance
        Using httpClient As New HttpClient()
            ' Set the authorization header with the user's token
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            Try
                ' Construct the request URL
                Dim requestUrl As String = $"{SiteURL}{ApiPath}/projects"

                ' Send a GET request to the API endpoint
                Dim response As HttpResponseMessage = Await httpClient.GetAsync(requestUrl)

                ' Ensure the request was successful
                If response.IsSuccessStatusCode Then
                    ' Read the response content as a string
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                    ' Deserialize the JSON response into a list of ProjectIn objects
                    Dim projectInList As List(Of ProjectIn) = JsonConvert.DeserializeObject(Of List(Of ProjectIn))(responseBody)

                    ' Create a new list of Project objects to convert to
                    Dim projectList As New List(Of Project)()

                    ' A body of "null" deserializes to Nothing, so this loop throws and the outer
                    ' Catch returns an empty list.
                    For Each input As ProjectIn In projectInList
                        ' Convert each ProjectIn object to a Project object
                        Try
                            ' Layout and metadata arrive as JSON strings and are parsed a second
                            ' time here. If either fails to parse, only that project is skipped,
                            ' so the returned list can be shorter than the server's.
                            Dim project As New Project With {
                                .projectId = input.projectId,
                                .projectName = input.projectName,
                                .Description = input.Description,
                                .Client = input.Client,
                                .DueDate = input.DueDate,
                                .Status = input.Status,
                                .Duration = input.Duration,
                                .language = input.language,
                                .Layout = JsonConvert.DeserializeObject(Of CLE_Root)(input.Layout),
                                .rootFolder = input.rootFolder,
                                .Users = input.Users,
                                .metadata = JsonConvert.DeserializeObject(Of ProjectMetadata)(input.metadata),
                                .visibility = input.visibility
                            }

                            'Add the converted project to the list
                            projectList.Add(project)
                        Catch ex As Exception
                        End Try
                    Next

                    ' Return the list of projects
                    MasterProjectList = projectList
                    ' MasterProjectList is replaced only here. On a failed status or an exception
                    ' it keeps its previous contents.
                    Return projectList
                Else
                    ' Handle failure
                    TimedMessage(Status_Main, $"Failed to fetch projects with status code: {response.StatusCode}", 10000)
                    ' The empty list here cannot be told apart from a server that has no projects.
                    Return New List(Of Project)() ' Return an empty list on failure
                End If
            Catch ex As Exception
                ' Handle exceptions
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return New List(Of Project)() ' Return an empty list on exception
            End Try
        End Using
    End Function
    Private Async Function FetchProjectDetails(projectId As Integer) As Task(Of Project)
        ' Create a new HttpClient instance
        Using httpClient As New HttpClient()
            ' Set the authorization header with the user's token
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            ' SavedToken is read on each call, so a changed token applies to the next request.
            Try
                ' Construct the request URL
                Dim requestUrl As String = $"{SiteURL}{ApiPath}/projects/{projectId}"

                ' Send a GET request to the API endpoint
                Dim response As HttpResponseMessage = Await httpClient.GetAsync(requestUrl)

                ' Ensure the request was successful
                If response.IsSuccessStatusCode Then
                    ' Read the response content as a string
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                    ' Deserialize the JSON response into a ProjectIn object
                    Dim projectin As ProjectIn = JsonConvert.DeserializeObject(Of ProjectIn)(responseBody)

                    ' Convert the ProjectIn object to a Project object
                    Dim project As New Project With {
                        .projectId = projectin.projectId,
                        .projectName = projectin.projectName,
                        .Description = projectin.Description,
                        .Client = projectin.Client,
                        .DueDate = projectin.DueDate,
                        .Status = projectin.Status,
                        .language = projectin.language,
                        .Duration = projectin.Duration,
                        .Layout = JsonConvert.DeserializeObject(Of CLE_Root)(projectin.Layout),
                        .rootFolder = projectin.rootFolder,
                        .Users = projectin.Users,
                        .metadata = JsonConvert.DeserializeObject(Of ProjectMetadata)(projectin.metadata),
                        .visibility = projectin.visibility
                    }
                    ' Return the project object
                    Return project
                Else
                    ' Handle failure
                    TimedMessage(Status_Main, $"Failed to fetch project with status code: {response.StatusCode}", 10000)
                    ' Callers must check for Nothing, since a failed status and an exception both
                    ' return it.
                    Return Nothing
                End If
            Catch ex As Exception
                ' Handle exceptions
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return Nothing
            End Try
        End Using
    End Function


    ''' <summary>
    ''' This is an Async Sub event handler, so the code after each Await resumes on the UI thread.
    ''' </summary>
    Private Async Sub Tabs_Container_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tabs_Container.SelectedIndexChanged
        ' Refreshing on selection happens only while the refresh timer is enabled.
        If tmr_refresh.Enabled Then
            Dim sTab As ClosableTabPage = Tabs_Container.SelectedTab
            If sTab IsNot Nothing AndAlso sTab.Tag IsNot Nothing Then
                ' Every tab that has a Tag must carry a TagData, or this conversion throws inside
                ' an Async Sub.
                Dim d As TagData = sTab.Tag
                ' A projectId of 0 marks the project-list tab and a positive id marks a single
                ' project's field tab. Any other value reaches Case Else.
                Select Case d.projectId
                    Case 0
                        ' The comparison is strict, so a deadline equal to Now waits for a later
                        ' selection.
                        If d.NextRefresh < Now Then
                            ' Refreshserver
                            Dim pag As ClosableTabPage = Await FetchAndPopulateProjects(sTab)
                            ' The new deadline is written to the page the fetch returns, which may
                            ' not be the tab that was selected.
                            sTab = pag
                            ' The deadline is set after the fetch finishes, so the interval counts
                            ' from completion. For example, a RefreshInterval of 60000 means no
                            ' reload until a minute later.
                            sTab.Tag = EditTagData(sTab.Tag, "NextRefresh", Now.AddMilliseconds(RefreshInterval))
                        End If
                    Case > 0
                        If d.NextRefresh < Now Then
                            ' Refreshfields
                            Dim tlp As TableLayoutPanel = CType(d.tlp, TableLayoutPanel)
                            RefreshControl(tlp)
                            sTab.Tag = EditTagData(sTab.Tag, "NextRefresh", Now.AddMilliseconds(RefreshInterval))
                        End If
                    Case Else
                        Application.DoEvents()
                End Select

            End If
        End If
    End Sub


#End Region
End Class
End Namespace
