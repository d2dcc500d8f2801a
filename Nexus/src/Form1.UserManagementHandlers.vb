' Handles Form1's user-list and file-list actions through small scope classes whose public fields
' must be filled before their handlers run. Editing a user takes the User stored in the selected
' list item's Tag, shows UsersForm modally, sends the edited data as JSON in a bearer-authorised
' PUT, then GETs the whole user list and rebuilds the ListView according to the current role. The
' file handlers copy a file's stored notes to the clipboard, open a transcript viewer with rich
' text and a plain-text fallback, or pass the selected file to Form1 for sending. The remaining
' classes relay HTTP progress counts to a callback and collect a process's output and error lines
' into StringBuilders.
Imports System.Net.Http
Imports System.Net.Http.Handlers
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Namespace Nexus
Partial Public Class Form1
    Inherits Form

    Partial Friend NotInheritable Class UserEditorScope
        ''' <summary>
        ''' The ListView whose single selected item supplies the User to edit, and which both
        ''' handlers clear and refill from the server after a save.
        ''' </summary>
        Public UserListView As ListView
        ''' <summary>
        ''' Form1 instance that supplies the token, site URL, API path, current role and status
        ''' label to both handlers.
        ''' </summary>
        Public MainForm As Form1

        ''' <summary>
        ''' Edit flow: selected User, then the UsersForm dialog, then a PUT of the edited data, then
        ''' a GET of all users that repopulates UserListView by MainForm.MyRole.
        ''' </summary>
        Friend Async Sub EditUser_Click(sender As Object, e As EventArgs)
            ' Zero selected items and several selected items both stop here with the same prompt.
            If UserListView.SelectedItems.Count <> 1 Then
                MessageBox.Show("Please select a user to edit.")
                Return
            End If
            ' TryCast yields Nothing when the Tag does not hold a User, which the check below
            ' reports.
            Dim selectedUser = TryCast(UserListView.SelectedItems(0).Tag, User)
            Dim editUser As UserCreation = selectedUser.CastAsUserCreation

            If selectedUser Is Nothing Then
                MainForm.TimedMessage(MainForm.Status_Main, $"Selected user could not be found.", 10000)
                Return
            End If
            ' Open a UsersForm modal with the user's current info
            Dim editForm As New UsersForm(editUser)
            editForm.StartPosition = FormStartPosition.CenterScreen
            ' Cancel, or any result other than OK, leaves both the server and the list untouched.
            If editForm.ShowDialog() <> DialogResult.OK Then
                Return
            End If
            Dim updatedUser As UserCreation = editForm.UserInfo
            Try
                ' Send PUT request to update user
                Dim token As String = MainForm.SavedToken
                Using client As New HttpClient()
                    client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                    ' updatedUser is sent as the JSON body, while the URL uses selectedUser.userId
                    ' from the list; for userId 42 the request goes to SiteURL plus ApiPath plus
                    ' /users/42.
                    Dim json As String = JsonConvert.SerializeObject(updatedUser)
                    Dim content As New StringContent(json, Encoding.UTF8, "application/json")
                    ' Adjust the URL as needed for your API
                    Dim response As HttpResponseMessage = Await client.PutAsync($"{MainForm.SiteURL}{MainForm.ApiPath}/users/{selectedUser.userId}", content)
                    ' A non-success status is shown with its reason phrase, and exceptions from
                    ' sending or serializing are caught below and shown with their message.
                    If response.IsSuccessStatusCode Then
                        ' The message names the username from the edited data, which can differ
                        ' from the name shown in the list.
                        MainForm.TimedMessage(MainForm.Status_Main, $"User {updatedUser.username} updated successfully!", 10000)
                    Else
                        MainForm.TimedMessage(MainForm.Status_Main, $"Server Error: {response.ReasonPhrase}", 10000)
                    End If
                End Using
            Catch ex As Exception
                MainForm.TimedMessage(MainForm.Status_Main, $"Error: {ex.Message}", 10000)
            End Try

            ' This block has its own Try, so the reload is attempted whatever happened to the PUT,
            ' and its failures get separate messages.
            Try
                Using client As New HttpClient()
                    client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", MainForm.SavedToken)
                    Dim response As HttpResponseMessage = Await client.GetAsync($"{MainForm.SiteURL}{MainForm.ApiPath}/users")
                    ' Items.Clear runs only after a successful status, so on a failed GET the
                    ' existing rows stay in place.
                    If response.IsSuccessStatusCode Then
                        ' Read the JSON response content as a string
                        Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                        ' Deserialize JSON to list of users
                        Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(jsonResponse)

                        ' Suspend ListView UI updates during the bulk insert
                        UserListView.SuspendLayout()
                        UserListView.Items.Clear()

                        ' Each row's columns in order: username, display name, email, the
                        ' shortcode metadata or N/A when absent, role, status, and Yes or No for
                        ' forcePasswordChange.
                        For Each userEntry As User In users
                            ' As on opening the tab, entries with a userId below 1 are never listed.
                            If userEntry.userId < 1 Then Continue For
                            ' Create ListViewItem for each user
                            Dim listItem As New ListViewItem(userEntry.username)
                            ' Admin lists every remaining entry, Manager lists only entries whose
                            ' role is User, and any other role is left with an emptied list. For
                            ' example, a Manager who receives entries with roles Admin, User and
                            ' Manager sees one row.
                            If MainForm.MyRole = Roles.Admin Then
                                listItem.SubItems.Add(userEntry.DisplayName)
                                listItem.SubItems.Add(userEntry.email)
                                listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                                listItem.SubItems.Add(userEntry.role)
                                listItem.SubItems.Add(userEntry.status)
                                listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                                ' Both edit handlers read this Tag back with TryCast, so it has to
                                ' stay the User object for a later edit to work.
                                listItem.Tag = userEntry ' Store User object in Tag property
                                UserListView.Items.Add(listItem)
                            Else
                                If MainForm.MyRole = Roles.Manager Then
                                    If userEntry.role = "User" Then
                                        listItem.SubItems.Add(userEntry.DisplayName)
                                        listItem.SubItems.Add(userEntry.email)
                                        listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                                        listItem.SubItems.Add(userEntry.role)
                                        listItem.SubItems.Add(userEntry.status)
                                        listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                                        listItem.Tag = userEntry ' Store User object in Tag property
                                        UserListView.Items.Add(listItem)
                                    End If
                                End If
                            End If

                        Next

                        ' Resume ListView UI updates
                        UserListView.ResumeLayout()
                    Else
                        MainForm.TimedMessage(MainForm.Status_Main, $"Failed To load users With status code {response.StatusCode}", 10000)
                    End If
                End Using
            Catch ex As Exception
                MainForm.TimedMessage(MainForm.Status_Main, $"An error occurred {ex.Message}", 10000)
            End Try
        End Sub
    End Class
    Partial Friend NotInheritable Class UserEditorScope
        ''' <summary>
        ''' This follows EditUser_Click step for step, so any change to the save or reload flow has
        ''' to be made in both handlers.
        ''' </summary>
        Friend Async Sub EditUserUnfiltered_Click(sender As Object, e As EventArgs)
            If UserListView.SelectedItems.Count <> 1 Then
                MessageBox.Show("Please select a user to edit.")
                Return
            End If
            Dim selectedUser = TryCast(UserListView.SelectedItems(0).Tag, User)
            Dim editUser As UserCreation = selectedUser.CastAsUserCreation

            If selectedUser Is Nothing Then
                MainForm.TimedMessage(MainForm.Status_Main, $"Selected user could not be found.", 10000)
                Return
            End If
            ' Open a UsersForm modal with the user's current info
            Dim editForm As New UsersForm(editUser)
            editForm.StartPosition = FormStartPosition.CenterScreen
            If editForm.ShowDialog() <> DialogResult.OK Then
                Return
            End If
            Dim updatedUser As UserCreation = editForm.UserInfo
            Try
                ' Send PUT request to update user
                Dim token As String = MainForm.SavedToken
                Using client As New HttpClient()
                    client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                    Dim json As String = JsonConvert.SerializeObject(updatedUser)
                    Dim content As New StringContent(json, Encoding.UTF8, "application/json")
                    ' Adjust the URL as needed for your API
                    Dim response As HttpResponseMessage = Await client.PutAsync($"{MainForm.SiteURL}{MainForm.ApiPath}/users/{selectedUser.userId}", content)
                    If response.IsSuccessStatusCode Then
                        MainForm.TimedMessage(MainForm.Status_Main, $"User {updatedUser.username} updated successfully!", 10000)
                    Else
                        MainForm.TimedMessage(MainForm.Status_Main, $"Server Error: {response.ReasonPhrase}", 10000)
                    End If
                End Using
            Catch ex As Exception
                MainForm.TimedMessage(MainForm.Status_Main, $"Error: {ex.Message}", 10000)
            End Try

            ' The reload runs even after a failed save, as in EditUser_Click.
            Try
                Using client As New HttpClient()
                    client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", MainForm.SavedToken)
                    Dim response As HttpResponseMessage = Await client.GetAsync($"{MainForm.SiteURL}{MainForm.ApiPath}/users")
                    If response.IsSuccessStatusCode Then
                        ' Read the JSON response content as a string
                        Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                        ' Deserialize JSON to list of users
                        Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(jsonResponse)

                        ' Suspend ListView UI updates during the bulk insert
                        UserListView.SuspendLayout()
                        UserListView.Items.Clear()

                        ' Unlike EditUser_Click, no userId check is made here, so entries with a
                        ' userId below 1 are listed too, under the same role rules.
                        For Each userEntry As User In users

                            ' Create ListViewItem for each user
                            Dim listItem As New ListViewItem(userEntry.username)
                            ' Same role rules and column order as the reload in EditUser_Click.
                            If MainForm.MyRole = Roles.Admin Then
                                listItem.SubItems.Add(userEntry.DisplayName)
                                listItem.SubItems.Add(userEntry.email)
                                listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                                listItem.SubItems.Add(userEntry.role)
                                listItem.SubItems.Add(userEntry.status)
                                listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                                listItem.Tag = userEntry ' Store User object in Tag property
                                UserListView.Items.Add(listItem)
                            Else
                                If MainForm.MyRole = Roles.Manager Then
                                    If userEntry.role = "User" Then
                                        listItem.SubItems.Add(userEntry.DisplayName)
                                        listItem.SubItems.Add(userEntry.email)
                                        listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                                        listItem.SubItems.Add(userEntry.role)
                                        listItem.SubItems.Add(userEntry.status)
                                        listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                                        listItem.Tag = userEntry ' Store User object in Tag property
                                        UserListView.Items.Add(listItem)
                                    End If
                                End If
                            End If

                        Next

                        ' Resume ListView UI updates
                        UserListView.ResumeLayout()
                    Else
                        MainForm.TimedMessage(MainForm.Status_Main, $"Failed To load users With status code {response.StatusCode}", 10000)
                    End If
                End Using
            Catch ex As Exception
                MainForm.TimedMessage(MainForm.Status_Main, $"An error occurred {ex.Message}", 10000)
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Adapts HTTP progress events to a plain callback that takes the transferred and total byte
    ''' counts.
    ''' </summary>
    Friend NotInheritable Class HttpProgressForwarder
        ''' <summary>
        ''' Called with bytes transferred first and total bytes second.
        ''' </summary>
        Public OnProgress As Action(Of Long, Long)
        Friend Sub HttpProgress_Changed(sender As Object, e As HttpProgressEventArgs)
            ' Forwards progress counts to OnProgress, for example 512 of 2048 bytes. OnProgress must
            ' be assigned before this handler is attached.
            OnProgress(e.BytesTransferred, e.TotalBytes.Value)
        End Sub
    End Class
    ''' <summary>
    ''' Holds the file ListView and its owning Form1 for the file-list handlers.
    ''' </summary>
    Friend NotInheritable Class FileListScope
        Public FileListView As ListView
        Public MainForm As Form1

        ''' <summary>
        ''' Ignores sender and e and runs SendToQuaraNo.
        ''' </summary>
        Friend Sub SendToQuaraNo_Click(sender As Object, e As EventArgs)
            SendToQuaraNo()
        End Sub

        ''' <summary>
        ''' Needs at least one selected item; only the first is used. Its Tag must be a TagData,
        ''' whose file goes to Form1.SendToQuaraNo_RoughDraft together with the ListView.
        ''' </summary>
        Friend Async Sub SendToQuaraNo()
            Dim selectedFile As NFile = CType(FileListView.SelectedItems(0).Tag, TagData).file
            Await MainForm.SendToQuaraNo_RoughDraft(selectedFile, FileListView)
        End Sub
    End Class
    ''' <summary>
    ''' Ties one NFile to its FileListScope, so the handlers reach the owning Form1 through
    ''' ListScope.MainForm.
    ''' </summary>
    Friend NotInheritable Class SelectedFileScope
        Public SelectedFile As NFile
        Public ListScope As FileListScope

        Friend Sub CopyNotes_Click(sender As Object, e As EventArgs)
            CopyNotes()
        End Sub

        Friend Sub CopyNotes()
            ' The "Notes" metadata holds a JSON LogBookSend. This copy passes False as the second
            ' argument, whereas CopyNotesWithTimecodes passes True; otherwise they are the same.
            Dim lbd As LogBookSend = JsonConvert.DeserializeObject(Of LogBookSend)(SelectedFile.MetadataDictionary("Notes"))
            ' The SpeakerBolding setting comes from inside the stored notes and is passed straight
            ' through.
            ListScope.MainForm.CopyToClipboardFromLogBookSend(lbd, False, lbd.SpeakerBolding)
        End Sub

        Friend Sub CopyNotesWithTimecodes_Click(sender As Object, e As EventArgs)
            CopyNotesWithTimecodes()
        End Sub

        Friend Sub CopyNotesWithTimecodes()
            Dim lbd As LogBookSend = JsonConvert.DeserializeObject(Of LogBookSend)(SelectedFile.MetadataDictionary("Notes"))
            ListScope.MainForm.CopyToClipboardFromLogBookSend(lbd, True, lbd.SpeakerBolding)
        End Sub

        Friend Sub ViewTranscript_Click(sender As Object, e As EventArgs)
            ViewTranscript()
        End Sub

        ''' <summary>
        ''' Attaches audit notes when they exist, then tries the rich-text transcript, and shows the
        ''' plain audited text if that fails.
        ''' </summary>
        Friend Sub ViewTranscript()
            Dim ctv As New QuaraNoTranscriptViewer(SelectedFile) ' Create an instance of the QuaraNoTranscriptViewer form
            ctv.Text = "RichText View (Audited)" ' Set the form title
            ' The key check and the blank check together skip deserialization when the entry is
            ' missing, Nothing, or only whitespace, leaving the viewer without audit notes.
            If SelectedFile.MetadataDictionary.ContainsKey("AuditNotes") Then
                If Not String.IsNullOrWhiteSpace(SelectedFile.MetadataDictionary("AuditNotes")?.ToString) Then
                    Dim auditnotes = JsonConvert.DeserializeObject(Of List(Of AuditEntry))(SelectedFile.MetadataDictionary("AuditNotes").ToString)
                    ctv.SetAuditNotes(auditnotes)
                End If
            End If

            Try
                ' Any exception from the BeautifiedRTF lookup, its ToString or LoadRTF sends
                ' control to the plain-text path.
                ctv.LoadRTF(SelectedFile.MetadataDictionary("BeautifiedRTF").ToString) 'Try LoadingRTF
            Catch ex As Exception
                ' The title is changed as well, so it names the format actually shown.
                ctv.Text = "PlainText View (Audited)" ' Set the form title
                ctv.Clear()
                ' This fallback is outside any Try, so an error here propagates out of
                ' ViewTranscript.
                ctv.LoadTxt(SelectedFile.MetadataDictionary("AuditPlain").ToString)
            End Try
            ' The viewer is modal and owned by the Form1 instance held in FileListScope.
            ctv.ShowDialog(ListScope.MainForm) ' Show the form as a dialog
        End Sub

    End Class

    ''' <summary>
    ''' Accumulates a process's redirected standard output one line at a time; Lines must be
    ''' assigned before the first event arrives.
    ''' </summary>
    Friend NotInheritable Class OutputLineCollector
        Public Lines As System.Text.StringBuilder
        Friend Sub Output_DataReceived(sender As Object, e As DataReceivedEventArgs)
            ' Process raises a final event with Data set to Nothing when the stream closes, and
            ' skipping it keeps an extra blank line out of Lines.
            If e.Data IsNot Nothing Then
                Lines.AppendLine(e.Data)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Same pattern for standard error, with its own StringBuilder so error lines stay apart from
    ''' output lines.
    ''' </summary>
    Friend NotInheritable Class ErrorLineCollector
        Public Lines As System.Text.StringBuilder
        Friend Sub Error_DataReceived(sender As Object, e As DataReceivedEventArgs)
            ' As in OutputLineCollector, the Nothing that marks end of stream is not appended.
            If e.Data IsNot Nothing Then
                Lines.AppendLine(e.Data)
            End If
        End Sub

    End Class

    Friend NotInheritable Class ef
    End Class

    Partial Friend NotInheritable Class ee
        Public apw As String
        Public apx As String
        Public apy As Form1.ef

        ''' <summary>
        ''' Copies apw and apx from other; when other is Nothing both stay Nothing. apy is not set
        ''' here, so it starts as Nothing.
        ''' </summary>
        Public Sub New(other As ee)
            If other IsNot Nothing Then
                apw = other.apw
                apx = other.apx
            End If
        End Sub
    End Class

End Class
End Namespace
