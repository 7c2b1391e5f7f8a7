' Loads the MaskEffect.xnb shader through the inherited content manager and exposes its Mask
' texture parameter, leaving per-frame work to WpfEffectBase. The Mask setter sends a texture to
' the shader only for a different object whose Texture is set; otherwise the previous mask stays
' bound.
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.Graphics.Effects
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Resources.ContentManagers

Namespace Effects
    Public Class MaskEffect : Inherits WpfEffectBase

#Region "Methods"

        Sub New(g As Microsoft.Xna.Framework.Game)
            MyBase.New(g)
            ' The cast requires _Content to be a BasicContentManager; any other manager type
            ' throws InvalidCastException.
            Me.Effect = CType(Me._Content, BasicContentManager).Load(Of Effect)("MaskEffect.xnb")
        End Sub

        Public Overrides Sub UpdataParameters(Gametime As Microsoft.Xna.Framework.GameTime)
            MyBase.UpdataParameters(Gametime)
        End Sub

#End Region

#Region "Properties"

        Private _Mask As Texture2DObject

        Public Property Mask As Texture2DObject
            Get
                Return Me._Mask
            End Get
            Set(value As Texture2DObject)
                If value.Texture IsNot Nothing AndAlso value IsNot Me._Mask Then
                    Me._Mask = value
                    Me.Effect.Parameters("Mask").SetValue(value.Texture)
                End If
            End Set
        End Property

#End Region

    End Class
End Namespace
