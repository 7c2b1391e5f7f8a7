' Converts an XNA Vector2 to text and back for the metadata layer. Text is written in the
' invariant culture, and a vector is rebuilt from the first two values of a property dictionary.
' The Get...Supported overrides offer instance creation only, with no sub-properties and no
' standard values.
Imports Microsoft.Xna.Framework

Namespace Metadata
Public Class Vector2Converter
    Inherits VectorConverter

    Public Sub New(g As Microsoft.Xna.Framework.Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertToInvariantString(value As Object) As String
        ' A Nothing value fails at GetType before this check. Any boxed type other than Vector2 is
        ' rejected, Vector3 included.
        If value.GetType() IsNot GetType(Vector2) Then
            Throw New ArgumentException("Not valid value for this property.")
        End If
        Dim v As Vector2 = CType(value, Vector2)
        ' For example, (1.5, -2) becomes "1.5, -2".
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}, {1}", v.X, v.Y)
    End Function

    Public Overrides Function ConvertToString(value As Object) As String
        Return ConvertToInvariantString(value)
    End Function

    Public Overrides Function CreateInstance(propertyValues As IDictionary) As Object
        ' The two components are the dictionary's first two values in enumeration order, parsed
        ' from their ToString text by Single.Parse in the current culture. With fewer than two
        ' values, ElementAtOrDefault yields Nothing and ToString throws.
        Dim v As New Vector2(Single.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(0).ToString()), Single.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(1).ToString()))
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
