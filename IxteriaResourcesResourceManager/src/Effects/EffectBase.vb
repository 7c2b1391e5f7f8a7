Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Resources.ContentManagers

Namespace Global.Ixteria.Graphics.Effects
    ''' <summary>
    ''' An effect of a game with the opacity to draw it at. Built over an assembly, it reads that
    ''' assembly's embedded resources through _Content, from which subclasses load their effects.
    ''' </summary>
    Public Class EffectBase

        Protected _Content As ContentManager

        Public Property Game As Game

        Public Overridable Property Effect As Effect

        Public Property Opacity As Single = 1.0F

        Public Sub New(g As Game)
            Me.Game = g
        End Sub

        Public Sub New(g As Game, e As Effect)
            Me.New(g)
            Me.Effect = e
        End Sub

        Public Sub New(g As Game, resourceAssembly As Reflection.Assembly)
            Me.New(g)
            Me._Content = New ResourceStreamContentManager(g.Services, resourceAssembly.GetName().Name, resourceAssembly)
        End Sub

        ''' <summary>
        ''' Called before each draw with the effect; subclasses write their shader parameters here.
        ''' </summary>
        Public Overridable Sub UpdataParameters(gameTime As GameTime)
        End Sub
    End Class
End Namespace
