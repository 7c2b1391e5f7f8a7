' Converts an XNA Vector3 to and from text in the same way as the two-component converter.
' ConvertToString and ConvertToInvariantString give the same output. CreateInstance takes X, Y and
' Z from the first three values of a property dictionary, in the order it enumerates them.
Imports Microsoft.Xna.Framework

Namespace Metadata
Public Class Vector3Converter
    Inherits VectorConverter

    Public Sub New(g As Microsoft.Xna.Framework.Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertToInvariantString(value As Object) As String
        ' The value must be exactly a boxed Vector3, and Nothing throws at GetType.
        If value.GetType() IsNot GetType(Vector3) Then
            Throw New ArgumentException("Not valid value for this property.")
        End If
        Dim v As Vector3 = CType(value, Vector3)
        ' For example, (1, 2.5, -3) gives "1, 2.5, -3", always with a period as the decimal
        ' separator.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}, {1}, {2}", v.X, v.Y, v.Z)
    End Function

    Public Overrides Function ConvertToString(value As Object) As String
        Return ConvertToInvariantString(value)
    End Function

    Public Overrides Function CreateInstance(propertyValues As IDictionary) As Object
        ' Each component is the ToString of a dictionary value passed through Single.Parse. A
        ' dictionary with fewer than three values throws on the missing element.
        Dim v As New Vector3(Single.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(0).ToString()), Single.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(1).ToString()), Single.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(2).ToString()))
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
