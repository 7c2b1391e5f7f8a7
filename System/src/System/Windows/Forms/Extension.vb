' Adds WinForms extensions that set control properties and change ListBox items from any thread.
' It also has helpers to format, filter, convert and sort ListBox and ListView contents and to
' stop a BackgroundWorker. On a worker thread, each setter wraps itself in a SetPropertyCallback
' and calls Control.Invoke, which runs the same method on the control's thread and waits for it.
' There InvokeRequired is False, so the property is set and True comes back through Invoke.
Imports System
Imports System.Linq
Imports System.Linq.Enumerable
Imports System.ComponentModel
Imports System.Threading
Imports Ixteria.Common.Helper

Namespace System.Windows.Forms
Public Module Extension

#Region "Control"

    ''' <summary>
    ''' Delegate used to allow calling SetText(ctrl, text) across threads
    ''' </summary>
    Public Delegate Function SetPropertyCallback(Of T)(ByRef Ctrl As Control, Value As T) As Boolean
    ''' <summary>
    ''' The extra parameter V carries one more argument across the thread switch, as AddItem does
    ''' with its predictor.
    ''' </summary>
    Public Delegate Function SetPropertyCallback(Of U, V)(ByRef Ctrl As Control, Value As U, p As V) As Boolean

    ''' <summary>
    ''' 线程安全的方式更新文本内容
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetText(ByRef Ctrl As Control, Text As String) As Boolean
        If Ctrl.InvokeRequired Then
            Dim d As SetPropertyCallback(Of String) = New SetPropertyCallback(Of String)(AddressOf SetText)
            Return Ctrl.Invoke(d, Ctrl, Text)
        Else
            Ctrl.Text = Text
        End If

        Return True
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetEnable(ByRef Ctrl As Control, Value As Boolean) As Boolean
        If Ctrl.InvokeRequired Then
            Dim d As SetPropertyCallback(Of Boolean) = New SetPropertyCallback(Of Boolean)(AddressOf SetEnable)
            Return Ctrl.Invoke(d, Ctrl, Value)
        Else
            Ctrl.Enabled = Value
        End If

        Return True
    End Function

#Region "Container Class"

    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetChecked(ByRef Ctrl As CheckBox, Value As Boolean) As Boolean
        If Ctrl.InvokeRequired Then
            Dim d As SetPropertyCallback(Of Boolean) = New SetPropertyCallback(Of Boolean)(AddressOf SetChecked)
            Return Ctrl.Invoke(d, Ctrl, Value)
        Else
            Ctrl.Checked = Value
        End If

        Return True
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetTopMost(ByRef Ctrl As Form, Value As Boolean) As Boolean
        If Ctrl.InvokeRequired Then
            Dim d As SetPropertyCallback(Of Boolean) = New SetPropertyCallback(Of Boolean)(AddressOf SetTopMost)
            Return Ctrl.Invoke(d, Ctrl, Value)
        Else
            Ctrl.TopMost = Value
        End If

        Return True
    End Function

#End Region

#End Region

#Region "Control その他のオブジェクト"

    ''' <summary>
    ''' 线程安全的方式对列表框添加一项，可以在参数之中附带判断函数
    ''' </summary>
    ''' <param name="predictor">添加数据到列表相关的限制条件</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function AddItem(Of T)(ByRef Ctrl As ListBox, Item As T,
                               Optional predictor As Predicate(Of T) = Nothing) As Boolean
        ' The predictor is checked before the thread switch. Because it is passed along, it is
        ' checked again inside the marshalled call, so off the UI thread it runs twice.
        If predictor IsNot Nothing AndAlso Not predictor(Item) Then Return False
        If Ctrl.InvokeRequired Then
            Dim d As SetPropertyCallback(Of Object, Predicate(Of T)) = New SetPropertyCallback(Of Object, Predicate(Of T))(AddressOf AddItem(Of T))
            Return Ctrl.Invoke(d, Ctrl, Item, predictor)
        Else
            Ctrl.Items.Add(Item)
        End If

        Return True
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function RemoveItem(ByRef Ctrl As ListBox, Item As Object) As Boolean
        If Ctrl.InvokeRequired Then
            Dim d As SetPropertyCallback(Of Object) = New SetPropertyCallback(Of Object)(AddressOf RemoveItem)
            Return Ctrl.Invoke(d, Ctrl, Item)
        Else
            Ctrl.Items.Remove(Item)
        End If

        Return True
    End Function

#End Region

#Region "ListViewItem"

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToString(ByRef item As ListViewItem, Optional delim$ = ", ") As String
        ' The first sub-item is the item's own text.
        Dim l As New List(Of String)
        For Each subItem As ListViewItem.ListViewSubItem In item.SubItems
            l.Add(subItem.Text)
        Next

        ' Goes through the IList ToString with delim, so the texts "a" and "b" with ", " give "{a,
        ' b}".
        Return CType(l.ToArray, IList).ToString(delim)
    End Function

#End Region

#Region "ListBox Collection"

    <System.Runtime.CompilerServices.Extension>
    Public Sub RemoveAll(ByRef collection As ListBox.ObjectCollection)
        ' Removes from a snapshot array so the live collection is not enumerated while it shrinks.
        ' Each removal takes one equal item, so duplicates are all removed.
        For Each item In collection.Cast(Of Object).ToArray()
            collection.Remove(item)
        Next
    End Sub

    <Runtime.CompilerServices.Extension()>
    Public Function RemoveIf(Of T)([Me] As ListBox.ObjectCollection, predict As Func(Of T, Boolean)) As Boolean
        For Each o In [Me]
            ' An item that cannot be converted to T throws. Only the first match is removed, and
            ' returning at once ends the loop over the changed collection.
            If predict(CType(o, T)) Then
                [Me].Remove(o)
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' 将<see cref="ListBox.Items"/>转换为<typeparamref name="T"/>类型的数组
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToArray(Of T)([Me] As ListBox.ObjectCollection) As T()
        Dim list As New List(Of T)

        For Each o In [Me]
            list.Add(GenericCast(Of Object, T)(o))
        Next

        Return list.ToArray
    End Function

    ''' <summary>
    ''' 假若<paramref name="Me"/>.Items 类型为<typeparamref name="T"/>，则可以使用本API对事物进行排序操作
    ''' </summary>
    ''' <remarks>
    ''' 可能不是很科学，但是有用哦"(ux)-B~
    ''' </remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Sort(Of T As IComparable(Of T))(ByVal [Me] As ListBox)
        If [Me].Items.Count = 0 Then Return

        ' An array of Count elements. Cast throws if any item is not a T.
        Dim items = [Me].Items.Cast(Of T).ToArray()
        Array.Sort(items)

        ' Unlike the setters, this does not check InvokeRequired. Clearing and re-adding puts the
        ' items back in sorted order.
        [Me].Items.Clear()

        For Each item As T In items
            [Me].Items.Add(item)
        Next
    End Sub

#End Region

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub Cancel([Me] As BackgroundWorker)
        If [Me].IsBusy Then
            ' CancelAsync throws unless WorkerSupportsCancellation is True, and the work stops
            ' only if DoWork checks CancellationPending.
            [Me].CancelAsync()
            While [Me].IsBusy
                ' When the worker was started on the UI thread, pumping messages lets
                ' RunWorkerCompleted run there so IsBusy can turn False. Called from the UI thread
                ' without DoEvents, the loop would never end. Each pass waits 100 ms.
                Application.DoEvents()
                Thread.Sleep(100)
            End While
        End If
    End Sub
End Module
End Namespace
