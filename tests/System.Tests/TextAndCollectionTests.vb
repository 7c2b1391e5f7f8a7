''' <summary>
''' Checks string, collection, dictionary and WinForms extension helpers against small literal
''' inputs, one behaviour group per test. Each test builds its own data, so the tests share no state
''' and may run in any order. The string checks pin down what a missing marker returns, and the list
''' checks show that the List and ICollection forms of RemoveIf differ in how many matches they
''' remove. The ToString checks pin down exact separators and brackets, including for an empty list.
''' </summary>
Public Class TextAndCollectionTests
    <Fact>
    Public Sub StringHelpersCutAroundMarkers()
        Assert.Equal("key", "key=value".GetLeft("="))
        Assert.Equal("value", "key=value".GetRight("="))
        ' When the marker is missing, both sides come back empty rather than as the whole string.
        Assert.Equal("", "keyvalue".GetLeft("="))
        Assert.Equal("", "keyvalue".GetRight("="))
        Assert.Equal("bc", "a[bc]d".Substring("[", "]"))
        ' If either marker is missing, the result is empty.
        Assert.Equal("", "a[bcd".Substring("[", "]"))
        Assert.Equal("", "abc]d".Substring("[", "]"))
        Assert.Equal("c", "a/b/c".RightOfLastChar("/"))
        ' Matches may overlap: "aa" is found at 0 and again at 1.
        Assert.Equal({0, 1}, "aaa".AllIndexOf("aa"))
        ' The blank line between the two newlines is dropped.
        Assert.Equal({"a", "b"}, ("a" & Environment.NewLine & Environment.NewLine & "b").SplitLines())
        ' Converting between the two encodings keeps non-ASCII text intact.
        Assert.Equal("中文", "中文".ChangeEncoding(Text.Encoding.UTF8, Text.Encoding.Unicode))
    End Sub

    <Fact>
    Public Sub ListRemoveIfTakesFirstMatchCollectionRemoveIfTakesAll()
        Dim list As New List(Of Integer) From {1, 2, 3, 2}
        ' On a List, only the first match goes, so the later 2 stays.
        Assert.True(list.RemoveIf(Function(n) n = 2))
        Assert.Equal({1, 3, 2}, list)
        Assert.False(list.RemoveIf(Function(n) n = 9))

        Dim bag As ICollection(Of Integer) = New List(Of Integer) From {1, 2, 3, 2}
        ' Typed as ICollection, the other overload runs and removes every match.
        Assert.True(bag.RemoveIf(Function(n) n = 2))
        Assert.Equal({1, 3}, bag)
        ' Only the first item above zero is removed, here 1.
        Assert.True(bag.RemoveFirstIf(Function(n) n > 0))
        Assert.Equal({3}, bag)
        bag.RemoveAll(Function(n) n = 3)
        Assert.Empty(bag)
    End Sub

    <Fact>
    Public Sub ListViewItemListsEachTextOnce()
        Dim item As New Windows.Forms.ListViewItem({"a", "b", "c"})
        ' Called as the module's, since the item's own ToString hides the extension form.
        Assert.Equal("{a, b, c}", Windows.Forms.Extension.ToString(item))
    End Sub

    <Fact>
    Public Sub ListBoxSortsNumbersAndStrings()
        Using numbers As New Windows.Forms.ListBox(), words As New Windows.Forms.ListBox()
            numbers.Items.AddRange({3, 1, 2})
            ' Called as the module's, since ListBox's own protected Sort hides the extension form.
            Windows.Forms.Extension.Sort(Of Integer)(numbers)
            ' Items are sorted as the given type, numerically here and by ordinal text for the
            ' strings.
            Assert.Equal({1, 2, 3}, numbers.Items.Cast(Of Integer))
            words.Items.AddRange({"dusk", "dawn"})
            Windows.Forms.Extension.Sort(Of String)(words)
            Assert.Equal({"dawn", "dusk"}, words.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub SearchConvertAndJoin()
        Dim list As New List(Of Integer) From {1, 2, 3}
        Dim found As Integer
        ' The first match, 2, is written to the ByRef found argument.
        Assert.True(list.Contains(Function(n) n > 1, found))
        Assert.Equal(2, found)
        Assert.False(list.Contains(Function(n) n > 5, found))
        Assert.True(CType(list, ICollection(Of Integer)).Exists(Function(n) n = 3))
        Assert.Equal({"1", "2", "3"}, list.ToArray(Function(n) n.ToString()))
        Assert.Equal({2, 4, 6}, list.Convert(Function(n) n * 2))

        Dim items As IList = list
        ' The default format uses braces and commas with no spaces.
        Assert.Equal("{1,2,3}", Global.System.Collections.Extension.ToString(items))
        ' The arguments are a per-item selector, then separator, opening text and closing text.
        Assert.Equal("[a;b]", Global.System.Collections.Extension.ToString(CType(New List(Of String) From {"A", "B"}, IList), Function(o) o.ToString().ToLower(), ";", "[", "]"))
        Dim empty As IList = New List(Of Integer)
        ' An empty list still gets its brackets.
        Assert.Equal("{}", Global.System.Collections.Extension.ToString(empty))
        Assert.Equal("[]", Global.System.Collections.Extension.ToString(empty, Function(o) o.ToString(), ";", "[", "]"))
    End Sub

    <Fact>
    Public Sub DictionaryIndexOfValueAndAt()
        Dim dict As New Dictionary(Of String, Integer) From {{"a", 1}, {"b", 2}}
        ' The index is the pair's place in enumeration order, so "b" is at 1.
        Assert.Equal(1, dict.IndexOfValue(2))
        Assert.Equal(-1, dict.IndexOfValue(9))
        Assert.Equal("b", dict.At(1).Key)
        ' An index equal to the count throws IndexOutOfRangeException.
        Assert.Throws(Of IndexOutOfRangeException)(Function() dict.At(2))
    End Sub
End Class
