Imports Microsoft.Xna.Framework
Imports System.ComponentModel
Imports System.Reflection

Namespace Metadata
''' <summary>
''' Reads a colour either as a Color property name or as four comma-separated 0-255 channels. It
''' writes colours back in the same two forms.
''' </summary>
Public Class ColorConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        Dim colorType = GetType(Color)
        Dim properties = colorType.GetProperties
        'Color.DarkBlue
        For Each item As PropertyInfo In properties
            ' Case-insensitive match against every public property of Color, read on a default
            ' instance. Both "darkblue" and "DarkBlue" give Color.DarkBlue.
            If item.Name.ToLower = text.ToLower Then
                Return item.GetValue(New Color, Nothing)
            End If
        Next
        '如果没有旧变量名匹配，则直接匹配RGB颜色
        'Color(255,100,35,255)
        'RGBA
        Dim color4 As Vector4
        ' The parsed value must be a Vector4, so a two- or three-part string fails the conversion.
        ' Any failure, including a malformed number, yields Color.Transparent instead of an
        ' exception.
        Try
            Dim v4Converter As New Vector4Converter(Me.Game)
            ' For "255, 100, 35, 255", dividing by 255 gives about (1, 0.39, 0.14, 1).
            ' FromNonPremultiplied then multiplies the colour channels by the alpha of 1.
            color4 = v4Converter.ConvertFromString(text)
            ' The channels are written 0-255.
            Return Color.FromNonPremultiplied(color4 / 255.0F)
        Catch ex As Exception
            Return Color.Transparent
        End Try
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function

    Public Overrides Function ConvertToInvariantString(ByVal value As Object) As String
        Dim colorType = GetType(Color)
        Dim properties = colorType.GetProperties
        'Color.DarkBlue
        For Each item As PropertyInfo In properties
            Dim v = item.GetValue(New Color, Nothing)
            ' The first property, in reflection order, whose value equals the colour supplies the
            ' name. Object.Equals compares the boxed Color values by their packed value.
            If Object.Equals(v, value) Then
                Return item.Name
            End If
        Next
        ' Any other colour is written as ConvertFromInvariantString reads it: R, G, B, A, 0-255.
        Dim c As Color = value
        Return String.Format("{0}, {1}, {2}, {3}", c.R, c.G, c.B, c.A)
    End Function

    Public Overrides Function ConvertToString(ByVal value As Object) As String
        Return Me.ConvertToInvariantString(value)
    End Function
End Class
End Namespace
