' Turns a path string into the font loaded through a VectorFontObject, naming the resource after
' the file name without its extension.
Imports Ixteria.Resources.ResourceManager

Namespace Metadata
Public Class VectorFontConverter
    Inherits TypeConverter

    Public Sub New(g As Microsoft.Xna.Framework.Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(text As String) As Object
        ' For example, "fonts/Main.dat" gives the name "Main", while the full text is passed as
        ' the source.
        Return New VectorFontObject(System.IO.Path.GetFileNameWithoutExtension(text), text, Game).Font
    End Function

    Public Overrides Function ConvertFromString(text As String) As Object
        Return ConvertFromInvariantString(text)
    End Function
End Class
End Namespace
