Imports System.ComponentModel
Imports Ixteria.UI.Controls
Imports Microsoft.Xna.Framework

Namespace Metadata
Public Class DockTypeConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' Enum.Parse accepts a DockType member name in exact case, or a numeric string, and throws
        ' ArgumentException for anything else. Writing back uses the inherited ToString.
        Return [Enum].Parse(GetType(DockType), text)
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function
End Class
End Namespace
