' Fetches server-side global variables over an authenticated HTTP API, uses one of them to poll
' for newer application releases, and posts new user accounts to the same API. FetchUpdates reads
' the "updates_v2" variable through FetchVarA and stores it in UpdateList. The timer handler then
' filters that list against ApplicationVersion, sets UpdateIsAvailable and ThisUpdateIsCritical,
' and notifies the user. The check runs only once NextCheckForUpdates has passed, and each run
' moves that time forward. The requests build their URLs from SiteURL and ApiPath and report HTTP
' failures and exceptions through TimedMessage on Status_Main.
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports Nexus.Form1.blogpostdata
Imports ScintillaNET
Imports WeifenLuo.WinFormsUI.Docking
Imports WinFormsApp1


Namespace Nexus
Partial Public Class Form1

#Region "Global Vars"

    ''' <summary>
    ''' Requests a named variable using the bearer SavedToken and returns it with ValueJson
    ''' converted to varType, or Nothing on a non-success status or any exception. The value may
    ''' arrive as a JSON string, which is parsed a second time, or as an already parsed JToken; any
    ''' other ValueJson is returned unchanged. A body of literal null deserializes to Nothing, so
    ''' reading ValueJson throws and the Catch returns Nothing.
    ''' </summary>
    Friend Async Function FetchVar(keyName As String, varType As Type) As Task(Of GlobalVariable)
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)
            Try
                Dim response As HttpResponseMessage = Await httpClient.GetAsync($"{SiteURL}{ApiPath}/vars/{keyName}")
                If response.IsSuccessStatusCode Then
                    Dim str As String = Await response.Content.ReadAsStringAsync()
                    ' TypeNameHandling.None lets varType, not type names in the payload, pick the
                    ' concrete type; the same settings and converter serve both the outer object
                    ' and the inner value.
                    Dim serializerSettings As New JsonSerializerSettings With {
                    .TypeNameHandling = TypeNameHandling.None
                }
                    serializerSettings.Converters.Add(New RectangleConverter())
                    Dim globalVar As GlobalVariable = JsonConvert.DeserializeObject(Of GlobalVariable)(str, serializerSettings)
                    If TypeOf globalVar.ValueJson Is String Then
                        globalVar.ValueJson = JsonConvert.DeserializeObject(CStr(globalVar.ValueJson), varType, serializerSettings)
                    ElseIf TypeOf globalVar.ValueJson Is JToken Then
                        globalVar.ValueJson = DirectCast(globalVar.ValueJson, JToken).ToObject(varType, JsonSerializer.Create(serializerSettings))
                    End If
                    Return globalVar
                Else
                    TimedMessage(Status_Main, $"Failed to fetch global variable with status code: {response.StatusCode}", 10000)
                    Return Nothing
                End If
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Does the same conversion as FetchVar, but authenticates with AppToken instead of SavedToken
    ''' and disposes the response when done; FetchUpdates uses this variant.
    ''' </summary>
    Friend Async Function FetchVarA(keyName As String, varType As Type) As Task(Of GlobalVariable)
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", AppToken)
            Try
                Using response As HttpResponseMessage = Await httpClient.GetAsync($"{SiteURL}{ApiPath}/vars/{keyName}")
                    If response.IsSuccessStatusCode Then
                        Dim str As String = Await response.Content.ReadAsStringAsync()
                        Dim serializerSettings As New JsonSerializerSettings With {
                        .TypeNameHandling = TypeNameHandling.None
                    }
                        serializerSettings.Converters.Add(New RectangleConverter())
                        Dim globalVar As GlobalVariable = JsonConvert.DeserializeObject(Of GlobalVariable)(str, serializerSettings)
                        If TypeOf globalVar.ValueJson Is String Then
                            globalVar.ValueJson = JsonConvert.DeserializeObject(CStr(globalVar.ValueJson), varType, serializerSettings)
                        ElseIf TypeOf globalVar.ValueJson Is JToken Then
                            globalVar.ValueJson = DirectCast(globalVar.ValueJson, JToken).ToObject(varType, JsonSerializer.Create(serializerSettings))
                        End If
                        Return globalVar
                    Else
                        TimedMessage(Status_Main, $"Failed to fetch global variable with status code: {response.StatusCode}", 10000)
                        Return Nothing
                    End If
                End Using
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return Nothing
            End Try
        End Using
    End Function

#End Region

#Region "Update List"

    Friend Async Function FetchUpdates() As Task
        ' Any failure in FetchVarA leaves UpdateList as an empty list rather than Nothing, so
        ' later code sees no releases.
        Dim response = Await FetchVarA("updates_v2", GetType(List(Of UpdateData)))
        If response IsNot Nothing AndAlso response.ValueJson IsNot Nothing Then
            UpdateList = response.ValueJson
        Else
            UpdateList = New List(Of UpdateData)
        End If
    End Function

    ''' <summary>
    ''' Runs on every timer tick but does nothing until NextCheckForUpdates has passed.
    ''' </summary>
    Private Async Sub tmr_CheckForUpdates_Tick(sender As Object, e As EventArgs) Handles tmr_CheckForUpdates.Tick
        If DateTime.Now <= NextCheckForUpdates Then Return
        ' Moved forward before the await, so ticks that arrive while the fetch is in flight return
        ' early instead of starting a second request.
        NextCheckForUpdates = DateTime.Now.AddMinutes(30)
        Await FetchUpdates()
        If UpdateList Is Nothing OrElse UpdateList.Count = 0 Then
            UpdateIsAvailable = False
            ThisUpdateIsCritical = False
            NextCheckForUpdates = DateTime.Now.AddMinutes(30)
            Return
        Else
            ' Sorted ascending, so Last is the highest version. With ApplicationVersion 3 and releases 4
            ' (critical) and 5 (not critical), the user is told about 5 as a normal update.
            Dim newer = UpdateList.
                        Where(Function(x) x.Version > ApplicationVersion).
                        OrderBy(Function(x) x.Version).
                        ToList()
            If newer.Count = 0 Then
                UpdateIsAvailable = False
                ThisUpdateIsCritical = False
                NextCheckForUpdates = DateTime.Now.AddMinutes(30)
                Return
            End If
            ' Only the highest newer release decides criticality; critical releases in between are
            ' ignored.
            Dim NexusUpdate = newer.Last
            UpdateIsAvailable = True
            ThisUpdateIsCritical = NexusUpdate.IsCritical
            If ThisUpdateIsCritical Then
                NotifyUser("A critical Nexus update is available." & vbCrLf & vbCrLf & "Please select ""Install Update"" from the main menu.")
                ' A critical update is announced again after 10 minutes and a normal one after 20,
                ' while no update waits 30.
                NextCheckForUpdates = DateTime.Now.AddMinutes(10)
            Else
                NotifyUser("A Nexus update is available." & vbCrLf & vbCrLf & "Select ""Install Update"" from the main menu.")
                NextCheckForUpdates = DateTime.Now.AddMinutes(20)
            End If
        End If
    End Sub

#End Region

#Region "Users"

    ''' <summary>
    ''' Posts a new account only when the dialog closes with OK; any other result does nothing.
    ''' NewUser is serialized to UTF-8 JSON with Newtonsoft and sent to the users endpoint with
    ''' SavedToken. A non-success status shows its reason phrase and an exception shows its message
    ''' in the status bar, so neither escapes this Async Sub.
    ''' </summary>
    Private Async Sub CreateUser(sender As Object, e As EventArgs)
        Dim frmUsers As New UsersForm(Nothing)
        frmUsers.StartPosition = FormStartPosition.CenterParent
        If frmUsers.ShowDialog() = DialogResult.OK Then
            Dim newUser As UserCreation = frmUsers.NewUser
            Try
                Dim token As String = SavedToken
                Using httpClient As New HttpClient()
                    httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                    Dim json As String = JsonConvert.SerializeObject(newUser)
                    Dim content As New StringContent(json, Encoding.UTF8, "application/json")
                    Dim response As HttpResponseMessage = Await httpClient.PostAsync($"{SiteURL}{ApiPath}/users", content)
                    If response.IsSuccessStatusCode Then
                        TimedMessage(Status_Main, $"User {newUser.username} created successfully!", 10000)
                    Else
                        TimedMessage(Status_Main, $"Server Error {response.ReasonPhrase}", 10000)
                    End If
                End Using
            Catch ex As Exception
                TimedMessage(Status_Main, $"Error {ex.Message}", 10000)
            End Try
        End If
    End Sub

#End Region

End Class
End Namespace
