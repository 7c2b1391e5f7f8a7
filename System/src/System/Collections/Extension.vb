' Adds extension methods over lists, collections and dictionaries that join items into text,
' project them, and find or remove items matching a delegate. RemoveIf on a list, RemoveFirstIf
' and the Contains overloads stop at the first match. RemoveIf on a collection and RemoveAll
' handle every match, walking a copy or gathering the matches first, so the collection is not
' changed while it is being enumerated. IndexOfValue and At both count positions in the
' dictionary's enumeration order, so they agree with each other.
Namespace System.Collections
Public Module Extension

#Region "IEnumerable Extension"

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToString(ByRef [Me] As IList, Optional splitter$ = ",") As String
        ' Joins each item followed by the separator, then drops the final character. For example,
        ' 1, 2, 3 gives "1,2,3," and then "{1,2,3}"; an empty list gives "{}".
        Dim tmp As String = "" : Dim obj As Object
        For Each obj In [Me]
            tmp &= obj.ToString & splitter
        Next

        ' Trim runs before the last character is dropped, so with a separator ending in a space,
        ' such as ", ", only the comma goes: "a, b, " becomes "{a, b}".
        tmp = "{" & tmp.Trim.Substring(0, Math.Max(tmp.Trim.Length - 1, 0)) & "}"

        Return tmp
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToString(ByRef [Me] As IList, transformer As Func(Of Object, String), Optional splitter$ = ",", Optional prefix$ = "{", Optional postfix$ = "}") As String
        Dim tmp As String = "" : Dim obj As Object
        For Each obj In [Me]
            tmp &= transformer(obj) & splitter
        Next
        ' The cut point is the last separator in the joined text. For example, "a,b," cuts at
        ' index 3, giving "{a,b}"; an empty list gives prefix and postfix only.
        tmp = prefix & tmp.Trim.Substring(0, Math.Max(tmp.LastIndexOf(splitter), 0)) & postfix
        Return tmp
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToArray(Of U, T)(ByVal [Me] As IList(Of U), trans As Func(Of U, T)) As T()
        Dim l As New List(Of T), item As U
        For Each item In [Me]
            l.Add(trans(item))
        Next

        Return l.ToArray
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function [Convert](Of U, T)([Me] As IEnumerable(Of U), trans As Func(Of U, T)) As IEnumerable(Of T)
        ' This is deferred: trans runs only when the result is enumerated, and again on each
        ' enumeration.
        Return From ITEM As U In [Me] Select (trans(ITEM))
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function RemoveIf(Of T)(ByVal [Me] As IList(Of T), ByVal predict As Func(Of T, Boolean)) As Boolean
        Dim item As T
        For Each item In [Me]
            If predict(item) Then
                ' Returning right after Remove stops the loop before the changed list's enumerator
                ' is advanced, which for a List(Of T) would throw. Only the first match is
                ' removed.
                [Me].Remove(item)
                Return True
            End If
        Next

        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Contains(Of T)(ByVal [Me] As IList(Of T), ByVal predict As Func(Of T, Boolean), Optional ByRef obj As Object = Nothing) As Boolean
        Dim item As T
        For Each item In [Me]
            If predict(item) Then
                ' When nothing matches, obj keeps whatever it held before.
                obj = item
                Return True
            End If
        Next

        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Contains(Of T)(ByVal [Me] As IEnumerable(Of T), ByVal predict As Func(Of T, Boolean), Optional ByRef obj As Object = Nothing) As Boolean
        Dim item As T
        For Each item In [Me]
            If predict(item) Then
                obj = item
                Return True
            End If
        Next

        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Contains(Of T)(ByVal [Me] As IList(Of T), ByVal predict As Func(Of T, Boolean), ByRef refItem As T) As Boolean
        Dim item As T

        For Each item In [Me]
            If predict(item) Then
                refItem = item
                Return True
            End If
        Next

        Return False
    End Function
    <System.Runtime.CompilerServices.Extension()> _
    Public Function RemoveIf(Of T)(ByVal [Me] As ICollection(Of T), ByVal predict As Func(Of T, Boolean)) As Boolean
        Try
            Dim item As T
            ' Walks a copy so each match can be removed without disturbing the enumeration, and
            ' every match is removed.
            For Each item In New List(Of T)([Me])
                If predict(item) Then
                    [Me].Remove(item)
                End If
            Next

            Return True
        Catch ex As Exception
            ' If predict or Remove throws, the items already removed stay removed and the result
            ' is False.
            Return False
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function RemoveFirstIf(Of T)(ByVal [Me] As ICollection(Of T), ByVal predict As Func(Of T, Boolean)) As Boolean
        Dim item As T
        For Each item In [Me]
            If predict(item) Then
                [Me].Remove(item)
                Return True
            End If
        Next

        Return False
    End Function
    <System.Runtime.CompilerServices.Extension()> _
    Public Function RemoveAll(Of T)(ByVal [Me] As ICollection(Of T), ByVal match As Predicate(Of T)) As Boolean
        ' Matches are gathered before any removal, so the scan never sees a changed collection.
        Dim items As New List(Of T)
        Dim i As Integer, j As T
        For i = 0 To [Me].Count - 1
            If (match([Me](i))) Then
                items.Add([Me](i))
            End If
        Next

        For Each j In items
            [Me].Remove(j)
        Next

        ' The result is False whatever was removed.
        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Exists(Of T)(ByVal [Me] As ICollection(Of T), ByVal match As Predicate(Of T)) As Boolean
        ' Wraps the Predicate in a Func and uses the IEnumerable Contains overload, which stops at
        ' the first match.
        Return Contains(Of T)([Me], Function(item As T) match(item))
    End Function
    <System.Runtime.CompilerServices.Extension()> _
    Public Function IndexOfValue(Of TKey, TValue)(ByVal [Me] As Dictionary(Of TKey, TValue), ByVal value As TValue) As Integer
        Dim i As Integer = 0
        Dim enumerator As Dictionary(Of TKey, TValue).Enumerator = [Me].GetEnumerator
        Do While enumerator.MoveNext
            ' A stored value of Nothing throws here when it is reached.
            If enumerator.Current.Value.Equals(value) Then
                Return i
            Else
                i += 1
            End If
        Loop
        Return -1
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function [At](Of TKey, TValue)(ByVal [Me] As Dictionary(Of TKey, TValue), ByVal index As Integer) As KeyValuePair(Of TKey, TValue)
        Dim i As Integer = 0
        Dim enumerator As Dictionary(Of TKey, TValue).Enumerator
        ' Index 2 in a three-entry dictionary passes this check. MoveNext then runs three times
        ' while i goes 0, 1, 2, and the third pair is returned. Index 3 throws.
        If (index >= 0 And index < [Me].Count) Then
            enumerator = [Me].GetEnumerator
            Do While enumerator.MoveNext
                If i = index Then
                    Return enumerator.Current
                Else
                    i += 1
                End If
            Loop
            Return Nothing
        Else
            Throw New IndexOutOfRangeException($"Index {index.ToString} for the dictionary is out of range.")
        End If
    End Function
#End Region

End Module
End Namespace
