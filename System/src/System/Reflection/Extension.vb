' Adds reflection helpers that read a non-public instance field, list exported types, read an
' assembly's GUID, and set property values. When a conversion or set fails, they fall back to a
' given old value.
Imports System.Reflection
Imports Ixteria.Common.Helper

Namespace System.Reflection
Public Module Extension
    ''' <summary>
    ''' 可以获取Me类型定义之中的私有或者非公有的字段，但是应该避免获取私有的事件
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function [GetField](Of T)([Me] As Object, eventName$) As T
        ' Only non-public instance fields are looked up, on the object's runtime type. An unknown
        ' name leaves field as Nothing, and the next line then throws.
        Dim field As FieldInfo = [Me].GetType.GetField(eventName, BindingFlags.Instance Or BindingFlags.NonPublic)
        Return field.GetValue([Me])
    End Function

    ''' <summary>
    ''' 这个不是很有意义的扩展方法，但是对于初学者来说是比较有用的
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ExportedTypes([Me] As Assembly) As Type()
        Return [Me].GetExportedTypes
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetGUID(asm As Assembly) As Guid
        ' Without a GuidAttribute on the assembly, attr is Nothing and reading Value throws.
        Dim attr = Attribute.GetCustomAttribute(asm, GetType(System.Runtime.InteropServices.GuidAttribute))
        Dim GuidAttr = DirectCast(attr, System.Runtime.InteropServices.GuidAttribute)
        Return New Guid(GuidAttr.Value)
    End Function

    ''' <summary>
    ''' <see cref="PropertyInfo.SetValue"/>
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Sub SetValue(p As PropertyInfo, obj As Object, value As Object)
        p.SetValue(obj, value, Nothing)
    End Sub

    <Runtime.CompilerServices.Extension>
    Public Sub SetValueEx(p As PropertyInfo, obj As Object, value As Object, oldValue As Object)
        Try
            ' Only Integer, Boolean and String properties are converted. Any other type throws and
            ' lands in the Catch, which writes oldValue.
            If p.PropertyType Is GetType(Integer) Then
                p.SetValue(obj, GenericCast(Of String, Integer)(CStr(value)), Nothing)
            ElseIf p.PropertyType Is GetType(Boolean) Then
                p.SetValue(obj, GenericCast(Of String, Boolean)(CStr(value)), Nothing)
            ElseIf p.PropertyType Is GetType(String) Then
                p.SetValue(obj, value.ToString, Nothing)
            Else
                Throw New NotSupportedException("Not supported property type.")
            End If
        Catch ex As Exception
            ' If restoring oldValue also fails, that exception reaches the caller.
            p.SetValue(obj, oldValue, Nothing)
        End Try
    End Sub

    <Runtime.CompilerServices.Extension>
    Public Sub SetValueEx(p As PropertyInfo, obj As Object, value As Object, oldValue As Object, converter As Func(Of Object, Object))
        Try
            ' Any exception from converter or from the set is caught, and oldValue is written
            ' instead.
            p.SetValue(obj, converter(value), Nothing)
        Catch ex As Exception
            p.SetValue(obj, oldValue, Nothing)
        End Try
    End Sub
End Module
End Namespace
