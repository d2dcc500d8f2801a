Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json


Namespace Nexus
Partial Public Class Form1
    Inherits Form

    Private uploadQueueEmptiedAttached As Boolean

    ''' <summary>
    ''' Opens the properties dialog that matches the section's file type. On OK it saves the
    ''' changes, then reloads the whole project file list and rebuilds this section's view.
    ''' </summary>
    Private Async Sub PropertiesItem_Click(sender As Object, e As EventArgs)
        Dim ContextMenu As ContextMenuStrip = CType(CType(sender, ToolStripMenuItem).Owner, ContextMenuStrip)
        Dim tag As TagData = CType(ContextMenu.Tag, TagData)
        ' SelectedItems(0) needs at least one selected item. With several selected, only the first
        ' one is edited.
        Dim file As NFile = CType(tag.ListView.SelectedItems(0).Tag, TagData).file
        Dim users As List(Of User) = tag.ListView.Tag.users

        ' The dialog type comes from the list view's own Tag, not from the context menu's Tag.
        Select Case CType(tag.ListView.Tag, TagData).SectionSubClass

            ' Only the AudioVideo dialog is given the user list.
            Case = "AudioVideo"
                ' Create a new instance of the AV_FileProperties form and pass the file
                Dim FileProperties As New AV_FileProperties(file, users, Nothing)

                ' If the dialog is confirmed, update the file properties
                If FileProperties.ShowDialog() = DialogResult.OK Then
                    ' Get the updated properties
                    Dim updatedProperties As NFile = FileProperties.UpdatedProperties

                    ' Update the file properties
                    If Await UpdateFileProperties(updatedProperties, tag.projectId, updatedProperties.fileId) Then

                        ' Show a success message
                        TimedMessage(Status_Main, "File properties updated successfully.", 10000)

                        ' Refresh the ListView
                        tag.ListView.SuspendLayout()

                        ' Fetch the updated file list
                        Dim updatedFileList As List(Of NFile) = Await FetchProjectFileList(tag.projectId)

                        ' Clear the ListView
                        tag.ListView.Items.Clear()

                        ' Add the updated files to the ListView
                        For Each fileItem As NFile In updatedFileList
                            ' The fetch returns files from every section of the project. Files
                            ' with no SectionName entry, or one for another section, are left out
                            ' of this view.
                            If fileItem.MetadataDictionary.ContainsKey("SectionName") Then
                                If fileItem.MetadataDictionary("SectionName").ToString = tag.SectionName Then
                                    Create_LVI(fileItem, tag.ListView, tag.users)
                                End If
                            End If
                        Next
                        ' SuspendLayout runs only after a successful save, so each ResumeLayout is
                        ' paired with it inside the same branch.
                        tag.ListView.ResumeLayout()
                    End If
                End If

            Case = "Document"
                ' Create a new instance of the Document_FileProperties form and pass the file
                Dim FileProperties As New Document_FileProperties(file, Nothing)

                ' If the dialog is confirmed, update the file properties
                If FileProperties.ShowDialog() = DialogResult.OK Then
                    ' Get the updated properties
                    Dim updatedProperties As NFile = FileProperties.UpdatedProperties

                    ' Update the file properties
                    If Await UpdateFileProperties(updatedProperties, tag.projectId, updatedProperties.fileId) Then

                        ' Show a success message
                        TimedMessage(Status_Main, "File properties updated successfully.", 10000)

                        ' Refresh the ListView
                        tag.ListView.SuspendLayout()

                        ' Fetch the updated file list
                        Dim updatedFileList As List(Of NFile) = Await FetchProjectFileList(tag.projectId)

                        ' Clear the ListView
                        tag.ListView.Items.Clear()

                        ' Add the updated files to the ListView
                        For Each fileItem As NFile In updatedFileList
                            If fileItem.MetadataDictionary.ContainsKey("SectionName") Then
                                If fileItem.MetadataDictionary("SectionName").ToString = tag.SectionName Then
                                    Create_LVI(fileItem, tag.ListView, tag.users)
                                End If
                            End If
                        Next
                        tag.ListView.ResumeLayout()
                    End If
                End If

            Case = "Documentation"
                ' Create a new instance of the Documentation_FileProperties form and pass the file
                Dim FileProperties As New Documentation_FileProperties(file, Nothing)

                ' If the dialog is confirmed, update the file properties
                If FileProperties.ShowDialog() = DialogResult.OK Then
                    ' Get the updated properties
                    Dim updatedProperties As NFile = FileProperties.UpdatedProperties

                    ' Update the file properties
                    If Await UpdateFileProperties(updatedProperties, tag.projectId, updatedProperties.fileId) Then

                        ' Show a success message
                        TimedMessage(Status_Main, "File properties updated successfully.", 10000)

                        ' Refresh the ListView
                        tag.ListView.SuspendLayout()

                        ' Fetch the updated file list
                        Dim updatedFileList As List(Of NFile) = Await FetchProjectFileList(tag.projectId)

                        ' Clear the ListView
                        tag.ListView.Items.Clear()

                        ' Add the updated files to the ListView
                        For Each fileItem As NFile In updatedFileList
                            If fileItem.MetadataDictionary.ContainsKey("SectionName") Then
                                If fileItem.MetadataDictionary("SectionName").ToString = tag.SectionName Then
                                    Create_LVI(fileItem, tag.ListView, tag.users)
                                End If
                            End If
                        Next
                        tag.ListView.ResumeLayout()
                    End If
                End If

            ' Unlike the other branches, this one posts a message when the save is not
            ' successful.
            Case = "Generic"
                ' Create a new instance of the Generic_FileProperties form and pass the file
                Dim FileProperties As New Generic_FileProperties(file, Nothing)

                ' If the dialog is confirmed, update the file properties
                If FileProperties.ShowDialog() = DialogResult.OK Then
                    ' Get the updated properties
                    Dim updatedProperties As NFile = FileProperties.UpdatedProperties

                    ' Update the file properties
                    If Await UpdateFileProperties(updatedProperties, tag.projectId, updatedProperties.fileId) Then
                        ' Show a success message
                        TimedMessage(Status_Main, "File properties updated successfully.", 10000)

                        ' Refresh the ListView
                        tag.ListView.SuspendLayout()

                        ' Fetch the updated file list
                        Dim updatedFileList As List(Of NFile) = Await FetchProjectFileList(tag.projectId)

                        ' Clear the ListView
                        tag.ListView.Items.Clear()

                        ' Add the updated files to the ListView
                        For Each fileItem As NFile In updatedFileList
                            If fileItem.MetadataDictionary.ContainsKey("SectionName") Then
                                If fileItem.MetadataDictionary("SectionName").ToString = tag.SectionName Then
                                    Create_LVI(fileItem, tag.ListView, tag.users)
                                End If
                            End If
                        Next
                        tag.ListView.ResumeLayout()
                    Else
                        ' Show an error message
                        TimedMessage(Status_Main, "File properties update failed.", 10000)
                    End If
                End If

            ' For an unrecognised subclass, no dialog opens and nothing changes.
            Case Else
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Returns an empty list when the status is not a success or when any exception is thrown, so
    ''' callers cannot tell "no users" from a failed request. A body that is the JSON literal null
    ''' deserializes to Nothing, not to an empty list.
    ''' </summary>
    Public Async Function FetchUserList() As Task(Of List(Of User))
        Dim userList As New List(Of User)
        Try
            ' Fetch the user list from the server using its API path
            Using httpClient As New HttpClient()
                ' Each request carries SavedToken as a Bearer credential.
                httpClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", SavedToken)
                ' No separator is inserted between the parts, so the slashes must come from SiteURL
                ' and ApiPath themselves.
                Using response As HttpResponseMessage = Await httpClient.GetAsync($"{SiteURL}{ApiPath}/users")
                    If response.IsSuccessStatusCode Then
                        Dim content As String = Await response.Content.ReadAsStringAsync()
                        userList = JsonConvert.DeserializeObject(Of List(Of User))(content)
                    End If
                End Using
            End Using
        Catch ex As Exception

        End Try

        Return userList
    End Function

    ''' <summary>
    ''' Adds one queued upload per chosen file. The handler returns once the work is queued; the
    ''' uploads run later, when the queue processes them.
    ''' </summary>
    Private Async Sub lv_UploadItem_Click(sender As Object, e As EventArgs)

        Dim ContextMenu As ContextMenuStrip = CType(CType(sender, ToolStripMenuItem).Owner, ContextMenuStrip)
        Dim tag As TagData = CType(ContextMenu.Tag, TagData)
        Dim ListView As ListView = tag.ListView
        Dim projectId As Integer = tag.projectId
        Dim NewFileDialog As New OpenFileDialog

        With NewFileDialog
            .Title = "Upload File"
            .Multiselect = True
            .InitialDirectory = DefaultSaveLocation
        End With

        If NewFileDialog.ShowDialog() = DialogResult.OK Then
            'Get the file path and size
            Dim fileName As String() = NewFileDialog.FileNames

            'Create a new FileInfo object and add it to the list
            Dim fileInfoList As New List(Of FileInfo)
            For Each file As String In fileName
                Dim FileInfo As New FileInfo(file)
                fileInfoList.Add(FileInfo)
            Next

            ' Get handle to toolStripProgressBar
            Dim toolStripProgressBar As TextOverlayToolStripProgressBar = TryCast(Status_Main.Items("tspb_Upload"), TextOverlayToolStripProgressBar)

            ' Create toolStripProgressBar if it doesn't exist
            If toolStripProgressBar Is Nothing Then
                ' The Name must match the "tspb_Upload" key looked up above. That way the bar is
                ' created once and reused, instead of a new bar being added on each upload.
                toolStripProgressBar = New TextOverlayToolStripProgressBar With {
                    .Name = "tspb_Upload",
                    .ForeColor = Color.Black,
                    .BackColor = Color.SlateGray,
                    .BarColor = Color.LimeGreen,
                    .AutoSize = False,
                    .Minimum = 0,
                    .Maximum = 100,
                    .Width = 200,
                    .TextAlign = ContentAlignment.MiddleCenter
                }
                Status_Main.Items.Add(toolStripProgressBar)
            End If

            Dim totalFileCount As Integer = fileInfoList.Count
            Dim currentFileIndex As Integer = 0

            ' Enqueue each file
            For Each single_file As FileInfo In fileInfoList
                Dim fileLength As Long = single_file.Length
                currentFileIndex += 1

                ' Enqueue the upload task
                uploadQueue.Enqueue(Function()
                                        ' The lambda only defers the work: nothing uploads until
                                        ' uploadQueue invokes it. Since the For Each variable is
                                        ' new on each pass, every closure keeps its own
                                        ' single_file.
                                        Return lv_uploadFile(tag.projectId, ListView, tag.SectionName, single_file)
                                    End Function)
            Next

            ' Event handler for when the queue is emptied
            If Not uploadQueueEmptiedAttached Then
                uploadQueueEmptiedAttached = True
                AddHandler uploadQueue.QueueEmptied, Sub(sender2, e2)
                                                         ' Process completed

                                                     End Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Asks for confirmation, then deletes the selected files one at a time, awaiting each delete
    ''' before starting the next.
    ''' </summary>
    Private Async Sub lv_DeleteItem_Click(sender As Object, e As EventArgs)

        Dim ContextMenu As ContextMenuStrip = CType(CType(sender, ToolStripMenuItem).Owner, ContextMenuStrip)
        Dim TagData As TagData = CType(ContextMenu.Tag, TagData)
        Dim ListView As ListView = TagData.ListView
        Dim projectId As Integer = TagData.projectId
        Dim confirm As Boolean = False

        ' With nothing selected, confirm stays False and the handler returns without deleting.
        If ListView.SelectedItems.Count = 1 Then
            confirm = MsgBox("Are you sure you want to delete this file?", MsgBoxStyle.YesNo, "Confirm deletion") = MsgBoxResult.Yes
        ElseIf ListView.SelectedItems.Count > 1 Then
            confirm = MsgBox($"Are you sure you want to delete these {ListView.SelectedItems.Count} files?", MsgBoxStyle.YesNo, "Confirm deletion") = MsgBoxResult.Yes
        End If

        If Not confirm Then
            Return
        End If

        For Each item As ListViewItem In ListView.SelectedItems
            ' As elsewhere, each row's Tag is a TagData that carries its NFile.
            Dim file As NFile = CType(item.Tag, TagData).file
            Dim fileId As String = file.fileId

            ' Delete the file from the database and storage
            Dim result As Boolean = Await DeleteFile(projectId, fileId)

            ' A row is removed only when its delete succeeds, so files that failed to delete stay
            ' in the list.
            If result Then
                ' Remove the item from the ListView
                ListView.Items.Remove(item)
            End If
        Next

    End Sub

End Class
End Namespace
