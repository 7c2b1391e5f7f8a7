Imports Microsoft.Xna.Framework
Imports System.ComponentModel

Namespace Metadata
''' <summary>
''' Shared parser for the vector converters. The vector type returned depends on how many parts the
''' text has, not on which subclass is used.
''' </summary>
Public MustInherit Class VectorConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' The numbers are read in the invariant culture, as the converters write them.
        Dim inv = Globalization.CultureInfo.InvariantCulture
        ' "1.5, 2" gives Vector2(1.5, 2), "1, 2, 3" gives a Vector3, and four parts give a
        ' Vector4. A single value without a comma, or five or more parts, throws
        ' ArgumentException, and a non-numeric part makes Single.Parse throw FormatException.
        ' Because the comma is the separator, "1,5" is read as two parts.
        If text.Contains((",")) Then
            Dim ts = text.Split(","c)
            For i As Integer = 0 To ts.Length - 1
                ts(i) = ts(i).Trim()
            Next
            If ts.Length >= 2 Then
                Select Case ts.Length
                    Case 2
                        Return New Vector2(Single.Parse(ts(0), inv), Single.Parse(ts(1), inv))
                    Case 3
                        Return New Vector3(Single.Parse(ts(0), inv), Single.Parse(ts(1), inv), Single.Parse(ts(2), inv))
                    Case 4
                        Return New Vector4(Single.Parse(ts(0), inv), Single.Parse(ts(1), inv), Single.Parse(ts(2), inv), Single.Parse(ts(3), inv))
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

    ''' <summary>
    ''' Both string entry points share the single parser above.
    ''' </summary>
    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function
End Class
End Namespace
