Imports Microsoft.Xna.Framework
Imports System.Collections
Imports System.ComponentModel

Namespace Metadata
''' <summary>
''' Root of the Metadata converters; it does not inherit System.ComponentModel.TypeConverter. Inside
''' the Metadata namespace the plain name TypeConverter resolves to this class, even in files that
''' import System.ComponentModel. Each converter receives the Game through its constructor.
''' </summary>
Public Class TypeConverter
    ''' <summary>
    ''' Kept so subclasses can hand the Game to resource objects and to other converters, as
    ''' ColorConverter does with Vector4Converter.
    ''' </summary>
    Public Property Game As Game

    Public Sub New(ByVal g As Game)
        Me.Game = g
    End Sub

    Public Overridable Function ConvertToInvariantString(ByVal value As Object) As String
        ' The default writes value.ToString, so Nothing throws NullReferenceException.
        Return value.ToString
    End Function

    ''' <summary>
    ''' Through this delegation, a subclass that overrides only the invariant form also gets
    ''' ConvertToString.
    ''' </summary>
    Public Overridable Function ConvertToString(ByVal value As Object) As String
        Return Me.ConvertToInvariantString(value)
    End Function

    Public Overridable Function CreateInstance(ByVal propertyValues As System.Collections.IDictionary) As Object
        ' Callers should check GetCreateInstanceSupported first. AudioObjectConverter and
        ' PointConverter override both members.
        Throw New NotImplementedException
    End Function

    Public Overridable Function ConvertFromInvariantString(ByVal text As String) As Object
        ' A subclass that overrides neither string reader returns Nothing for every input.
        Return Nothing
    End Function

    Public Overridable Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function

    Public Overridable Function GetCreateInstanceSupported() As Boolean
        Return False
    End Function

    Public Overridable Function GetPropertiesSupported() As Boolean
        Return False
    End Function

    Public Overridable Function GetStandardValuesSupported() As Boolean
        Return False
    End Function

    Public Overridable Function CanConvertFrom(ByVal sourceType As Type) As Boolean
        Return False
    End Function

    Public Overridable Function CanConvertTo(ByVal destinationType As Type) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Passes the value through unchanged. The defaults below report no conversion, no standard
    ''' values and no validity.
    ''' </summary>
    Public Overridable Function ConvertFrom(ByVal value As Object) As Object
        Return value
    End Function

    Public Overridable Function ConvertTo(ByVal value As Object, ByVal destinationType As System.Type) As Object
        Return Nothing
    End Function

    Public Overridable Function GetStandardValues() As ICollection
        Return Nothing
    End Function

    Public Overridable Function GetStandardValuesExclusive() As Boolean
        Return False
    End Function

    Public Overridable Function IsValid(ByVal value As Object) As Boolean
        Return False
    End Function

    Protected Overridable Function GetConvertFromException(ByVal value As Object) As Exception
        Return Nothing
    End Function

    Protected Overridable Function GetConvertToException(ByVal value As Object, ByVal destinationType As Type) As Exception
        Return Nothing
    End Function
End Class
End Namespace
