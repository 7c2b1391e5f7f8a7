' A queue that never grows past its capacity: each Enqueue first drops the oldest items until
' there is room, so it keeps only the latest values.
Imports System.Collections.Generic
Imports System.Linq
Namespace Collections
'============================================
'	Class:定量キュー
'----------------------------------------------------------------
'	・設定された値が上限を超えた場合，超えた分につき，Addしたと同時に
'	　最も古い値(先頭)から自動的にDequeueされます。
'=============================================
Public Class FixedQueue(Of T)
    Inherits Queue(Of T)

    '容量
    Private m_capacity As Integer = 0
    Public ReadOnly Property Capacity() As Integer
        Get
            Return m_capacity
        End Get
    End Property

    '定数
    Public Sub New(capacity As Integer)
        MyBase.New(capacity)
        If capacity <= 0 Then
            Throw New ArgumentException("The argument Capacity must be positive.")
        End If
        m_capacity = capacity

    End Sub

    '列挙
    Public Sub New(collection As IEnumerable(Of T))
        MyBase.New(collection)

        ' Capacity becomes the collection's starting count, so the queue starts full; an empty
        ' collection is rejected.
        If collection.Count <= 0 Then
            Throw New ArgumentException("The argument Capacity must be positive.")
        End If
        m_capacity = collection.Count

    End Sub

    'エンキュー(値追加)
    Public Overloads Sub Enqueue(item As T)
        ' With capacity 3 holding a, b, c, enqueuing d dequeues a, leaving b, c, d.
        While Me.LongCount() >= Capacity
            Dequeue()
        End While
        MyBase.Enqueue(item)
    End Sub

End Class
End Namespace
