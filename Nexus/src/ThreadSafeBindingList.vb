' A BindingList that captures the SynchronizationContext of the constructing thread and posts
' inserts, removals and replacements made from other contexts back to it. Posted changes run
' later, so the caller does not see them applied on return. Change notifications and new-item
' creation run under a lock on Items, which SortBy also holds while rebuilding the list in key
' order.
Imports System.ComponentModel
Imports System.Threading

Namespace Nexus
Public Class ThreadSafeBindingList(Of T)
    Inherits BindingList(Of T)

    ''' <summary>
    ''' Nothing when built on a thread with no context; every change then runs inline on the calling
    ''' thread.
    ''' </summary>
    Private syncContext As SynchronizationContext

    Public Sub New()
        syncContext = SynchronizationContext.Current
    End Sub

    Public Sub New(ByVal list As List(Of T))
        MyBase.New(list)

        syncContext = SynchronizationContext.Current
    End Sub

    Protected Overrides Sub OnAddingNew(ByVal e As System.ComponentModel.AddingNewEventArgs)
        SyncLock Items
            MyBase.OnAddingNew(e)
        End SyncLock
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        ' The index is captured now but applied when the post runs, so it is used against the list
        ' as it is then.
        If syncContext IsNot Nothing AndAlso syncContext IsNot SynchronizationContext.Current Then
            syncContext.Post(Sub()
                                 MyBase.InsertItem(index, item)
                             End Sub, Nothing)
        Else
            MyBase.InsertItem(index, item)
        End If
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        If syncContext IsNot Nothing AndAlso syncContext IsNot SynchronizationContext.Current Then
            syncContext.Post(Sub()
                                 MyBase.RemoveItem(index)
                             End Sub, Nothing)
        Else
            MyBase.RemoveItem(index)
        End If
    End Sub

    Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As T)
        If syncContext IsNot Nothing AndAlso syncContext IsNot SynchronizationContext.Current Then
            syncContext.Post(Sub()
                                 MyBase.SetItem(index, item)
                             End Sub, Nothing)
        Else
            MyBase.SetItem(index, item)
        End If
    End Sub

    Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
        SyncLock Items
            MyBase.OnListChanged(e)
        End SyncLock
    End Sub

    Public Sub SortBy(ByVal keySelector As Func(Of T, Object))
        SyncLock Items
            Dim sortedList = Me.OrderBy(keySelector).ToList()
            ' ClearItems is not overridden, so it runs at once, while the InsertItem calls below
            ' may be posted when SortBy runs off the captured context.
            Me.ClearItems()

            For i As Integer = 0 To sortedList.Count - 1
                Me.InsertItem(i, sortedList(i))
            Next
        End SyncLock
    End Sub
End Class
End Namespace
