Imports Ixteria.Resources.ResourceManager
Imports Microsoft.Xna.Framework

Namespace Metadata
''' <summary>
''' Converts between a file path and an AudioObject whose first constructor argument is the file
''' name without its extension.
''' </summary>
Public Class AudioObjectConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' For "Sounds/click.wav" this builds AudioObject("click", "Sounds/click.wav").
        Return New AudioObject(System.IO.Path.GetFileNameWithoutExtension(text), text)
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function

    Public Overrides Function ConvertToInvariantString(ByVal value As Object) As String
        ' Writes back only FileName. The value must be an AudioObject, or DirectCast throws
        ' InvalidCastException.
        Return DirectCast(value, AudioObject).FileName
    End Function

    Public Overrides Function ConvertToString(ByVal value As Object) As String
        Return Me.ConvertToInvariantString(value)
    End Function

    Public Overrides Function CreateInstance(ByVal propertyValues As System.Collections.IDictionary) As Object
        ' Takes the first and second dictionary values in enumeration order and converts each with
        ' ToString. A dictionary with fewer than two values leaves Nothing in that slot, and
        ' ToString on Nothing throws.
        Return New AudioObject(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(0).ToString, propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(1).ToString)
    End Function

    Public Overrides Function GetCreateInstanceSupported() As Boolean
        ' Declares CreateInstance usable, overriding the base default of False.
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
