Namespace Nexus
Public Class QuaraNoProgressForm

#Region "Enums & Helpers"

    Private Enum TaskState
        Waiting
        Running
        Complete
        Failed
    End Enum

    ''' <summary>
    ''' Returns the appropriate Unicode glyph for a task state.
    ''' </summary>
    Private Function StateGlyph(ByVal state As TaskState) As String
        Select Case state
            Case TaskState.Waiting : Return ChrW(&H25CB)     '○  Empty circle
            Case TaskState.Running : Return ChrW(&H2026)      '…  Ellipsis (in progress)
            Case TaskState.Complete : Return ChrW(&H2713)     '✓  Check mark
            Case TaskState.Failed : Return ChrW(&H2717)     '✗  Ballot X
            Case Else : Return ""
        End Select
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Initializes the task list with a collection of task keys and display names.
    ''' All tasks start in the "Waiting" state.
    ''' </summary>
    Public Sub InitializeTasks(ByVal tasks As IEnumerable(Of KeyValuePair(Of String, String)))
        TaskListView.Items.Clear()

        For Each entry In tasks
            Dim item As New ListViewItem(StateGlyph(TaskState.Waiting))
            ' The key becomes the item's Name, which SetTaskState uses for lookup.
            item.Name = entry.Key
            item.SubItems.Add(entry.Value)
            item.SubItems.Add("")
            TaskListView.Items.Add(item)
        Next

        LabelStatus.Text = "Waiting to begin..."
        LabelDetail.Text = ""
    End Sub

    ''' <summary>
    ''' Updates a specific task to the "Running" state and optionally sets the detail text.
    ''' </summary>
    Public Sub StartTask(ByVal taskKey As String, Optional ByVal detail As String = "")
        SetTaskState(taskKey, TaskState.Running, detail)
    End Sub

    ''' <summary>
    ''' Updates a specific task to the "Complete" state and optionally sets the detail text.
    ''' </summary>
    Public Sub CompleteTask(ByVal taskKey As String, Optional ByVal detail As String = "")
        SetTaskState(taskKey, TaskState.Complete, detail)
    End Sub

    ''' <summary>
    ''' Updates a specific task to the "Failed" state and optionally sets the detail text.
    ''' </summary>
    Public Sub FailTask(ByVal taskKey As String, Optional ByVal detail As String = "")
        SetTaskState(taskKey, TaskState.Failed, detail)
    End Sub


    ''' <summary>
    ''' Updates a task's state, checking if the task key exists in the list first.
    ''' </summary>
    Private Sub SetTaskState(ByVal taskKey As String, ByVal state As TaskState, Optional ByVal detail As String = "")
        ' An unknown key is ignored without error, so a step that was never listed does not change
        ' the window.
        If TaskListView.Items.ContainsKey(taskKey) Then
            Dim item As ListViewItem = TaskListView.Items(taskKey)
            item.Text = StateGlyph(state)
            ' Index 2 is the Detail column and index 1 the display name, as laid out by
            ' InitializeTasks.
            item.SubItems(2).Text = detail

            ' Waiting matches no case here, so it only resets the glyph and leaves both labels as
            ' they were.
            Select Case state
                Case TaskState.Running
                    LabelStatus.Text = item.SubItems(1).Text
                    LabelDetail.Text = detail
                Case TaskState.Complete
                    LabelStatus.Text = item.SubItems(1).Text & " completed."
                    LabelDetail.Text = detail
                Case TaskState.Failed
                    LabelStatus.Text = item.SubItems(1).Text & " failed."
                    LabelDetail.Text = detail
            End Select

            item.EnsureVisible()
            ' Refresh repaints at once, so each step shows even while the UI thread is busy before
            ' the next call.
            Me.Refresh()
        End If
    End Sub


    Private Sub QuaraNoProgressForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim parentForm As Form = Me.Owner
        Me.TaskListView.View = View.Details
        If parentForm IsNot Nothing Then
            Dim pos As Point = Nothing
            ' Example: an owner at Left 100 with Width 800 gives X 500, and a form 500 wide then
            ' gets Left 250.
            pos.X = parentForm.Left + parentForm.Width \ 2
            pos.Y = parentForm.Top + parentForm.Height \ 2
            Me.Left = pos.X - (Me.Width \ 2)
            Me.Top = pos.Y - (Me.Height \ 2)
        End If
    End Sub

    ''' <summary>
    ''' Shows the final result and closes the form after a short delay.
    ''' </summary>
    Public Async Sub OperationCompleted(ByVal success As Boolean)
        If success Then
            LabelStatus.Text = "Completed."
            LabelDetail.Text = "All QUARANO tasks finished successfully."
        Else

            ' On failure LabelDetail keeps its last text, such as the detail passed to FailTask.
            LabelStatus.Text = "An error occurred."
        End If

        ' The await returns to the UI thread, so Close runs there after five seconds.
        Await Task.Delay(5000)
        Me.Close()

    End Sub

#End Region
End Class
End Namespace
