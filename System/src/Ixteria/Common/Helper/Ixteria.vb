' Defines integer constants and string-cutting helpers. The QS_ values are single bits, and the
' composite ones are their sums: QS_MOUSE is 2 + 4 = 6, and QS_INPUT adds 1 for 7. QS_ALLINPUT is
' every bit from 1 to 128, which is 255, and QS_ALLEVENTS is that minus 64, which is 191. The
' helpers in System find markers in a string and return the text around or between them, giving an
' empty string when a marker is missing.
Imports System.IO.Path
Imports System.Runtime.CompilerServices
Imports Ixteria.Common.Helper

Namespace Ixteria.Common.Helper
Public Module ModuleConsts
    Public Const NT_SUCCESS As Integer = 0
    Public Const QS_KEY As Integer = 1
    Public Const QS_MOUSEMOVE As Integer = 2
    Public Const QS_MOUSEBUTTON As Integer = 4
    Public Const QS_POSTMESSAGE As Integer = 8
    Public Const QS_TIMER As Integer = 16
    Public Const QS_PAINT As Integer = 32
    Public Const QS_SENDMESSAGE As Integer = 64
    Public Const QS_HOTKEY As Integer = 128
    Public Const QS_ALLPOSTMESSAGE As Integer = 256
    Public Const QS_RAWINPUT As Integer = 1024
    Public Const QS_MOUSE As Integer = 6
    Public Const QS_INPUT As Integer = 7
    Public Const QS_ALLEVENTS As Integer = 191
    Public Const QS_ALLINPUT As Integer = 255
End Module
End Namespace

Namespace System
Public Module Extension
    ''' <summary>
    ''' <see cref="Environment.NewLine"/>
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function SplitLines(Source As String, Optional op As StringSplitOptions = StringSplitOptions.RemoveEmptyEntries) As String()
        Return Source.Split(New String() {Environment.NewLine}, op)
    End Function
    ''' <summary>
    ''' 更改字符串编码
    ''' </summary>
    ''' <param name="fromEncoding">原编码, 如UTF-8</param>
    ''' <param name="toEncoding">转换后的编码</param>
    <Runtime.CompilerServices.Extension()>
    Public Function ChangeEncoding([Me] As String, fromEncoding As Text.Encoding, toEncoding As Text.Encoding) As String
        Dim bytes = fromEncoding.GetBytes([Me])
        bytes = Text.Encoding.Convert(fromEncoding, toEncoding, bytes)
        Return toEncoding.GetString(bytes, 0, bytes.Length)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetLeft(Source As String, Filter As String) As String
        ' Returns the text before the first Filter, so "key=value" with "=" gives "key".
        If Not Source.Contains(Filter) Then Return ""

        Return Source.Substring(0, Source.IndexOf(Filter))
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function GetRight(Source As String, Filter As String) As String
        If Not Source.Contains(Filter) Then Return ""

        ' Skips past the whole Filter so it is left out: for "key=value" and "=", index is 3 + 1 =
        ' 4, giving "value".
        Dim index As Integer = Source.IndexOf(Filter) + Filter.Length
        Return Source.Substring(index)
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function Substring([Me] As String, LeftChar As String, RightChar As String, Optional startIndex As Integer = 0) As String
        Dim LeftIndex, RightIndex As Integer

        LeftIndex = [Me].IndexOf(LeftChar, startIndex)
        ' The right marker is searched from one past the left marker's start. For example, "a[b]c"
        ' with "[" and "]" gives LeftIndex 1, RightIndex 3 and a length of 3 - 1 - 1 = 1, so the
        ' result is "b".
        RightIndex = [Me].IndexOf(RightChar, LeftIndex + 1)
        ' Without both markers there is nothing between them, as GetLeft and GetRight give "".
        If LeftIndex < 0 OrElse RightIndex < 0 Then Return ""

        Return [Me].Substring(LeftIndex + LeftChar.Length, RightIndex - LeftIndex - LeftChar.Length)
    End Function
    <Runtime.CompilerServices.Extension>
    Public Function RightOfLastChar([Me] As String, lstChar As String) As String
        ' For "a/b/c" and "/", LastIndexOf gives 3 and index becomes 4, so the result is "c". An
        ' absent one-character marker gives index 0 and the whole string.
        Dim index As Integer = [Me].LastIndexOf(lstChar) + lstChar.Length
        Return [Me].Substring(index)
    End Function

    ''' <summary>
    ''' 获取所有的\.\parameter的位置值
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function AllIndexOf([Me] As String, filter As String) As List(Of Integer)
        Dim positions As New List(Of Integer)

        ' Tests every start position, so overlapping matches count: "aaa" with "aa" gives 0 and 1.
        For i As Integer = 0 To [Me].Length - 1
            If [Me].Substring(i).StartsWith(filter) Then
                positions.Add(i)
            End If
        Next

        Return positions
    End Function

End Module
End Namespace
