Imports Ixteria.Foundation.Collections

Public Class CollectionsTests

    <Fact>
    Public Sub FixedQueue_DropsTheOldestBeyondCapacity()
        Dim q As New FixedQueue(Of Integer)(3)
        For i = 1 To 5
            q.Enqueue(i)
        Next
        Assert.Equal({3, 4, 5}, q.ToArray())
        Assert.Throws(Of ArgumentException)(Function() New FixedQueue(Of Integer)(0))
    End Sub

    <Fact>
    Public Sub SortedList_KeepsOrderOnInsertAndRemove()
        Dim l As New SortedList(Of Integer)
        l.AddRange({5, 1, 4})
        l.Insert(0, 9)
        l.Add(2)
        Assert.Equal({1, 2, 4, 5, 9}, l.ToArray())
        l.RemoveAt(0)
        l.Remove(5)
        Assert.Equal({2, 4, 9}, l.ToArray())
    End Sub

    <Fact>
    Public Sub KeyedSortedList_KeepsKeyOrderOnInsertReplaceAndRemove()
        Dim d As New SortedList(Of String, Integer)
        d.Add("c", 3) : d.Add("a", 1) : d("b") = 2
        Assert.Equal({"a", "b", "c"}, d.Keys)
        Assert.Throws(Of ArgumentException)(Sub() d.Add("a", 0))

        d("a") = 10
        Assert.Equal({"a", "b", "c"}, d.Select(Function(kv) kv.Key))
        Assert.Equal({10, 2, 3}, d.Values)

        Assert.True(d.Remove("b"))
        d.RemoveAt(0)
        Dim arr(0) As KeyValuePair(Of String, Integer)
        d.CopyTo(arr, 0)
        Assert.Equal("c", arr(0).Key)
        Assert.Throws(Of ArgumentException)(Function() d("zz"))
    End Sub

End Class
