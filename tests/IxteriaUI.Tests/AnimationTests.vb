Imports Ixteria.UI.Animation
Imports Ixteria.UI.Controls
Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' Animations on a control of the title page, stepped by the root frame one game frame at a time
''' (60 a second).
''' </summary>
Public Class AnimationTests

    <Fact>
    Public Sub Vector2FloatAndColor_PassThroughIntermediateValues_EndAtTo_AndComplete()
        Dim game = DispatcherTests.StartAlone()
        Dim button As New Button(game.RootFrame.Content) With {.ButtonTintColor = Color.Black}
        ' Location and tint start from the control's own values; the fade from its From.
        Dim move As New Vector2Animation With {.Duration = TimeSpan.FromSeconds(0.5), .[To] = New Vector2(100, 50)}
        Dim fade As New FloatAnimation With {.Duration = TimeSpan.FromSeconds(0.5), .From = 0.5F, .[To] = 1.0F}
        Dim tint As New ColorAnimation With {.Duration = TimeSpan.FromSeconds(0.5), .[To] = Color.White}
        Dim completed As New List(Of AnimationBase)
        For Each animation As AnimationBase In {move, fade, tint}
            AddHandler animation.Complete, Sub(sender, e) completed.Add(DirectCast(sender, AnimationBase))
        Next
        move.BeginAnimation(button, "Location")
        fade.BeginAnimation(button, "Opacity")
        tint.BeginAnimation(button, "ButtonTintColor")

        ' 15 frames at 60 a second is 0.25 s, half the 0.5 s duration: about (50, 25) for the
        ' move, 0.75 for the fade, and a grey with R equal to B for the black-to-white tint, whose
        ' alpha stays 255 because both ends are opaque.
        For i = 1 To 15
            game.Frame()
        Next
        Assert.InRange(button.Location.X, 45.0F, 55.0F)
        Assert.InRange(button.Location.Y, 22.5F, 27.5F)
        Assert.InRange(button.Opacity, 0.7F, 0.8F)
        Assert.InRange(button.ButtonTintColor.R, CByte(115), CByte(140))
        Assert.Equal(button.ButtonTintColor.R, button.ButtonTintColor.B)
        Assert.Equal(CByte(255), button.ButtonTintColor.A)
        ' No animation completes before its duration has passed.
        Assert.Empty(completed)

        ' After 35 frames, about 0.58 s, every animation has passed its duration, lands exactly on
        ' its To and raises Complete once.
        For i = 1 To 20
            game.Frame()
        Next
        Assert.Equal(New Vector2(100, 50), button.Location)
        Assert.Equal(1.0F, button.Opacity)
        Assert.Equal(Color.White, button.ButtonTintColor)
        Assert.Equal(3, completed.Count)
        Assert.Equal(New HashSet(Of AnimationBase)({move, fade, tint}), New HashSet(Of AnimationBase)(completed))
    End Sub

    <Fact>
    Public Sub Animation_AtFps30_StepsThirtyTimesASecond_AndEndsAtTo()
        Dim game = DispatcherTests.StartAlone()
        Dim button As New Button(game.RootFrame.Content)
        ' The constructor argument 30 sets the animation's steps per second, while the game still
        ' runs 60 frames a second.
        Dim move As New Vector2Animation(30) With {.Duration = TimeSpan.FromSeconds(1), .[To] = New Vector2(60, 60)}
        move.BeginAnimation(button, "Location")

        For i = 1 To 45
            game.Frame()
        Next
        Assert.Equal(New Vector2(60, 60), button.Location)
        Assert.True(move.IsFinished)
    End Sub

    ''' <summary>
    ''' A content control with a Vector3 property.
    ''' </summary>
    Private Class Placed
        Inherits ContentControl

        ''' <summary>
        ''' Gives Vector3Animation a Vector3 property to find by the name passed to BeginAnimation.
        ''' </summary>
        Public Sub New(parent As UIElementBase)
            MyBase.New(parent)
        End Sub

        Public Property Position As Vector3
    End Class

    <Fact>
    Public Sub Vector3Vector4AndRectangle_PassThroughIntermediateValues_AndEndAtTo()
        Dim game = DispatcherTests.StartAlone()
        Dim sized As New ContentControl(game.RootFrame.Content) With {.Size = New Vector2(200, 100)}
        Dim placed As New Placed(game.RootFrame.Content) With {.Position = New Vector3(1, 2, 3)}
        Dim share As New Vector4Animation With {.Duration = TimeSpan.FromSeconds(0.5), .[To] = New Vector4(0, 0, 1, 1)}
        Dim bounds As New RectangleAnimation With {.Duration = TimeSpan.FromSeconds(0.5), .[To] = New Rectangle(100, 40, 60, 20)}
        Dim move As New Vector3Animation With {.Duration = TimeSpan.FromSeconds(0.5), .[To] = New Vector3(11, 12, 13)}
        ' At the end, a percentage of (0, 0, 1, 1) over the 200 by 100 control gives ContentBounds
        ' (0, 0, 200, 100), as checked below.
        share.BeginAnimation(sized, "ContentBoundsPercentage")
        bounds.BeginAnimation(placed, "ContentBounds")
        move.BeginAnimation(placed, "Position")

        For i = 1 To 15
            game.Frame()
        Next
        Assert.InRange(sized.ContentBoundsPercentage.Z, 0.45F, 0.55F)
        ' Halfway through, the bounds are about X 50 of 100 and Height 10 of 20, and the position
        ' is about X 6 (from 1 to 11) and Z 8 (from 3 to 13).
        Assert.InRange(placed.ContentBounds.X, 45, 55)
        Assert.InRange(placed.ContentBounds.Height, 8, 12)
        Assert.InRange(placed.Position.X, 5.5F, 6.5F)
        Assert.InRange(placed.Position.Z, 7.5F, 8.5F)

        ' Twenty more frames carry all three animations past 0.5 s, so each one ends exactly on
        ' its To.
        For i = 1 To 20
            game.Frame()
        Next
        Assert.Equal(New Vector4(0, 0, 1, 1), sized.ContentBoundsPercentage)
        Assert.Equal(New Rectangle(0, 0, 200, 100), sized.ContentBounds)
        Assert.Equal(New Rectangle(100, 40, 60, 20), placed.ContentBounds)
        Assert.Equal(New Vector3(11, 12, 13), placed.Position)
    End Sub

End Class
