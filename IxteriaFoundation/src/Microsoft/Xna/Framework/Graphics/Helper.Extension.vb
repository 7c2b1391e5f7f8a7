' Lets a texture be resized as texture.Scale(width, height) by forwarding to Image.Scale, which
' returns a new texture.
Option Strict Off
Imports Ixteria.Foundation
Namespace Global.Microsoft.Xna.Framework.Graphics
Public Module Extension

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Scale([Me] As Texture2D, width As Integer, height As Integer, Optional aspectRatio As Boolean = False) As Texture2D

        Return Ixteria.Foundation.Algorithm.Image.Scale([Me], width, height, aspectRatio)

    End Function
End Module
End Namespace
