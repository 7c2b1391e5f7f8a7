Namespace Threading
    ''' <summary>
    ''' Items ordered by priority, first in first out within one priority. Safe to use from
    ''' several threads.
    ''' </summary>
    Public Class PriorityQueue(Of T)

        Private ReadOnly _items As New List(Of PriorityItem(Of T))

        Public Function Enqueue(priority As DispatcherPriority, data As T) As PriorityItem(Of T)
            Dim item As New PriorityItem(Of T)(data) With {.Priority = priority}
            SyncLock _items
                _items.Add(item)
            End SyncLock
            Return item
        End Function

        ''' <summary>
        ''' Removes and returns the oldest item of the highest priority.
        ''' </summary>
        Public Function Dequeue() As T
            SyncLock _items
                If _items.Count = 0 Then Throw New InvalidOperationException("The queue is empty.")
                Dim max = MaxPriority
                Dim item = _items.First(Function(i) i.Priority = max)
                _items.Remove(item)
                Return item.Data
            End SyncLock
        End Function

        ''' <summary>
        ''' The highest priority queued, or Invalid when the queue is empty.
        ''' </summary>
        Public ReadOnly Property MaxPriority As DispatcherPriority
            Get
                SyncLock _items
                    If _items.Count = 0 Then Return DispatcherPriority.Invalid
                    Return _items.Max(Function(i) i.Priority)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Removes the queued item holding the same data as item; throws when there is none.
        ''' </summary>
        Public Sub RemoveItem(item As PriorityItem(Of T))
            SyncLock _items
                Dim index = _items.FindIndex(Function(i) Object.Equals(i.Data, item.Data))
                If index < 0 Then Throw New InvalidOperationException("The item is not queued.")
                _items.RemoveAt(index)
            End SyncLock
        End Sub

    End Class

    Public Class PriorityItem(Of T)

        Public Sub New(data As T)
            Me.Data = data
        End Sub

        Public ReadOnly Property Data As T

        Public Property Priority As DispatcherPriority

    End Class

    ''' <summary>
    ''' An inclusive range of priorities.
    ''' </summary>
    Public Structure PriorityRange

        Public ReadOnly Min As DispatcherPriority
        Public ReadOnly Max As DispatcherPriority

        Public Sub New(min As DispatcherPriority, max As DispatcherPriority)
            Me.Min = min
            Me.Max = max
        End Sub

        Public Function Contains(priority As DispatcherPriority) As Boolean
            Return priority >= Min AndAlso priority <= Max
        End Function

    End Structure
End Namespace
