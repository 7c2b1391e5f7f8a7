' A base for shader effects that holds a list of animations and a Progress value from 0 to 1,
' which it writes to the shader's Progress parameter. UpdataParameters advances each animation
' with the game time and swallows any exception, so one failing animation does not stop the rest.
' Assigning Effect resets Opacity to 1 and traces a warning when the game parameter service
' reports no HiDef support. Animation begin and end notifications are re-raised as events through
' OnAnimationBegin and OnAnimationEnd.
Imports Microsoft.Xna.Framework.Graphics
Imports Ixteria.Graphics.Effects
Imports Ixteria.UI.Animation
Namespace Effects
    Public Class WpfEffectBase : Inherits EffectBase : Implements IAnimatable, ICloneable

#Region "Fields"

        Public Event AnimationBegin(sender As Object, e As EventArgs(Of AnimationBase)) Implements IAnimatable.AnimationBegin
        Public Event AnimationEnd(sender As Object, e As EventArgs(Of AnimationBase)) Implements IAnimatable.AnimationEnd
        Protected _Progress As Single

#End Region

#Region "Properties"

        ''' <summary>
        ''' Looked up from the game's services on every access; the Effect setter dereferences the
        ''' result, so the service must be registered before an effect is assigned.
        ''' </summary>
        Protected ReadOnly Property GameParameterService As Core.Services.IGameParameterService
            Get
                Return Me.Game.Services.GetService(GetType(Core.Services.IGameParameterService))
            End Get
        End Property

#End Region

#Region "Methods"

        Public Sub New(g As Microsoft.Xna.Framework.Game)
            MyBase.New(g, GetType(WpfEffectBase).Assembly)
        End Sub

        Public Sub New(g As Microsoft.Xna.Framework.Game, e As Effect)
            MyBase.New(g)
            Me.Effect = e
        End Sub

        Public Overrides Sub UpdataParameters(Gametime As Microsoft.Xna.Framework.GameTime)
            For i = 0 To Me.Animations.Count - 1
                Try
                    Me.Animations(i).Updata(Gametime)
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Overrides Property Effect As Effect
            Get
                Return MyBase.Effect
            End Get
            Set(value As Effect)
                ' Stored under the Reach profile too, with a warning that it may not run properly
                ' there.
                MyBase.Effect = value
                If Not GameParameterService.IsHiDefSupported Then
                    Foundation.Diagnostics.Tracer.Default.TraceMessage("Warning: Under Reach Profile, some effect may not run properly.", Nothing, Nothing, Nothing)
                End If
                ' Opacity returns to 1 on every assignment.
                Me.Opacity = 1.0F
            End Set
        End Property

        Public Property Animations As List(Of Animation.AnimationBase) = New List(Of Animation.AnimationBase) Implements Animation.IAnimatable.Animations

        Public Overridable Property Progress As Single
            Get
                Return Me._Progress
            End Get
            Set(value As Single)
                ' Values outside the range, such as 1.5 or -0.1, are ignored rather than clamped,
                ' and an unchanged value skips the shader write; the effect must contain a
                ' Progress parameter.
                If Not Me._Progress = value AndAlso (value >= 0.0F AndAlso value <= 1.0F) Then
                    Me._Progress = value
                    Me.Effect.Parameters("Progress").SetValue(value)
                End If
            End Set
        End Property

        Public Sub OnAnimationBegin(sender As Object, e As EventArgs(Of Animation.AnimationBase)) Implements IAnimatable.OnAnimationBegin
            RaiseEvent AnimationBegin(sender, e)
        End Sub

        Public Sub OnAnimationEnd(sender As Object, e As EventArgs(Of Animation.AnimationBase)) Implements IAnimatable.OnAnimationEnd
            RaiseEvent AnimationEnd(sender, e)
        End Sub

        ''' <summary>
        ''' The clone gets a cloned Effect, but a new empty Animations list and a Progress of 0,
        ''' because only the game and effect are passed on; its Effect setter also resets Opacity to
        ''' 1.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New WpfEffectBase(Me.Game, Me.Effect.Clone())
        End Function

#End Region

    End Class
End Namespace
