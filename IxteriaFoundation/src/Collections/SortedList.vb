' Two sorted collections. SortedList(Of T) is a List that re-sorts itself with Comparer after each
' add, insert or remove it exposes. SortedList(Of TKey, TValue) is a dictionary built on it: each
' pair is wrapped in a CompareableObject given the key-only CompareTo, and each lookup scans the
' inner list with a key predicate, so lookups cost a linear pass while enumeration follows the
' inner list's order.
Option Explicit On
Option Strict On
Imports System
Imports System.Linq
Imports System.Collections
Imports System.Collections.Generic
Namespace Collections
''' -----------------------------------------------------------------------------
''' Class:	SortedList(Of T)
''' 
''' ----------------------------------------------------------------------------
Public Class SortedList(Of T As IComparable(Of T))
    Inherits List(Of T)


    ''' <summary>
    ''' Changing Comparer does not re-sort the items already present; the next add or remove does.
    ''' </summary>
    Public Property Comparer As Comparer(Of T) = System.Collections.Generic.Comparer(Of T).Default

    Public Sub New()
    End Sub

    Public Sub New(comparer As Comparer(Of T))
        Me.Comparer = comparer
    End Sub

    ''' <summary>
    ''' Shadows hides rather than overrides, so these re-sorting members run only when called
    ''' through a SortedList-typed reference.
    ''' </summary>
    Public Shadows Sub Add(item As T)
        MyBase.Add(item)
        Sort(Comparer)
    End Sub

    Public Shadows Sub AddRange(collection As IEnumerable(Of T))
        MyBase.AddRange(collection)
        Sort(Comparer)
    End Sub

    ''' <summary>
    ''' The index only places the item until the sort, so it ends where Comparer puts it: inserting
    ''' 9 at index 0 of 1, 5 gives 1, 5, 9.
    ''' </summary>
    Public Shadows Sub Insert(index As Integer, item As T)
        MyBase.Insert(index, item)
        Sort(Comparer)
    End Sub

    Public Shadows Sub InsertRange(index As Integer, collection As IEnumerable(Of T))
        MyBase.InsertRange(index, collection)
        Sort(Comparer)
    End Sub

    Public Shadows Function Remove(item As T) As Boolean
        Dim removed = MyBase.Remove(item)
        Sort(Comparer)
        Return removed
    End Function

    Public Shadows Function RemoveAll(match As Predicate(Of T)) As Integer
        Dim removed = MyBase.RemoveAll(match)
        Sort(Comparer)
        Return removed
    End Function

    Public Shadows Sub RemoveAt(index As Integer)
        MyBase.RemoveAt(index)
        Sort(Comparer)
    End Sub

    Public Shadows Sub RemoveRange(index As Integer, count As Integer)
        MyBase.RemoveRange(index, count)
        Sort(Comparer)
    End Sub

    Private Shadows Sub Reverse()
        MyBase.Reverse()
    End Sub

    Private Shadows Sub Reverse(index As Integer, count As Integer)
        MyBase.Reverse(index, count)
    End Sub

End Class
End Namespace
Namespace Collections
Public Class SortedList(Of TKey As IComparable(Of TKey), TValue)
    Implements IDictionary(Of TKey, TValue)
    ''' <summary>
    ''' Holds every entry; Add keeps keys unique within it.
    ''' </summary>
    Private m_collection As SortedList(Of CompareableObject(Of KeyValuePair(Of TKey, TValue))) = New SortedList(Of CompareableObject(Of KeyValuePair(Of TKey, TValue)))

    Public Sub Add(item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
        ' Keys clash by Equals, not by CompareTo, and a clash throws ArgumentException.
        If m_collection.Contains(Function(collectionItem) collectionItem.Value.Key.Equals(item.Key)) Then
            Throw New ArgumentException("Duplicated key found.")
        End If
        m_collection.Add(New CompareableObject(Of KeyValuePair(Of TKey, TValue))(item, AddressOf SortedList(Of TKey, TValue).CompareTo))
    End Sub

    Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
        m_collection.Clear()
    End Sub

    Public Function Contains(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
        ' Matches the whole pair, so a present key with a different value gives False.
        Return m_collection.Contains(Function(collectionItem) collectionItem.Value.Equals(item))
    End Function

    Public Sub CopyTo(array() As KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
        Dim currentIndex As Integer = arrayIndex
        For Each collectionItem In m_collection
            ' Entries are copied in the inner list's order; if the array runs out, those already
            ' written stay and IndexOutOfRangeException follows, e.g. 3 entries into length 4 from
            ' index 2 fill slots 2 and 3, then throw.
            If currentIndex <= array.Length - 1 Then
                array(currentIndex) = collectionItem.Value
                currentIndex += 1
            Else
                Throw New IndexOutOfRangeException
            End If
        Next
    End Sub

    Public ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
        Get
            Return m_collection.Count
        End Get
    End Property

    ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function Remove(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
        ' A missing key throws; otherwise removal matches on both key and value.
        If m_collection.Contains(Function(collectionItem) collectionItem.Value.Key.Equals(item.Key)) Then
            Return m_collection.RemoveFirstIf(Function(element) element.Value.Equals(item))
        Else
            Throw New ArgumentException("The specified item is not in this collection.")
        End If
    End Function

    ''' <summary>
    ''' Index is the entry's position in the sorted inner list.
    ''' </summary>
    Public Sub RemoveAt(index As Integer)
        m_collection.RemoveAt(index)
    End Sub

    Public Sub Add(key As TKey, value As TValue) Implements IDictionary(Of TKey, TValue).Add
        Add(New KeyValuePair(Of TKey, TValue)(key, value))
    End Sub

    Public Function ContainsKey(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
        Return m_collection.Contains(Function(collectionItem) collectionItem.Value.Key.Equals(key))
    End Function

    Default Public Property Item(key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
        Get
            ' A missing key throws ArgumentException rather than KeyNotFoundException.
            Dim collectionItem = m_collection.FirstOrDefault(Function(element) element.Value.Key.Equals(key))
            If collectionItem Is Nothing Then
                Throw New ArgumentException("The given key is not existed.")
            Else
                Return collectionItem.Value.Value
            End If
        End Get
        Set(value As TValue)
            Dim collectionItem = m_collection.FirstOrDefault(Function(element) element.Value.Key.Equals(key))
            ' Replacing removes the old entry and adds a new one, so the pair is re-wrapped and
            ' re-sorted.
            If collectionItem Is Nothing Then
                Add(key, value)
            Else
                Remove(key)
                Add(key, value)
            End If
        End Set
    End Property

    Public ReadOnly Property Keys As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
        Get
            ' Returns a new list in the inner list's order; changing it does not change the
            ' dictionary.
            Return (From item In m_collection Select item.Value.Key).ToList()
        End Get
    End Property

    Public Function Remove(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
        ' Unlike Dictionary.Remove, a missing key throws instead of returning False.
        If m_collection.Contains(Function(collectionItem) collectionItem.Value.Key.Equals(key)) Then
            Return m_collection.RemoveFirstIf(Function(element) element.Value.Key.Equals(key))
        Else
            Throw New ArgumentException("The specified item is not in this collection.")
        End If
    End Function

    Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
        ' Scans twice, once here and once in the indexer; on a miss, value keeps what the caller
        ' passed.
        If m_collection.Contains(Function(collectionItem) collectionItem.Value.Key.Equals(key)) Then
            value = Me(key)
            Return True
        End If
        Return False
    End Function

    ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
        Get
            Return (From item In m_collection Select item.Value.Value).ToList
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
        ' Yields the unwrapped pairs; the query is deferred, so it reads the inner list as it is
        ' while enumerating.
        Return (From item In m_collection Select item.Value).GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private Shared Function CompareTo(x As KeyValuePair(Of TKey, TValue), y As KeyValuePair(Of TKey, TValue)) As Integer
        ' Compares keys only, with the default comparer for TKey; values never affect the result.
        Dim comparer As Generic.Comparer(Of TKey) = Generic.Comparer(Of TKey).Default
        Return comparer.Compare(x.Key, y.Key)
    End Function

End Class
End Namespace
