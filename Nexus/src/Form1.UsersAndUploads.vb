' Builds a user-management tab and handles project file listing and single-file uploads against a
' REST API, with each request sent on a new HttpClient carrying SavedToken as a bearer token.
' OpenUserManagementMenu either reselects an open tab marked with projectId -101 or builds one. To
' build it, it fetches the users endpoint and fills a sortable ListView, filtered by MyRole, with
' buttons for creating, editing and deleting users. Deleting removes the tab and calls the method
' again, so the list is fetched anew. FetchProjectFileList returns parsed file entries, or Nothing
' on failure. lv_uploadFile drives UploadFile, shows progress on the status strip's upload bar,
' then refreshes the list view. Failures are reported through TimedMessage on Status_Main rather
' than thrown.
Imports System.ComponentModel
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft

Namespace Nexus
    Partial Public Class Form1
        Inherits Form

        ''' <summary>
        ''' Async Sub, so callers cannot await it. The tab is only added after the users request has
        ''' finished, whether that request succeeded or failed.
        ''' </summary>
        Public Async Sub OpenUserManagementMenu()
            Dim found As Boolean = False
            ' A tag whose projectId is -101 marks the user-management tab. Selecting that tab and
            ' leaving keeps only one tab open and skips a second fetch.
            For Each disTab As ClosableTabPage In Tabs_Container.TabPages
                If Not disTab.Tag Is Nothing AndAlso CType(disTab.Tag, TagData).projectId = -101 Then

                    Tabs_Container.SelectedTab = disTab
                    Exit Sub
                End If
            Next

            'wasnt found so
            'generate needed TAG
            Dim userTabTagData As New TagData
            ' This sentinel must match the value checked in the loop above, or each call would add
            ' another user tab.
            userTabTagData.projectId = -101

            'generate the tab used, and then panel to build the UI on within it
            Dim userTab As New ClosableTabPage With {.Closable = True, .Text = "User Management   ", .Tag = userTabTagData}
            ' Dock 5 is DockStyle.Fill.
            Dim userPanel As New Panel With {.Dock = 5, .BackColor = AppTheme.BackColor(AppTheme.ThemeRole.Panel)}

            Dim userListView As New ListView With {
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .Dock = DockStyle.Fill,
            .BackColor = AppTheme.BackColor(AppTheme.ThemeRole.InputBackground),
            .ForeColor = AppTheme.ForeColor(AppTheme.ThemeRole.Text)
        }

            Dim usernameColumn As New ColumnHeader()
            usernameColumn.Text = "Username"
            ' A width of -2 sizes each column to its header text, because the columns are added
            ' before any rows exist.
            usernameColumn.Width = -2
            usernameColumn.TextAlign = HorizontalAlignment.Left
            ' The index in each ColumnInfo matches the column's position, 0 to 6. The subitems
            ' added below must follow the same order for each column to show and sort its own
            ' value.
            usernameColumn.Tag = New ColumnInfo(0, ListViewItemComparer.ValueType.StringValue)
            userListView.Columns.Add(usernameColumn)

            Dim nameColumn As New ColumnHeader()
            nameColumn.Text = "Display Name"
            nameColumn.Width = -2
            nameColumn.TextAlign = HorizontalAlignment.Left
            nameColumn.Tag = New ColumnInfo(1, ListViewItemComparer.ValueType.StringValue)
            userListView.Columns.Add(nameColumn)

            Dim emailColumn As New ColumnHeader()
            emailColumn.Text = "Email"
            emailColumn.Width = -2
            emailColumn.TextAlign = HorizontalAlignment.Left
            emailColumn.Tag = New ColumnInfo(2, ListViewItemComparer.ValueType.StringValue)
            userListView.Columns.Add(emailColumn)

            Dim shortcodeColumn As New ColumnHeader()
            shortcodeColumn.Text = "Shortcode"
            shortcodeColumn.Width = -2
            shortcodeColumn.TextAlign = HorizontalAlignment.Left
            shortcodeColumn.Tag = New ColumnInfo(3, ListViewItemComparer.ValueType.StringValue)
            userListView.Columns.Add(shortcodeColumn)

            Dim roleColumn As New ColumnHeader()
            roleColumn.Text = "Role"
            roleColumn.Width = -2
            roleColumn.TextAlign = HorizontalAlignment.Left
            roleColumn.Tag = New ColumnInfo(4, ListViewItemComparer.ValueType.StringValue)
            userListView.Columns.Add(roleColumn)

            Dim statusColumn As New ColumnHeader()
            statusColumn.Text = "Status"
            statusColumn.Width = -2
            statusColumn.TextAlign = HorizontalAlignment.Left
            statusColumn.Tag = New ColumnInfo(5, ListViewItemComparer.ValueType.StringValue)
            userListView.Columns.Add(statusColumn)

            Dim forcePasswordChangeColumn As New ColumnHeader()
            forcePasswordChangeColumn.Text = "Force Password Change"
            forcePasswordChangeColumn.Width = -2
            forcePasswordChangeColumn.TextAlign = HorizontalAlignment.Left
            forcePasswordChangeColumn.Tag = New ColumnInfo(6, ListViewItemComparer.ValueType.StringValue)
            userListView.Columns.Add(forcePasswordChangeColumn)

            Try
                Using client As New HttpClient()
                    client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

                    Dim responseMessage As HttpResponseMessage = Await client.GetAsync($"{SiteURL}{ApiPath}/users")

                    If responseMessage.IsSuccessStatusCode Then
                        Dim usersJson As String = Await responseMessage.Content.ReadAsStringAsync()

                        ' A JSON body of "null" yields Nothing here. The For Each would then
                        ' throw, and the Catch below reports it as an error.
                        Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(usersJson)

                        For Each listedUser As User In users
                            ' Users whose userId is 0 or less are never listed.
                            If listedUser.userId > 0 Then ' Skip iteration if userId is less than 1
                                Dim userItem As New ListViewItem(listedUser.username)
                                ' Populate additional columns here
                                If MyRole = Roles.Admin Then
                                    userItem.SubItems.Add(listedUser.DisplayName)
                                    userItem.SubItems.Add(listedUser.email)
                                    ' Shortcode comes from the user's metadata and falls back to
                                    ' "N/A" when the key is absent.
                                    userItem.SubItems.Add(If(listedUser.MetadataDictionary.ContainsKey("shortcode"), listedUser.MetadataDictionary("shortcode").ToString(), "N/A"))
                                    userItem.SubItems.Add(listedUser.role)
                                    userItem.SubItems.Add(listedUser.status)
                                    userItem.SubItems.Add(If(listedUser.forcePasswordChange, "Yes", "No"))
                                    userItem.Tag = listedUser ' Set the user object as the tag
                                    userListView.Items.Add(userItem)
                                ElseIf MyRole = Roles.Manager Then
                                    If listedUser.role = "User" Then
                                        userItem.SubItems.Add(listedUser.DisplayName)
                                        userItem.SubItems.Add(listedUser.email)
                                        userItem.SubItems.Add(If(listedUser.MetadataDictionary.ContainsKey("shortcode"), listedUser.MetadataDictionary("shortcode").ToString(), "N/A"))
                                        userItem.SubItems.Add(listedUser.role)
                                        userItem.SubItems.Add(listedUser.status)
                                        userItem.SubItems.Add(If(listedUser.forcePasswordChange, "Yes", "No"))
                                        userItem.Tag = listedUser ' Set the user object as the tag
                                        userListView.Items.Add(userItem)
                                    End If
                                End If
                            End If
                        Next

                    Else
                        ' On a non-success status the tab is still built, just with no rows.
                        TimedMessage(Status_Main, $"Failed To load users With status code {responseMessage.StatusCode}", 10000)
                    End If
                End Using
            Catch ex As Exception
                ' Handle any exceptions that occur during the request
                TimedMessage(Status_Main, $"An error occurred {ex.Message}", 10000)
            End Try

            Dim buttonsPanel As New Panel With {.Height = 50, .Dock = DockStyle.Bottom, .BackColor = AppTheme.BackColor(AppTheme.ThemeRole.Panel)}
            Dim addUserButton As New Button With {
            .Text = "Add User",
            .Dock = DockStyle.Right,
            .BackColor = AppTheme.BackColor(AppTheme.ThemeRole.Panel),
            .ForeColor = AppTheme.ForeColor(AppTheme.ThemeRole.Text)
        }
            AddHandler addUserButton.Click, AddressOf CreateUser

            Dim editUserButton As New Button With {
            .Text = "Edit User",
            .Dock = DockStyle.Right,
            .BackColor = AppTheme.BackColor(AppTheme.ThemeRole.Panel),
            .ForeColor = AppTheme.ForeColor(AppTheme.ThemeRole.Text)
        }
            ' UserEditorScope holds the list view and this form, so EditUser_Click can read the
            ' current selection. The same handler also serves double-clicks on a row.
            Dim userEditor As New UserEditorScope With {.UserListView = userListView, .MainForm = Me}
            AddHandler editUserButton.Click, AddressOf userEditor.EditUser_Click
            ' The button starts disabled because nothing is selected yet. The SelectedIndexChanged
            ' handler then enables it only when exactly one row is selected. The delete button is
            ' never toggled and checks the selection count itself.
            editUserButton.Enabled = userListView.SelectedItems.Count = 1

            Dim deleteUserButton As New Button With {
            .Text = "Delete User",
            .Dock = DockStyle.Right,
            .BackColor = AppTheme.BackColor(AppTheme.ThemeRole.Panel),
            .ForeColor = AppTheme.ForeColor(AppTheme.ThemeRole.Text)
        }
            AddHandler userListView.SelectedIndexChanged, Sub()
                                                              editUserButton.Enabled = userListView.SelectedItems.Count = 1
                                                          End Sub
            ' After any delete attempt, whether it succeeded, failed or threw, the tab is rebuilt
            ' so the list reflects the server.
            AddHandler deleteUserButton.Click, Async Sub()
                                                   ' Confirm, delete through the API, then reload the tab as opening it does.
                                                   If userListView.SelectedItems.Count <> 1 Then
                                                       MessageBox.Show("Please select a user to delete.")
                                                       Return
                                                   End If
                                                   ' Each Tag was set to its User when the rows were
                                                   ' filled, so the cast gives back that user's id and
                                                   ' name.
                                                   Dim doomedUser = CType(userListView.SelectedItems(0).Tag, User)
                                                   If MsgBox($"Are you sure you want to delete {doomedUser.username}?", MsgBoxStyle.YesNo, "Confirm deletion") <> MsgBoxResult.Yes Then Return
                                                   Try
                                                       Using client As New HttpClient()
                                                           client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)
                                                           ' The user is addressed by numeric userId in the
                                                           ' request path.
                                                           Dim response As HttpResponseMessage = Await client.DeleteAsync($"{SiteURL}{ApiPath}/users/{doomedUser.userId}")
                                                           TimedMessage(Status_Main, If(response.IsSuccessStatusCode, $"User {doomedUser.username} deleted.", $"Server Error: {response.ReasonPhrase}"), 10000)
                                                       End Using
                                                   Catch ex As Exception
                                                       TimedMessage(Status_Main, $"Error: {ex.Message}", 10000)
                                                   End Try
                                                   ' The old tab has to be removed first. Otherwise the
                                                   ' -101 check in OpenUserManagementMenu would find it
                                                   ' and just reselect it with stale rows.
                                                   Tabs_Container.TabPages.Remove(userTab)
                                                   ' Not awaited. OpenUserManagementMenu is an Async
                                                   ' Sub and runs on its own.
                                                   OpenUserManagementMenu()
                                               End Sub
            AddHandler userListView.ColumnClick, AddressOf SourceLV_Resort

            AddHandler userListView.DoubleClick, AddressOf userEditor.EditUser_Click

            ' Rows start sorted ascending by username (column 0) as strings.
            userListView.ListViewItemSorter = New ListViewItemComparer(0, SortOrder.Ascending, ListViewItemComparer.ValueType.StringValue, Nothing, Nothing)

            ' Only Admins get a delete button. All other roles get Add and Edit.
            If MyRole = Roles.Admin Then
                buttonsPanel.Controls.AddRange(New Control() {addUserButton, editUserButton, deleteUserButton})
            Else
                buttonsPanel.Controls.AddRange(New Control() {addUserButton, editUserButton})

            End If

            ' The Fill list comes first in the collection, so the Bottom-docked button panel is
            ' laid out first. The list then takes only the remaining space instead of running
            ' under the buttons.
            userPanel.Controls.AddRange(New Control() {userListView, buttonsPanel})

            userTab.Controls.Add(userPanel)
            Tabs_Container.TabPages.Add(userTab)
            Tabs_Container.SelectedTab = userTab
        End Sub

        ''' <summary>
        ''' Returns Nothing after a non-success status or any exception, and an empty list for an
        ''' empty JSON array. Callers must tell these apart. Entries that fail to convert to NFile
        ''' are dropped without notice.
        ''' </summary>
        Private Async Function FetchProjectFileList(projectId As Integer) As Task(Of List(Of NFile))
            Using client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

                Try
                    Dim response As HttpResponseMessage = Await client.GetAsync($"{SiteURL}{ApiPath}/projects/{projectId}/files")

                    If response.IsSuccessStatusCode Then
                        Dim responseContent As String = Await response.Content.ReadAsStringAsync()
                        ' A body that is not a JSON array makes Parse throw. The outer Catch then
                        ' reports it and returns Nothing.
                        Dim jsonArray As JArray = JArray.Parse(responseContent)

                        Dim fileList As New List(Of NFile)
                        For Each item As JObject In jsonArray
                            Try
                                Dim fileEntry As NFile = item.ToObject(Of NFile)()
                                fileList.Add(fileEntry)
                            Catch ex As Exception
                                'Entry couldn't be converted, skip it
                            End Try
                        Next

                        Return fileList
                    Else
                        TimedMessage(Status_Main, $"Failed to fetch file list with status code: {response.StatusCode}", 10000)
                        Return Nothing
                    End If
                Catch ex As Exception
                    TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                    Return Nothing
                End Try
            End Using
        End Function




        ''' <summary>
        ''' Uploads one file through UploadFile with the status strip's upload bar showing its progress,
        ''' then reloads the section's list through RefreshControl.
        ''' </summary>
        Private Async Function lv_uploadFile(projectId As Integer, lv As ListView, sectionName As String, file As FileInfo) As Task
            ' The bar is looked up by the name "tspb_Upload". If it is missing or of another type,
            ' the upload still runs without progress display.
            Dim bar = TryCast(Status_Main.Items("tspb_Upload"), TextOverlayToolStripProgressBar)
            If bar IsNot Nothing Then bar.Subtitle = file.Name
            ' The progress callback may fire off the UI thread, so BeginInvoke posts the bar
            ' update to the status strip's thread. Percent uses integer division, for example sent
            ' 512 of total 2048 gives 51200 \ 2048 = 25. Math.Max keeps a zero total from dividing
            ' by zero.
            Dim uploaded = Await UploadFile(file, sectionName, projectId, Sub(sent, total) Status_Main.BeginInvoke(Sub()
                                                                                                                   If bar IsNot Nothing Then bar.Value = CInt(sent * 100 \ Math.Max(1, total))
                                                                                                               End Sub))
            ' The list is refreshed only after a successful upload. A failure leaves it as it was
            ' and shows a message instead.
            If Not uploaded Then
                TimedMessage(Status_Main, $"{file.Name} failed to upload.", 10000)
                Return
            End If
            RefreshControl(lv)
        End Function

        ''' <summary>
        ''' Returns True only when the server answers with a success status. A missing or locked
        ''' file, a network error or an error status all give False, with no message from here, so
        ''' the caller decides how to report it.
        ''' </summary>
        Private Async Function UploadFile(ByVal fileInfo As FileInfo, ByVal sectionName As String, ByVal projectId As Integer, ByVal reportProgress As Action(Of Long, Long)) As Task(Of Boolean)
            Dim successful = False
            Try
                Using fileContent As New MultipartFormDataContent()

                    ' The file is opened read-only. Because the Await sits inside these Using
                    ' blocks, the stream stays open until the post has finished sending.
                    Using uploadStream As New System.IO.FileStream(fileInfo.FullName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        ' reportProgress is handed to ProgressableStreamContent together with the
                        ' stream. The sent/total pairs that lv_uploadFile turns into a percentage
                        ' come from there.
                        Dim fileStreamContent = New ProgressableStreamContent(uploadStream, reportProgress)

                        ' The file goes into the multipart form under the field name "file", with
                        ' its original file name.
                        fileContent.Add(fileStreamContent, "file", fileInfo.Name)
                        Using client As New HttpClient()
                            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)
                            ' The section name is escaped and placed in the request path.
                            Dim response As HttpResponseMessage = Await client.PostAsync($"{SiteURL}{ApiPath}/projects/{projectId}/sections/{Uri.EscapeDataString(sectionName)}/files", fileContent)

                            ' Check the response status code
                            If response.IsSuccessStatusCode Then
                                successful = True
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                'No point in having a message each time a file is skipped
            End Try
            Return successful
        End Function

    End Class
End Namespace
