' Rebuilds a ListView's items from server data chosen by the TagData stored in its Tag, and wraps
' the REST calls that read, create and update global variables. RefreshControl notes the selected
' indexes and the top visible item, fetches either a project's spelling list or its file list,
' rebuilds the items, then restores selection and scroll by index. The variable functions each
' open an HttpClient with SavedToken as a bearer token against SiteURL and ApiPath. They report
' failures through TimedMessage on Status_Main for ten seconds, and return an empty dictionary or
' False rather than throwing.
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Async Sub, so callers cannot await it; the rebuild finishes only after the awaited fetch
    ''' returns, and lv.Tag must hold a TagData.
    ''' </summary>
    Public Async Sub RefreshControl(lv As ListView)
        Me.BS_checker += 1

        Dim tg As TagData = lv.Tag
        Dim userl As List(Of User) = tg.users
        Dim tgd As TagData = lv.Tag
        ' Selected indexes are captured before any Clear, since clearing drops the selection; the
        ' empty Catch means a failure here just leaves nothing to restore.
        Dim selItems As New List(Of Integer)()
        Try
            If lv.SelectedItems.Count > 0 Then
                For Each item As ListViewItem In lv.SelectedItems
                    selItems.Add(item.Index)
                Next
            End If
        Catch ex As Exception
        End Try
        ' Stays 0 for the SmallIcon spelling view, so the later TopItem restore is skipped there.
        Dim topIndex As Integer = 0

        ' TopItem exists only in List and Details views; the SmallIcon spelling list has none.
        If lv.Items.Count > 0 AndAlso (lv.View = View.List Or lv.View = View.Details) Then
            topIndex = lv.TopItem.Index
        End If

        Select Case tg.SectionClass
            Case "List"
                Dim proj As Project = Await FetchProjectDetails(tg.projectId)
                Dim lv_spellings As ListView = lv
                Select Case tg.SectionSubClass
                    Case "SpellingList"
                        ' The image list is set once; items use index 1 when confirmed and 0
                        ' otherwise, so YesNoMaybe must hold at least two images in that order.
                        If lv_spellings.SmallImageList Is Nothing Then
                            lv_spellings.SmallImageList = YesNoMaybe
                        End If
                        ' With no metadata the select exits before Clear, so the old items stay;
                        ' with metadata but no SpellingList the list is cleared and left empty.
                        If proj.metadata Is Nothing Then
                            Exit Select
                        End If
                        lv_spellings.Items.Clear()
                        If proj.metadata.SpellingList Is Nothing Then
                            Exit Select
                        End If
                        For Each spelling In proj.metadata.SpellingList
                            Dim lvi As New ListViewItem(spelling.Spelling)
                            If spelling.Confirmed Then
                                lvi.ImageIndex = 1
                                lvi.Tag = spelling
                            Else
                                lvi.ImageIndex = 0
                                lvi.Tag = spelling
                            End If
                            lv_spellings.Items.Add(lvi)
                        Next
                End Select
            Case "Library"
                ' Items are built off-screen after the await, so the visible list is cleared and
                ' refilled in one BeginUpdate/EndUpdate block without flicker.
                Dim templist As New List(Of ListViewItem)
                Dim proj_filelist As List(Of NFile) = Await FetchProjectFileList(tg.projectId)
                For Each fi As NFile In proj_filelist
                    ' Files without a SectionName entry, or whose section differs from
                    ' tg.SectionName, are skipped, as are files for which Make_LVI returns
                    ' Nothing.
                    If fi.MetadataDictionary.ContainsKey("SectionName") Then
                        Dim mdsn As String = fi.MetadataDictionary("SectionName").ToString
                        If mdsn = tg.SectionName Then
                            Dim lix = Make_LVI(fi, tg.lv_list(mdsn), userl)
                            If Not lix Is Nothing Then
                                templist.Add(lix)
                            End If
                        End If
                    End If
                Next
                lv.BeginUpdate()
                lv.Items.Clear()
                For Each lvi As ListViewItem In templist
                    lv.Items.Add(lvi.Clone)
                Next
                lv.EndUpdate()
        End Select
        ' Reselection is by position, not by item, so a reordered list selects whatever now sits
        ' there; an old index of 5 against a new count of 4 is simply skipped.
        If selItems.Count > 0 Then
            For Each index As Integer In selItems
                If index < lv.Items.Count Then
                    lv.Items(index).Selected = True
                End If
            Next
        End If
        Try
            ' Restores the scroll position by index; if setting TopItem still throws
            ' ArgumentOutOfRangeException, the list scrolls to its last item instead.
            If lv.Items.Count > 0 AndAlso topIndex >= 0 AndAlso topIndex < lv.Items.Count AndAlso (lv.View = View.List Or lv.View = View.Details) Then
                lv.TopItem = lv.Items(topIndex)
            End If
        Catch ex As ArgumentOutOfRangeException
            ' Handle or log the exception
            If lv.Items.Count > 0 Then
                lv.EnsureVisible(lv.Items.Count - 1)
            End If
        End Try
    End Sub
#Region "global_variables"
    ''' <summary>
    ''' Returns a dictionary keyed by KeyName; a duplicate KeyName makes dict.Add throw, which the
    ''' outer Catch turns into an empty dictionary plus a status message.
    ''' </summary>
    Private Async Function FetchAllVars() As Task(Of Dictionary(Of String, GlobalVariable))
        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", SavedToken)

            Try
                Using response As HttpResponseMessage = Await client.GetAsync($"{SiteURL}{ApiPath}/vars")
                    If response.IsSuccessStatusCode Then
                        Dim content As String = Await response.Content.ReadAsStringAsync()

                        Dim globalVariables As IEnumerable(Of GlobalVariable) = JsonConvert.DeserializeObject(Of List(Of GlobalVariable))(content)

                        Dim dict As Dictionary(Of String, GlobalVariable)
                        dict = New Dictionary(Of String, GlobalVariable)
                        For Each globalVariable In globalVariables
                            Dim newVar As New GlobalVariable()
                            newVar.KeyName = globalVariable.KeyName
                            newVar.Description = globalVariable.Description
                            ' String values are parsed as JSON, so a ValueJson of "{\"a\":1}"
                            ' becomes a parsed object, while non-string values are kept as
                            ' deserialized; a string that is not valid JSON fails the whole fetch
                            ' through the Catch.
                            If TypeOf globalVariable.ValueJson Is String Then
                                newVar.ValueJson = JsonConvert.DeserializeObject(globalVariable.ValueJson)
                            Else
                                newVar.ValueJson = globalVariable.ValueJson
                            End If
                            dict.Add(newVar.KeyName, newVar)
                        Next
                        Return dict
                    Else
                        TimedMessage(Status_Main, $"Failed to fetch global variables with status code: {response.StatusCode}", 10000)
                        Return New Dictionary(Of String, GlobalVariable)
                    End If
                End Using
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return New Dictionary(Of String, GlobalVariable)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Any 2xx status counts as success; the body is serialized with default settings, so unlike
    ''' UpdateVar it carries no type names.
    ''' </summary>
    Private Async Function CreateVar(newVar As GlobalVariable) As Task(Of Boolean)
        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", SavedToken)

            Dim jsonContent As String = JsonConvert.SerializeObject(newVar)

            Try
                Dim content As New StringContent(jsonContent, System.Text.Encoding.UTF8, "application/json")
                Using response As HttpResponseMessage = Await client.PostAsync($"{SiteURL}{ApiPath}/vars", content)
                    If response.IsSuccessStatusCode Then
                        Return True
                    Else
                        TimedMessage(Status_Main, $"Failed to create global variable with status code: {response.StatusCode}", 10000)
                        Return False
                    End If
                End Using
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return False
            End Try
        End Using
    End Function

    Private Async Function UpdateVar(keyName As String, updatedVar As GlobalVariable) As Task(Of Boolean)
        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", SavedToken)

            Dim settings As New JsonSerializerSettings()
            ' Auto writes a $type property wherever a value's runtime type differs from its
            ' declared type, so the PUT body can contain type names that the POST body does not.
            settings.TypeNameHandling = TypeNameHandling.Auto
            Dim jsonContent As String = JsonConvert.SerializeObject(updatedVar, settings)

            Try
                Dim content As New StringContent(jsonContent, System.Text.Encoding.UTF8, "application/json")
                ' The variable addressed is chosen by keyName in the path, which is independent of
                ' updatedVar.KeyName in the body, so the two need not match.
                Using response As HttpResponseMessage = Await client.PutAsync($"{SiteURL}{ApiPath}/vars/{keyName}", content)
                    If response.IsSuccessStatusCode Then
                        Return True
                    Else
                        TimedMessage(Status_Main, $"Failed to update global variable with status code: {response.StatusCode}", 10000)
                        Return False
                    End If
                End Using
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return False
            End Try
        End Using
    End Function
#End Region
End Class
End Namespace
