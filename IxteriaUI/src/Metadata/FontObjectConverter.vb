Imports System.ComponentModel
Imports Microsoft.Xna.Framework
Imports Ixteria.Resources

Namespace Metadata
Public Class FontObjectConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' Builds a FontObject named by the file name without extension, passing the full text and
        ' the Game as its other arguments. Writing back relies on the inherited ToString.
        Return New Ixteria.Resources.ResourceManager.FontObject(System.IO.Path.GetFileNameWithoutExtension(text), text, Me.Game)
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function
End Class
End Namespace
