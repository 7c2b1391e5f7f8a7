Imports System.ComponentModel
Imports Microsoft.Xna.Framework.Content
Imports System.IO
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework

Namespace Metadata
''' <summary>
''' Unlike FontObjectConverter, this yields the loaded SpriteFont itself rather than the wrapper
''' object.
''' </summary>
Public Class SpriteFontConverter
    Inherits TypeConverter

    Public Sub New(ByVal g As Game)
        MyBase.New(g)
    End Sub

    Public Overrides Function ConvertFromInvariantString(ByVal text As String) As Object
        ' The FontObject is built as in FontObjectConverter, then its Font is read and the wrapper
        ' dropped. Converting back to text uses only the inherited ToString.
        Dim fObj = New Ixteria.Resources.ResourceManager.FontObject(System.IO.Path.GetFileNameWithoutExtension(text), text, Me.Game)
        Return fObj.Font
    End Function

    Public Overrides Function ConvertFromString(ByVal text As String) As Object
        Return Me.ConvertFromInvariantString(text)
    End Function
End Class
End Namespace
