' A transition effect that loads TransMaskEffect.xnb and adds two texture parameters, Mask and
' Old, to the Progress value inherited from WpfEffectBase. Each setter sends its texture to the
' shader parameter of the same name. It skips a value whose Texture is Nothing, or the object
' already held, so the previously bound texture stays in place.
Imports Ixteria.Resources.ResourceManager
Imports Ixteria.Graphics.Effects
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Resources.ContentManagers

Namespace Effects
    Public Class TransMaskEffect : Inherits WpfEffectBase

#Region "Methods"

        Sub New(g As Microsoft.Xna.Framework.Game)
            MyBase.New(g)
            Me.Effect = CType(Me._Content, BasicContentManager).Load(Of Effect)("TransMaskEffect.xnb")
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
                ' The value must not be Nothing, because value.Texture is read before any other
                ' test.
                If value.Texture IsNot Nothing AndAlso value IsNot Me._Mask Then
                    Me._Mask = value
                    Me.Effect.Parameters("Mask").SetValue(value.Texture)
                End If
            End Set
        End Property

        Private _Old As Texture2DObject
        Public Property Old As Texture2DObject
            Get
                Return Me._Old
            End Get
            Set(value As Texture2DObject)
                ' Old follows the same rule as Mask and is set independently, so either can change
                ' without touching the other.
                If value.Texture IsNot Nothing AndAlso value IsNot Me._Old Then
                    Me._Old = value
                    Me.Effect.Parameters("Old").SetValue(value.Texture)
                End If
            End Set
        End Property


#End Region

    End Class
End Namespace
