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
    ''' By default this uses T's IComparable(Of T) implementation.
    ''' </summary>
    Public Property Comparer As Comparer(Of T) = System.Collections.Generic.Comparer(Of T).Default

    Public Sub New()
    End Sub

    Public Sub New(cmper As Comparer(Of T))
        Comparer = cmper
    End Sub

    ''' <summary>
    ''' Shadows, not Overrides: a call made through a List(Of T) reference runs the base method and
    ''' does not sort.
    ''' </summary>
    Public Shadows Sub Add(item As T)
        MyBase.Add(item)
        ' Every change re-sorts the whole list, so each call costs a full Sort. List.Sort is not
        ' stable, so equal items may change their relative order.
        Sort(Comparer)
    End Sub

    Public Shadows Sub AddRange(collection As IEnumerable(Of T))
        MyBase.AddRange(collection)
        Sort(Comparer)
    End Sub

    Public Shadows Sub Insert(index As Integer, item As T)
        ' The index only decides where the item lands before the sort. Afterwards it sits at its
        ' ordered position.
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
        Dim removd = MyBase.RemoveAll(match)
        Sort(Comparer)
        Return removd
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
