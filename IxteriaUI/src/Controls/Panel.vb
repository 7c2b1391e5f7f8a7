' Draws an optional background texture and then its children in ascending ZIndex, and updates
' every child before its own base update. The background gets its own SpriteBatch Begin and End,
' with immediate sorting, alpha blending and Effect when one is set, so Draw must be called with
' no batch open. IsClip skips children lying wholly outside the panel.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Namespace Controls
    Public Class Panel
        Inherits UIElementBase

        ''' <summary>
        ''' This constructor takes only a game and sets no name.
        ''' </summary>
        Protected Friend Sub New(g As Game)
            MyBase.New(g)
        End Sub

        Public Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Me.Name = Me.GetType().Name + "_" + Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid().ToByteArray())
        End Sub

        Public Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)
            IsClip = False
        End Sub

        Public Property IsClip As Boolean

        Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
            If Visible Then
                If Background IsNot Nothing Then
                    If Effect IsNot Nothing Then
                        SpriteBatch.Begin(SpriteSortMode.Immediate, BlendState.AlphaBlend, Nothing, Nothing, Nothing, Effect.Effect)
                    Else
                        SpriteBatch.Begin(SpriteSortMode.Immediate, BlendState.AlphaBlend)
                    End If
                    If Background.Texture IsNot Nothing Then
                        ' The background is stretched over DrawBounds and faded by Opacity, at
                        ' layer depth 0.5.
                        SpriteBatch.Draw(Background.Texture, DrawBounds, Nothing, Color.White * Opacity, AbsoluteRotation, Orgin, SpriteEffect, 0.5F)
                    End If
                    SpriteBatch.End()
                End If
                ' OrderBy is stable, so children with equal ZIndex keep their list order; a higher
                ' ZIndex is drawn later and ends up on top.
                For Each element In Children.OrderBy(Function(u) u.ZIndex)
                    If IsClip Then
                        ' Children that merely overlap the panel are still drawn in full, since no
                        ' scissor is applied.
                        If AbsoluteBounds.Contains(element.AbsoluteBounds) Or AbsoluteBounds.Intersects(element.AbsoluteBounds) Then
                            element.Draw(SpriteBatch)
                        End If
                    Else
                        element.Draw(SpriteBatch)
                    End If
                Next
            End If
            ' The base draw runs even when the panel is hidden.
            MyBase.Draw(SpriteBatch)
        End Sub

        Public Overrides Sub Update(gameTime As GameTime)
            For Each element In Children
                element.Update(gameTime)
            Next
            MyBase.Update(gameTime)
        End Sub
    End Class
End Namespace
