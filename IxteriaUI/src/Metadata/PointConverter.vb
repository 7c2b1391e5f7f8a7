Imports System.ComponentModel
Imports Microsoft.Xna.Framework

Namespace Metadata
''' <summary>
''' Reads and writes a Point as "X, Y", accepting integers only.
''' </summary>
Public Class PointConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' Requires exactly two comma-separated integers, each trimmed of surrounding spaces, so "
        ' 10 , 20 " gives Point(10, 20). Text without a comma, or with three or more parts such as
        ' "1,2,3", throws ArgumentException. A part that is not an integer makes Integer.Parse
        ' throw FormatException.
        If text.Contains((",")) Then
            Dim ts = text.Split(","c)
            For i As Integer = 0 To ts.Length - 1
                ts(i) = ts(i).Trim()
            Next
            If ts.Length >= 2 Then
                Select Case ts.Length
                    Case 2
                        ' Integer.Parse here reads with the current culture.
                        Return New Microsoft.Xna.Framework.Point(Integer.Parse(ts(0)), Integer.Parse(ts(1)))
                    Case Else
                        Throw New ArgumentException("Not valid value for this property.")
                End Select
            Else
                Throw New ArgumentException("Not valid value for this property.")
            End If
        Else
            Throw New ArgumentException("Not valid value for this property.")
        End If
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function

    Public Overrides Function ConvertToInvariantString(ByVal value As Object) As String
        Dim p As Point = CType(value, Point)
        ' Output such as "10, 20" parses back unchanged through ConvertFromInvariantString.
        Return String.Format("{0}, {1}", p.X, p.Y)
    End Function

    Public Overrides Function ConvertToString(ByVal value As Object) As String
        Return ConvertToInvariantString(value)
    End Function

    Public Overrides Function CreateInstance(ByVal propertyValues As System.Collections.IDictionary) As Object
        ' Parses the first two dictionary values, in enumeration order, as integers. Fewer than
        ' two values leaves Nothing in that slot, whose ToString throws.
        Return New Point(Integer.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(0).ToString), Integer.Parse(propertyValues.Values.Cast(Of Object)().ElementAtOrDefault(1).ToString))
    End Function

    Public Overrides Function GetCreateInstanceSupported() As Boolean
        ' Advertises CreateInstance, overriding the base default of False.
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
