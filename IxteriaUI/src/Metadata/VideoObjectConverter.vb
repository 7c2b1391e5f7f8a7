' Turns a path string into a VideoObject, named after the file name without its extension and
' built with the full text and the Game.
Imports Ixteria.Resources.ResourceManager

Namespace Metadata
Public Class VideoObjectConverter
    Inherits TypeConverter

    Public Sub New(g As Microsoft.Xna.Framework.Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(text As String) As Object
        Return New VideoObject(System.IO.Path.GetFileNameWithoutExtension(text), text, Game)
    End Function

    Public Overrides Function ConvertFromString(text As String) As Object
        Return ConvertFromInvariantString(text)
    End Function
End Class
End Namespace
