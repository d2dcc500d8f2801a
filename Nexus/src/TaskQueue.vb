Namespace Nexus
''' <summary>
''' Runs queued async functions one at a time in enqueue order. Each is awaited before the next one
''' starts.
''' </summary>
Public Class TaskQueue
    Private ReadOnly queue As Queue(Of Func(Of Task)) = New Queue(Of Func(Of Task))()
    Private isExecuting As Boolean = False

    Public ReadOnly Property Count As Integer
        Get
            ' Counts only waiting functions, because the running one has already been dequeued.
            Return queue.Count
        End Get
    End Property

    Public Async Sub Enqueue(ByVal Func As Func(Of Task))
        queue.Enqueue(Func)

        If isExecuting Then Return ' If the queue is already executing tasks, return and let the ongoing process handle the new task.

        Await ProcessAsync() ' Otherwise, start processing the tasks.
    End Sub

    Private Async Function ProcessAsync() As Task
        isExecuting = True

        While queue.Count > 0
            Dim currentTask As Func(Of Task) = queue.Dequeue()
            Try
                Await currentTask() ' Execute the next task.
            Catch ex As Exception
                ' A failing task must not stop the tasks queued after it.
                System.Diagnostics.Debug.WriteLine(ex)
            End Try
        End While

        RaiseEvent QueueEmptied(Me, EventArgs.Empty) ' Raise the event when the queue is empty.

        isExecuting = False
    End Function

    Public Event QueueEmptied As EventHandler

End Class
End Namespace
