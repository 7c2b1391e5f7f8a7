' Draws a foreground texture into its draw bounds, optionally through a transition effect, then
' draws any content on top. The Foreground setter keeps the assigned texture separately, and
' UpdateSize derives the texture actually drawn according to SizeMode, which can also resize the
' control. Trans swaps foreground and background and animates a mask effect's progress from 0 to
' 1, raising animation begin and end events.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports System.Windows
Imports Ixteria.UI.Compoents
Imports Ixteria.UI.Metadata
Imports Ixteria.UI.Effects
Imports Ixteria.Resources.ResourceManager

Namespace Controls
    Public Class Image
        Inherits ContentControl

        Private _BackgroundClipRect As Nullable(Of Rectangle)
        Public Property BackgroundClipRect As Nullable(Of Rectangle)
            Get
                Return _BackgroundClipRect
            End Get
            Set(value As Nullable(Of Rectangle))
                _BackgroundClipRect = value
            End Set
        End Property

        Private _ForegroundClipRect As Nullable(Of Rectangle)
        ''' <summary>
        ''' Source rectangle in the foreground texture that is passed to SpriteBatch.Draw. Nothing
        ''' draws the whole texture.
        ''' </summary>
        Public Property ForegroundClipRect As Nullable(Of Rectangle)
            Get
                Return _ForegroundClipRect
            End Get
            Set(value As Nullable(Of Rectangle))
                _ForegroundClipRect = value
            End Set
        End Property

        Private _Foreground As Texture2DObject
        ''' <summary>
        ''' _Foreground holds the texture as assigned. _Foreground_Actual is what the getter returns
        ''' and Draw uses, and it may be a scaled copy.
        ''' </summary>
        Private _Foreground_Actual As Texture2DObject

        <XamlAware(IsPlainType:=False, ElementName:="Foreground", Initializer:=GetType(Texture2DObjectConverter))> _
        Public Property Foreground As Texture2DObject
            Get
                Return _Foreground_Actual
            End Get
            Set(value As Texture2DObject)
                ' UpdateSize derives _Foreground_Actual. Assigning Nothing returns early and
                ' leaves the previous actual texture in place.
                _Foreground = value
                UpdateSize()

            End Set
        End Property
        Private _SizeMode As SizeMode = Controls.SizeMode.Normal
        <XamlAware(IsPlainType:=False, ElementName:="SizeMode", Initializer:=GetType(SizeModeConverter))> _
        Public Property SizeMode As SizeMode
            Get
                Return _SizeMode
            End Get
            Set(value As SizeMode)
                _SizeMode = value
                ' Reruns the sizing so the new mode applies to the current foreground.
                UpdateSize()
            End Set
        End Property

        <XamlAware(IsPlainType:=False, Initializer:=GetType(Vector2Converter))> _
        Public Overrides Property Size As Vector2
            Get

                ' An unset size takes on the drawn texture's size, and the getter stores it, so
                ' later reads keep that size even if the foreground changes.
                If MyBase.Size = Vector2.Zero AndAlso Not _Foreground_Actual Is Nothing AndAlso _Foreground_Actual.Size <> Vector2.Zero Then
                    MyBase.Size = _Foreground_Actual.Size
                End If
                Return MyBase.Size
            End Get
            Set(value As Vector2)
                MyBase.Size = value
            End Set
        End Property

        Sub New(Parent As UIElementBase)
            MyBase.New("", Parent)
            Name = Me.GetType.Name & "_" & Ixteria.Common.Helper.ModuleTypeSystem.BytesToString(Guid.NewGuid.ToByteArray)
        End Sub

        Sub New(Name As String, Parent As UIElementBase)
            MyBase.New(Name, Parent)

        End Sub


        Public Overrides Sub Draw(SpriteBatch As SpriteBatch)
            If Visible AndAlso Not Foreground Is Nothing Then
                If Not Effect Is Nothing Then
                    ' With an effect set, drawing uses additive blending and the effect's shader
                    ' instead of alpha blending.
                    SpriteBatch.Begin(SpriteSortMode.Deferred, BlendState.Additive, Nothing, Nothing, Nothing, Effect.Effect)
                Else
                    SpriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend)
                End If
                If Not Foreground.Texture Is Nothing Then
                    SpriteBatch.Draw(Foreground.Texture, DrawBounds, ForegroundClipRect, Color.White * Opacity, AbsoluteRotation, Orgin, SpriteEffect, 0.5)
                End If
                SpriteBatch.End()
            End If

            MyBase.Draw(SpriteBatch)
        End Sub

        Public Sub Trans(e As TransMaskEffect, mask As Texture2DObject, time As TimeSpan)
            ' After the swap, the Foreground setter resizes the old background. Background then
            ' holds the previous foreground, which becomes the effect's old image.
            Dim newPicture As Texture2DObject = Background
            Background = Foreground
            Foreground = newPicture
            Dim fa As New Animation.FloatAnimation() With {
                .From = 0.0F,
                .[To] = 1.0,
                .Duration = time
            }
            e.Progress = 0
            e.Mask = mask
            e.Old = Background
            Me.Effect = e
            fa.BeginAnimation(Effect, "Progress")
            ' On completion the effect's animations are cleared but the effect stays assigned. The
            ' begin event below fires at once, before the animation runs.
            AddHandler fa.Complete, Sub(sender As Object, ea As EventArgs)
                                        MyBase.Effect.Animations.Clear()
                                        OnAnimationEnd(Me, New EventArgs(Of Animation.AnimationBase)(fa))
                                    End Sub
            OnAnimationBegin(Me, New EventArgs(Of Animation.AnimationBase)(fa))
        End Sub

        Private Sub UpdateSize()

            Dim f = _Foreground
            If f Is Nothing Then Exit Sub
            Select Case SizeMode
                Case Controls.SizeMode.Auto
                    ' Auto mode makes the control take the texture's size.
                    Size = f.Texture.GetSize
                    _Foreground_Actual = f
                    Exit Sub
                Case Controls.SizeMode.Normal
                    _Foreground_Actual = f
                    Exit Sub
                Case Controls.SizeMode.Stretch
                    ' Stretch needs a non-zero size. Without one the previous actual texture is
                    ' kept, for example Nothing if no size was ever set.
                    If Not Size = Vector2.Zero Then
                        _Foreground_Actual = New Texture2DObject(f.Name, f.FileName, f.Scale(Size.X, Size.Y, False))
                    End If
                    Exit Sub
            End Select
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub
    End Class
    
End Namespace
