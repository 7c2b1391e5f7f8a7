Imports System.Runtime.CompilerServices

Namespace Ixteria.Common.Helper
Public Module ModuleTypeSystem
    ''' <summary>
    ''' Converts value to TOut: returned as it is when it already is a TOut, else converted, so
    ''' "12" gives 12 and "True" gives True. A value that cannot be converted throws.
    ''' </summary>
    <Extension>
    Public Function GenericCast(Of TIn, TOut)(value As TIn) As TOut
        Dim obj As Object = value
        If obj Is Nothing OrElse TypeOf obj Is TOut Then Return obj
        Return Convert.ChangeType(obj, GetType(TOut))
    End Function

    ''' <summary>
    ''' The bytes as upper-case hex digits, two a byte, e.g. {1, 171} gives "01AB".
    ''' </summary>
    Public Function BytesToString(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    Public Function [Default](Of T)() As T
        Return Nothing
    End Function
End Module
End Namespace
