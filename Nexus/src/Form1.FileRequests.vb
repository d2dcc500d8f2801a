' Wraps the file endpoints of a web API for the form: updating a file's properties, deleting it,
' restoring it, permanently deleting it from the recycle bin path, and downloading it to disk.
' Each method builds its own HttpClient, sends SavedToken as a bearer token, and builds the URL
' from SiteURL and ApiPath. Network and HTTP failures come back as False rather than as
' exceptions, and most are shown through TimedMessage on Status_Main for 10 seconds. Downloads add
' their own progress bar to the status strip and stop when the shared _cancellationTokenSource is
' cancelled.
Imports System.Drawing.Text
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Nexus
Partial Public Class Form1
    Inherits Form

#Region "API"

    ' Update the NFile
    Private Async Function UpdateFileProperties(file As NFile, projectId As Integer, fileId As String) As Task(Of Boolean)
        ' The client is disposed at End Using, and its 300-second timeout replaces HttpClient's
        ' default of 100 seconds.
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(300) ' Set the timeout to 300 seconds for upload

            ' Create a content object for sending the file
            Dim body As StringContent

            ' The request body is built from the SendFile form of the NFile, not from the NFile
            ' itself.
            Dim fileToSend As SendFile = file.CastAsSendFile

            ' Set the headers
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            ' Serialize the file object to JSON
            Dim json As String
            ' A serialization failure is rethrown with its stack trace intact, so it reaches the
            ' caller as an exception, unlike network failures, which give False.
            Try
                json = JsonConvert.SerializeObject(fileToSend)
            Catch ex As Exception
                Throw
            End Try

            ' Create the content object for sending JSON data
            body = New StringContent(json, Encoding.UTF8, "application/json")

            ' Send the request and handle the response
            Try
                ' Any non-success status or any exception while sending gives False.
                Dim response As HttpResponseMessage = Await client.PutAsync($"{SiteURL}{ApiPath}/projects/{projectId}/files/{fileId}/update", body)
                If response.IsSuccessStatusCode Then
                    Return True
                Else
                    Dim replyContent As String = Await response.Content.ReadAsStringAsync
                    ' No message is shown on this path, unlike the delete and restore methods, so
                    ' the caller must report the failure.
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function

    ' Delete the file
    Private Async Function DeleteFile(projectId As Integer, fileId As String) As Task(Of Boolean)
        Using client As New HttpClient()

            ' Set the headers
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            ' Make the HTTP request
            Try
                ' Failures show the HTTP status code, or the exception message, on the status
                ' strip for 10000 ms before returning False.
                Dim response As HttpResponseMessage = Await client.DeleteAsync($"{SiteURL}{ApiPath}/projects/{projectId}/files/{fileId}")
                ' Check the response status code
                If response.IsSuccessStatusCode Then
                    Return True
                Else
                    TimedMessage(Status_Main, $"Failed to delete file with status code: {response.StatusCode}", 10000)
                    Return False
                End If
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Return False
            End Try
        End Using
    End Function

    ' Restore the file
    Private Async Function RestoreFile(fileId As String) As Task(Of Boolean)
        ' The wait cursor lasts for the whole request, and the saved cursor is put back on every
        ' return path, including the exception path.
        Dim original As Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Using client As New HttpClient()

            ' Set the headers
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            ' Make the HTTP request
            Try
                ' The PUT carries no body; the file ID in the path is the only input, and no
                ' project ID is needed.
                Dim response As HttpResponseMessage = Await client.PutAsync($"{SiteURL}{ApiPath}/restoreFile/{fileId}", Nothing)
                ' Check the response status code
                If response.IsSuccessStatusCode Then
                    Me.Cursor = original
                    Return True
                Else
                    TimedMessage(Status_Main, $"Failed to restore file with status code: {response.StatusCode}", 10000)
                    Me.Cursor = original
                    Return False
                End If
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Me.Cursor = original
                Return False
            End Try
        End Using
    End Function

    ' Permanently delete the file
    Private Async Function PermanentlyDeleteFile(fileId As String) As Task(Of Boolean)
        ' Same cursor handling as RestoreFile: the original cursor is restored before each return.
        Dim original As Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Using client As New HttpClient()

            ' Set the headers
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            ' Make the HTTP request
            Try
                ' This uses the recycleBin path with a permanent suffix, which is a different
                ' endpoint from the project-scoped delete in DeleteFile.
                Dim response As HttpResponseMessage = Await client.DeleteAsync($"{SiteURL}{ApiPath}/recycleBin/{fileId}/permanent")
                ' Check the response status code
                If response.IsSuccessStatusCode Then
                    Me.Cursor = original
                    Return True
                Else
                    TimedMessage(Status_Main, $"Failed to permanently delete file with status code: {response.StatusCode}", 10000)
                    Me.Cursor = original
                    Return False
                End If
            Catch ex As Exception
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Me.Cursor = original
                Return False
            End Try
        End Using
    End Function

    ' Download the file, with support to multiple files at the same time
    Private Async Function DownloadFile(projectId As Integer, fileId As String, savePath As String) As Task(Of Boolean)
        ' Create a cancellation token
        Dim _cancellationToken As CancellationToken = _cancellationTokenSource.Token

        ' Create the status
        Dim status As New TextOverlayToolStripProgressBar With {.ForeColor = Color.Black, .BackColor = Color.SlateGray, .BarColor = Color.LimeGreen, .AutoSize = False, .Minimum = 0, .Maximum = 100, .Width = 200, .TextAlign = ContentAlignment.MiddleCenter}
        ' Each call adds its own bar, so concurrent downloads each show separate progress, and
        ' both exits remove the bar again.
        Status_Main.Items.Add(status)
        ' The bar's subtitle is the target file name without its folder.
        status.Subtitle = Path.GetFileName(savePath)

        Using client As New HttpClient()
            ' Send a GET request to the specified Uri
            Client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SavedToken)

            Try
                ' ResponseHeadersRead lets the call return once the headers arrive, so the body is
                ' streamed rather than buffered in memory. EnsureSuccessStatusCode throws on a
                ' non-2xx status, which lands in the Catch and returns False.
                Using response = Await client.GetAsync($"{SiteURL}{ApiPath}/projects/{projectId}/files/{fileId}", HttpCompletionOption.ResponseHeadersRead)
                    response.EnsureSuccessStatusCode()
                    ' Get the file size
                    Dim fileSize As Long = response.Content.Headers.ContentLength.GetValueOrDefault()
                    ' fileSize is 0 when the server sends no Content-Length, and the percentage
                    ' then stays 0 for the whole download.
                    Dim totalBytesRead As Long = 0

                    ' FileMode.Create truncates any existing file, and FileShare.None blocks other
                    ' access until the stream closes. A download that fails part-way leaves the
                    ' partly written file on disk.
                    Using contentStream = Await response.Content.ReadAsStreamAsync, fileStream = New FileStream(savePath, FileMode.Create, FileAccess.Write, FileShare.None)
                        ' Read the stream and write to the file
                        Dim buffer = New Byte(8191) {}
                        Dim _bytesRead As Integer
                        Do
                            ' Check for cancellation request
                            If _cancellationToken.IsCancellationRequested Then
                                ' Cancellation is checked before each read and again after each
                                ' write. The OperationCanceledException is caught below like any
                                ' other error, so the bar is removed and False is returned.
                                _cancellationToken.ThrowIfCancellationRequested()
                            End If
                            ' ReadAsync returns up to 8192 bytes, and a result of 0 marks the end
                            ' of the stream, which ends the loop.
                            _bytesRead = Await contentStream.ReadAsync(buffer, 0, buffer.Length)


                            ' Write the buffered data to the file stream
                            If _bytesRead > 0 Then

                                Await fileStream.WriteAsync(buffer, 0, _bytesRead)
                                ' Example: with fileSize 200000 and totalBytesRead 50000, the
                                ' percentage is 5000000 / 200000 = 25, and the bar shows 25. The
                                ' multiply by 100 is done in Long before the conversion to Double.
                                totalBytesRead += _bytesRead

                                ' Calculate the percentage of data downloaded
                                Dim percent = If(fileSize > 0, CDbl(totalBytesRead * 100) / fileSize, 0)

                                ' Invoke the update from the main thread
                                If Me.Status_Main.InvokeRequired Then
                                    ' When the loop runs off the UI thread, Invoke marshals the
                                    ' bar update onto the thread that owns Status_Main.
                                    Status_Main.Invoke(Sub()
                                                           status.Value = CInt(percent)
                                                           ' A non-empty taskQueue adds its count to the text,
                                                           ' for example "40% (3 queued)".
                                                           If taskQueue.Count > 0 Then
                                                               status.Text = $"{status.Value}% ({taskQueue.Count} queued)"
                                                           Else
                                                               status.Text = $"{status.Value}%"
                                                           End If
                                                       End Sub)
                                Else
                                    status.Value = CInt(percent)
                                    If taskQueue.Count > 0 Then
                                        status.Text = $"{status.Value}% ({taskQueue.Count} queued)"
                                    Else
                                        status.Text = $"{status.Value}%"
                                    End If
                                End If

                            End If

                            ' Check for cancellation request
                            If _cancellationToken.IsCancellationRequested Then
                                _cancellationToken.ThrowIfCancellationRequested()
                            End If
                        Loop While _bytesRead > 0
                    End Using
                    ' The bar is removed only after both streams are closed, so the file is
                    ' complete on disk when True is returned.
                    Status_Main.Items.Remove(status)
                    Return True
                End Using
            Catch ex As Exception
                ' This catches HTTP errors, IO errors and cancellation alike; each shows its
                ' message and returns False.
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Status_Main.Items.Remove(status)
                Return False
            End Try
        End Using
    End Function

#End Region

End Class
End Namespace
