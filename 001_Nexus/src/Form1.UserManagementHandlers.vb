Imports System.Net.Http
Imports System.Net.Http.Handlers
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Namespace Nexus
Partial Public Class Form1
    Inherits Form

    Partial Friend NotInheritable Class dx
        Public aoy As ListView
        Public apa As Form1

        Friend Async Sub apb(sender As Object, e As EventArgs)
            ' Exactly one user must be selected; a multi-selection is rejected just like an empty
            ' one.
            If aoy.SelectedItems.Count <> 1 Then
                MessageBox.Show("Please select a user to edit.")
                Return
            End If
            ' TryCast yields Nothing when the Tag holds something other than a User.
            Dim selectedUser = TryCast(aoy.SelectedItems(0).Tag, User)
            Dim editUser As UserCreation = selectedUser.CastAsUserCreation

            If selectedUser Is Nothing Then
                apa.TimedMessage(apa.Status_Main, $"Selected user could not be found.", 10000)
                Return
            End If
            ' Open a UsersForm modal with the user's current info
            Dim editForm As New UsersForm(editUser)
            editForm.StartPosition = FormStartPosition.CenterScreen
            ' Any result other than OK, including closing the dialog, ends here with no request
            ' sent and no reload.
            If editForm.ShowDialog() <> DialogResult.OK Then
                Return
            End If
            Dim updatedUser As UserCreation = editForm.UserInfo
            Try
                ' Send PUT request to update user
                Dim token As String = apa.SavedToken
                Dim client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                Dim json As String = JsonConvert.SerializeObject(updatedUser)
                Dim content As New StringContent(json, Encoding.UTF8, "application/json")
                ' Adjust the URL as needed for your API
                Dim response As HttpResponseMessage = Await client.PutAsync($"{apa.SiteURL}{apa.ApiPath}/users/{selectedUser.userId}", content)
                If response.IsSuccessStatusCode Then
                    apa.TimedMessage(apa.Status_Main, $"User {updatedUser.username} updated successfully!", 10000)
                Else
                    apa.TimedMessage(apa.Status_Main, $"Server Error: {response.ReasonPhrase}", 10000)
                End If
            Catch ex As Exception
                apa.TimedMessage(apa.Status_Main, $"Error: {ex.Message}", 10000)
            End Try

            ' This reload runs whether the PUT succeeded, returned an error status or threw, so
            ' the list always shows what the server holds after the attempt.
            Try
                Dim client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apa.SavedToken)
                Dim response As HttpResponseMessage = Await client.GetAsync($"{apa.SiteURL}{apa.ApiPath}/users")
                If response.IsSuccessStatusCode Then
                    ' Read the JSON response content as a string
                    Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                    ' Deserialize JSON to list of users
                    Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(jsonResponse)

                    ' Suspend ListView UI updates during the bulk insert
                    aoy.SuspendLayout()
                    ' Items are cleared before rebuilding, so any earlier Tag references are
                    ' dropped. If the role is neither Admin nor Manager, the list stays empty.
                    aoy.Items.Clear()

                    For Each userEntry As User In users
                        ' As on opening the tab, entries with a userId below 1 are never listed.
                        If userEntry.userId < 1 Then Continue For
                        ' Create ListViewItem for each user
                        Dim listItem As New ListViewItem(userEntry.username)
                        ' Admins get every user. Managers get only entries whose role string is
                        ' exactly "User". The column order below must match the ListView's column
                        ' headers.
                        If apa.MyRole = Roles.Admin Then
                            listItem.SubItems.Add(userEntry.DisplayName)
                            listItem.SubItems.Add(userEntry.email)
                            ' Users without a "shortcode" metadata key show "N/A" rather than
                            ' failing the lookup.
                            listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                            listItem.SubItems.Add(userEntry.role)
                            listItem.SubItems.Add(userEntry.status)
                            listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                            ' The edit handlers read this Tag back with TryCast, so it must stay a
                            ' User object.
                            listItem.Tag = userEntry ' Store User object in Tag property
                            aoy.Items.Add(listItem)
                        Else
                            If apa.MyRole = Roles.Manager Then
                                If userEntry.role = "User" Then
                                    listItem.SubItems.Add(userEntry.DisplayName)
                                    listItem.SubItems.Add(userEntry.email)
                                    listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                                    listItem.SubItems.Add(userEntry.role)
                                    listItem.SubItems.Add(userEntry.status)
                                    listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                                    listItem.Tag = userEntry ' Store User object in Tag property
                                    aoy.Items.Add(listItem)
                                End If
                            End If
                        End If

                    Next

                    ' Resume ListView UI updates
                    aoy.ResumeLayout()
                Else
                    apa.TimedMessage(apa.Status_Main, $"Failed To load users With status code {response.StatusCode}", 10000)
                End If
            Catch ex As Exception
                apa.TimedMessage(apa.Status_Main, $"An error occurred {ex.Message}", 10000)
            End Try
        End Sub
    End Class
    Partial Friend NotInheritable Class dx
        ''' <summary>
        ''' This follows apb step for step, so any change to the save or reload flow has to be made
        ''' in both handlers.
        ''' </summary>
        Friend Async Sub apd(sender As Object, e As EventArgs)
            If aoy.SelectedItems.Count <> 1 Then
                MessageBox.Show("Please select a user to edit.")
                Return
            End If
            Dim selectedUser = TryCast(aoy.SelectedItems(0).Tag, User)
            Dim editUser As UserCreation = selectedUser.CastAsUserCreation

            If selectedUser Is Nothing Then
                apa.TimedMessage(apa.Status_Main, $"Selected user could not be found.", 10000)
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
                Dim token As String = apa.SavedToken
                Dim client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)
                Dim json As String = JsonConvert.SerializeObject(updatedUser)
                Dim content As New StringContent(json, Encoding.UTF8, "application/json")
                ' Adjust the URL as needed for your API
                Dim response As HttpResponseMessage = Await client.PutAsync($"{apa.SiteURL}{apa.ApiPath}/users/{selectedUser.userId}", content)
                If response.IsSuccessStatusCode Then
                    apa.TimedMessage(apa.Status_Main, $"User {updatedUser.username} updated successfully!", 10000)
                Else
                    apa.TimedMessage(apa.Status_Main, $"Server Error: {response.ReasonPhrase}", 10000)
                End If
            Catch ex As Exception
                apa.TimedMessage(apa.Status_Main, $"Error: {ex.Message}", 10000)
            End Try

            ' The reload runs even after a failed save, as in apb.
            Try
                Dim client As New HttpClient()
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", apa.SavedToken)
                Dim response As HttpResponseMessage = Await client.GetAsync($"{apa.SiteURL}{apa.ApiPath}/users")
                If response.IsSuccessStatusCode Then
                    ' Read the JSON response content as a string
                    Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()

                    ' Deserialize JSON to list of users
                    Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(jsonResponse)

                    ' Suspend ListView UI updates during the bulk insert
                    aoy.SuspendLayout()
                    ' Clearing first means a user or role that no longer qualifies disappears from
                    ' the list.
                    aoy.Items.Clear()

                    For Each userEntry As User In users

                        ' Create ListViewItem for each user
                        Dim listItem As New ListViewItem(userEntry.username)
                        If apa.MyRole = Roles.Admin Then
                            listItem.SubItems.Add(userEntry.DisplayName)
                            listItem.SubItems.Add(userEntry.email)
                            listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                            listItem.SubItems.Add(userEntry.role)
                            listItem.SubItems.Add(userEntry.status)
                            listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                            listItem.Tag = userEntry ' Store User object in Tag property
                            aoy.Items.Add(listItem)
                        Else
                            If apa.MyRole = Roles.Manager Then
                                ' The filter compares the role name as a plain string, so the
                                ' server's spelling of "User" must match.
                                If userEntry.role = "User" Then
                                    listItem.SubItems.Add(userEntry.DisplayName)
                                    listItem.SubItems.Add(userEntry.email)
                                    listItem.SubItems.Add(If(userEntry.MetadataDictionary.ContainsKey("shortcode"), userEntry.MetadataDictionary("shortcode").ToString(), "N/A"))
                                    listItem.SubItems.Add(userEntry.role)
                                    listItem.SubItems.Add(userEntry.status)
                                    listItem.SubItems.Add(If(userEntry.forcePasswordChange, "Yes", "No")) ' Add force password change status
                                    listItem.Tag = userEntry ' Store User object in Tag property
                                    aoy.Items.Add(listItem)
                                End If
                            End If
                        End If

                    Next

                    ' Resume ListView UI updates
                    aoy.ResumeLayout()
                Else
                    apa.TimedMessage(apa.Status_Main, $"Failed To load users With status code {response.StatusCode}", 10000)
                End If
            Catch ex As Exception
                apa.TimedMessage(apa.Status_Main, $"An error occurred {ex.Message}", 10000)
            End Try
        End Sub
    End Class
    Friend NotInheritable Class dy
        Public ape As Action(Of Long, Long)
        Friend Sub apf(sender As Object, e As HttpProgressEventArgs)
            ' Forwards progress counts to ape, for example 512 of 2048 bytes. ape must be assigned
            ' before this handler is attached.
            ape(e.BytesTransferred, e.TotalBytes.Value)
        End Sub
    End Class
    Friend NotInheritable Class dz
        Public apg As ListView
        Public aph As Form1

        Friend Sub api(sender As Object, e As EventArgs)
            apj()
        End Sub

        Friend Async Sub apj()
            ' Only the first selected item is used, and its Tag must be a TagData.
            Dim selectedFile As NFile = CType(apg.SelectedItems(0).Tag, TagData).file
            ' Because this is an Async Sub, the click handler returns at the first await while the
            ' send continues.
            Await aph.SendToQuaraNo_RoughDraft(selectedFile, apg)
        End Sub
    End Class
    Friend NotInheritable Class eb
        Public apk As NFile
        Public apl As dz

        Friend Sub apm(sender As Object, e As EventArgs)
            apn()
        End Sub

        Friend Sub apn()
            ' The "Notes" metadata holds a JSON LogBookSend. This copy passes False as the second
            ' argument, whereas app passes True; otherwise they are the same.
            Dim lbd As LogBookSend = JsonConvert.DeserializeObject(Of LogBookSend)(apk.MetadataDictionary("Notes"))
            apl.aph.CopyToClipboardFromLogBookSend(lbd, False, lbd.SpeakerBolding)
        End Sub

        Friend Sub apo(sender As Object, e As EventArgs)
            app()
        End Sub

        Friend Sub app()
            Dim lbd As LogBookSend = JsonConvert.DeserializeObject(Of LogBookSend)(apk.MetadataDictionary("Notes"))
            apl.aph.CopyToClipboardFromLogBookSend(lbd, True, lbd.SpeakerBolding)
        End Sub

        Friend Sub apq(sender As Object, e As EventArgs)
            apr()
        End Sub

        Friend Sub apr()
            Dim ctv As New QuaraNoTranscriptViewer(apk) ' Create an instance of the QuaraNoTranscriptViewer form
            ctv.Text = "RichText View (Audited)" ' Set the form title
            ' AuditNotes are optional. When the key is missing, null or whitespace, the viewer
            ' opens without them.
            If apk.MetadataDictionary.ContainsKey("AuditNotes") Then
                If Not String.IsNullOrWhiteSpace(apk.MetadataDictionary("AuditNotes")?.ToString) Then
                    Dim auditnotes = JsonConvert.DeserializeObject(Of List(Of AuditEntry))(apk.MetadataDictionary("AuditNotes").ToString)
                    ctv.SetAuditNotes(auditnotes)
                End If
            End If

            ' Any exception while loading the RTF switches to the plain-text audit. The title is
            ' changed and the viewer cleared first, so no partial RTF remains.
            Try
                ctv.LoadRTF(apk.MetadataDictionary("BeautifiedRTF").ToString) 'Try LoadingRTF
            Catch ex As Exception
                ctv.Text = "PlainText View (Audited)" ' Set the form title
                ctv.Clear()
                ctv.LoadTxt(apk.MetadataDictionary("AuditPlain").ToString)
            End Try
            ' The viewer is modal and owned by the Form1 instance held in dz.
            ctv.ShowDialog(apl.aph) ' Show the form as a dialog
        End Sub

    End Class

    Friend NotInheritable Class ec
        Public aps As System.Text.StringBuilder
        Friend Sub apt(sender As Object, e As DataReceivedEventArgs)
            ' A Process raises this event with Data = Nothing when the output stream closes; that
            ' end signal is skipped rather than appended.
            If e.Data IsNot Nothing Then
                aps.AppendLine(e.Data)
            End If
        End Sub

    End Class

    Friend NotInheritable Class ed
        Public apu As System.Text.StringBuilder
        Friend Sub apv(sender As Object, e As DataReceivedEventArgs)
            ' As in ec, the Nothing that marks end of stream is not appended.
            If e.Data IsNot Nothing Then
                apu.AppendLine(e.Data)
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
        ''' Only apw and apx are copied. apy is left Nothing on the new instance. Passing Nothing
        ''' yields an instance whose fields are all Nothing.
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
