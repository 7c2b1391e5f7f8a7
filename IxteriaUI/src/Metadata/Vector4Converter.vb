' Converts an XNA Vector4 to "X, Y, Z, W" invariant-culture text. CreateInstance rebuilds the
' vector from the first four values of a property dictionary. Only instance creation is reported
' as supported.
Imports Microsoft.Xna.Framework

Namespace Metadata
Public Class Vector4Converter
    Inherits VectorConverter

    Public Sub New(g As Microsoft.Xna.Framework.Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertToInvariantString(value As Object) As String
        ' Only a boxed Vector4 passes this check, and Nothing throws at GetType.
        If value.GetType() IsNot GetType(Vector4) Then
            Throw New ArgumentException("Not valid value for this property.")
        End If
        Dim v As Vector4 = CType(value, Vector4)
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}, {1}, {2}, {3}", v.X, v.Y, v.Z, v.W)
    End Function

    Public Overrides Function ConvertToString(value As Object) As String
        Return ConvertToInvariantString(value)
    End Function

    Public Overrides Function CreateInstance(propertyValues As IDictionary) As Object
        ' The loop parses values 0 to 3 in enumeration order into this list, and then they become
        ' X, Y, Z and W. With fewer than four values, ToString on the Nothing returned by
        ' ElementAtOrDefault throws.
        Dim values As New List(Of Single)
        For i As Integer = 0 To 3
            values.Add(Single.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(i).ToString()))
        Next
        Dim v As New Vector4(values(0), values(1), values(2), values(3))
        Return v
    End Function

    Public Overrides Function GetCreateInstanceSupported() As Boolean
        Return True
    End Function

    Public Overrides Function GetPropertiesSupported() As Boolean
        Return False
    End Function

    Public Overrides Function GetStandardValuesSupported() As Boolean
        Return False
    End Function
End Class
End Namespace
